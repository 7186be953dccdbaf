''' <summary>
''' Turns the T-SQL that the program sends into SQLite statements. Every rewrite is in this module;
''' string literals and comments are set aside first, so the rewrites see only the SQL itself.
''' </summary>
Public Module Translator

    Private Const Name As String = "(\[[^\]]*\]|[^\s(),\[\]]+)"
    Private Const Literal As String = "\x01\d+\x01"

    ''' <summary>
    ''' The pattern rewrites, applied in this order to each statement (case is ignored).
    ''' </summary>
    Private ReadOnly Rewrites As (Pattern As String, Replacement As String)() = {
        ("\[dbo\]\.|\bdbo\.", ""),
        ("\b(NON)?CLUSTERED\b", ""),
        ("\bWITH\s*\(\s*(PAD_INDEX|STATISTICS_NORECOMPUTE|IGNORE_DUP_KEY|ALLOW_ROW_LOCKS|ALLOW_PAGE_LOCKS|FILLFACTOR|OPTIMIZE_FOR_SEQUENTIAL_KEY)\b[^)]*\)", ""),
        ("\b(TEXTIMAGE_)?ON\s+\[PRIMARY\]", ""),
        ("\(\s*MAX\s*\)", ""),
        ("\bGETDATE\s*\(\s*\)", "(strftime('%Y-%m-%d %H:%M:%f','now','localtime'))"),
        ("\bSCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()"),
        ("\bIDENT_CURRENT\s*\(\s*(" & Literal & "|@\w+)\s*\)", "(SELECT seq FROM sqlite_sequence WHERE name = $1 COLLATE NOCASE)"),
        ("\bISNULL\s*\(", "IFNULL("),
        ("\bLEN\s*\(", "LENGTH("),
        ("\bINFORMATION_SCHEMA\.TABLES\b", "(SELECT name COLLATE NOCASE AS TABLE_NAME, 'BASE TABLE' AS TABLE_TYPE FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite~_%' ESCAPE '~')"),
        ("(" & Literal & ")\s*\+", "$1 ||"),
        ("\+(\s*" & Literal & ")", "||$1")}

    ''' <summary>
    ''' Splits a batch into statements (at ; and at lines that start a new statement) and
    ''' translates each. Beside Rewrites: parameter names are lowercased (SQL Server matches them
    ''' without case), RIGHT(s, n) becomes SUBSTR(s, -(n)), SELECT TOP n becomes LIMIT n, CREATE
    ''' TABLE and CREATE INDEX are reworked (see below). CREATE/DROP DATABASE pass unchanged.
    ''' </summary>
    Public Function Translate(ByVal sTSql As String) As List(Of String)
        Dim literals As New List(Of String)
        Dim masked As String = Regex.Replace(sTSql, "--[^\n]*|/\*[\s\S]*?\*/|(?<!\w)N?('(?:[^']|'')*')",
            Function(m)
                If Not m.Groups(1).Success Then Return " "
                literals.Add(m.Groups(1).Value)
                Return ChrW(1) & (literals.Count - 1) & ChrW(1)
            End Function)
        Dim statements As New List(Of String)
        For Each sStatement As String In SplitStatements(masked)
            For Each rewrite In Rewrites
                sStatement = Regex.Replace(sStatement, rewrite.Pattern, rewrite.Replacement, RegexOptions.IgnoreCase)
            Next
            sStatement = Regex.Replace(sStatement, "@\w+", Function(m) m.Value.ToLowerInvariant())
            sStatement = RewriteTop(RewriteRight(sStatement))
            sStatement = RewriteCreateIndex(RewriteCreateTable(sStatement))
            statements.Add(Regex.Replace(sStatement, "\x01(\d+)\x01", Function(m) literals(CInt(m.Groups(1).Value))).Trim())
        Next
        Return statements
    End Function

    Private ReadOnly StatementStart As New Regex("\G\s*(SELECT|INSERT|UPDATE|DELETE|CREATE|DROP)\b", RegexOptions.IgnoreCase)

    Private Function SplitStatements(ByVal sSql As String) As List(Of String)
        Dim parts As New List(Of String)
        Dim iDepth As Integer = 0, iStart As Integer = 0
        For i As Integer = 0 To sSql.Length
            Dim c As Char = If(i < sSql.Length, sSql(i), ";"c)
            If c = "("c Then iDepth += 1
            If c = ")"c Then iDepth -= 1
            If i < sSql.Length AndAlso ((c <> ";"c AndAlso c <> ChrW(10)) OrElse iDepth > 0) Then Continue For
            Dim sCurrent As String = sSql.Substring(iStart, i - iStart).Trim()
            If c = ";"c OrElse (sCurrent <> "" AndAlso StatementStart.IsMatch(sSql, i + 1) AndAlso
                    Not Regex.IsMatch(sCurrent, "^INSERT\b(?![\s\S]*\bVALUES\b)|\b(UNION|ALL|EXCEPT|INTERSECT)$", RegexOptions.IgnoreCase)) Then
                If sCurrent <> "" Then parts.Add(sCurrent)
                iStart = i + 1
            End If
        Next
        Return parts
    End Function

    ''' <summary>
    ''' Splits at the commas that are not inside parentheses.
    ''' </summary>
    Private Function SplitTopLevel(ByVal sText As String) As List(Of String)
        Dim parts As New List(Of String)
        Dim iDepth As Integer = 0, iStart As Integer = 0
        For i As Integer = 0 To sText.Length - 1
            If sText(i) = "("c Then iDepth += 1
            If sText(i) = ")"c Then iDepth -= 1
            If sText(i) = ","c AndAlso iDepth = 0 Then parts.Add(sText.Substring(iStart, i - iStart)) : iStart = i + 1
        Next
        parts.Add(sText.Substring(iStart))
        Return parts
    End Function

    Private Function RewriteRight(ByVal sSql As String) As String
        Do
            Dim m As Match = Regex.Match(sSql, "\bRIGHT\s*\(", RegexOptions.IgnoreCase)
            If Not m.Success Then Return sSql
            Dim iDepth As Integer = 1, iEnd As Integer = m.Index + m.Length
            Do While iDepth > 0
                If sSql(iEnd) = "("c Then iDepth += 1
                If sSql(iEnd) = ")"c Then iDepth -= 1
                iEnd += 1
            Loop
            Dim args As List(Of String) = SplitTopLevel(sSql.Substring(m.Index + m.Length, iEnd - 1 - m.Index - m.Length))
            sSql = sSql.Substring(0, m.Index) & "SUBSTR(" & args(0) & ", -(" & args(1) & "))" & sSql.Substring(iEnd)
        Loop
    End Function

    Private Function RewriteTop(ByVal sSql As String) As String
        Dim m As Match = Regex.Match(sSql, "^\s*SELECT\s+(DISTINCT\s+)?TOP\s*\(?\s*(\d+|@\w+)\s*\)?", RegexOptions.IgnoreCase)
        If Not m.Success Then Return sSql
        Return "SELECT " & m.Groups(1).Value & sSql.Substring(m.Length) & " LIMIT " & m.Groups(2).Value
    End Function

    ''' <summary>
    ''' An IDENTITY column becomes the rowid alias (integer PRIMARY KEY AUTOINCREMENT). A primary key
    ''' on that column alone is dropped, other primary keys become UNIQUE. Text columns get COLLATE NOCASE, as SQL Server's
    ''' default collation ignores case. A PRIMARY KEY constraint written after a column without a
    ''' comma is taken as a separate item.
    ''' </summary>
    Private Function RewriteCreateTable(ByVal sSql As String) As String
        Dim m As Match = Regex.Match(sSql, "^\s*CREATE\s+TABLE\s+" & Name & "\s*\(([\s\S]*)\)\s*$", RegexOptions.IgnoreCase)
        If Not m.Success Then Return sSql
        Dim items As List(Of String) = SplitTopLevel(m.Groups(2).Value).SelectMany(
            Function(s) Regex.Split(s, "(?=\bCONSTRAINT\s+" & Name & "\s+PRIMARY\s+KEY\s*\()", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)).
            Where(Function(s) s.Trim() <> "").ToList()
        Dim identity As Match = items.Select(Function(s) Regex.Match(s, "^\s*" & Name & "\s+\S+\s+IDENTITY\b", RegexOptions.IgnoreCase)).
            FirstOrDefault(Function(x) x.Success)
        Dim sIdentity As String = If(identity Is Nothing, Nothing, identity.Groups(1).Value.Trim("["c, "]"c))
        For i As Integer = 0 To items.Count - 1
            Dim pk As Match = Regex.Match(items(i), "^\s*(CONSTRAINT\s+" & Name & "\s+)?PRIMARY\s+KEY\s*\(([^)]*)\)", RegexOptions.IgnoreCase)
            If sIdentity Is Nothing Then
            ElseIf Regex.IsMatch(items(i), "\bIDENTITY\b", RegexOptions.IgnoreCase) Then
                items(i) = "[" & sIdentity & "] integer PRIMARY KEY AUTOINCREMENT"
            ElseIf pk.Success Then
                Dim sColumns As String = Regex.Replace(pk.Groups(3).Value, "\s+(ASC|DESC)\b|[\[\]\s]", "", RegexOptions.IgnoreCase)
                items(i) = If(sColumns.Equals(sIdentity, StringComparison.OrdinalIgnoreCase), "", "UNIQUE (" & pk.Groups(3).Value & ")")
            Else
                items(i) = Regex.Replace(items(i), "\bPRIMARY\s+KEY\b", "UNIQUE", RegexOptions.IgnoreCase)
            End If
            items(i) = Regex.Replace(items(i), "^\s*" & Name & "\s+(n?(var)?char(\s*\(\s*\d+\s*\))?|n?text)(?=\s|$)", "$0 COLLATE NOCASE", RegexOptions.IgnoreCase)
        Next
        Return "CREATE TABLE " & m.Groups(1).Value & " (" & String.Join(", ", items.Where(Function(s) s.Trim() <> "").Select(Function(s) s.Trim())) & ")"
    End Function

    ''' <summary>
    ''' SQLite index names are unique per file, SQL Server's per table: the table name is put in front.
    ''' </summary>
    Private Function RewriteCreateIndex(ByVal sSql As String) As String
        Return Regex.Replace(sSql, "^\s*CREATE\s+(UNIQUE\s+)?INDEX\s+" & Name & "\s+ON\s+" & Name,
            Function(m) "CREATE " & m.Groups(1).Value & "INDEX [" & m.Groups(3).Value.Trim("["c, "]"c) & "_" &
                m.Groups(2).Value.Trim("["c, "]"c) & "] ON " & m.Groups(3).Value, RegexOptions.IgnoreCase)
    End Function

End Module
