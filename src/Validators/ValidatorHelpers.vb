Imports System.Data.SqlClient
Imports ConversionStorage.Domain

''' <summary>
''' Checks shared by the validators (and Cleaner). Each change or rejection adds an entry built
''' from the log template, when a list is given.
''' </summary>
Friend Module ValidatorHelpers

    ' The earliest date a SQL Server datetime column holds.
    Private ReadOnly MIN_SQL_DATE As Date = #1/1/1753#

    Friend Sub LogChange(ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog, ByVal sComment As String,
                         ByVal sOriginalValue As String, ByVal sNewValue As String, ByVal eventType As GlobalMethods.EventType)
        If logs IsNot Nothing Then logs.Add(ConversionLogWriter.CreateLogEntry(logTemplate, sComment, Nothing, sOriginalValue, sNewValue, eventType))
    End Sub

    ''' <summary>
    ''' The cleaned text, cut to iMaxLength (the size of its destination column).
    ''' </summary>
    Friend Function CutToLength(ByVal sValue As String, ByVal iMaxLength As Integer, ByVal sFieldName As String,
                                ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog) As String
        Dim sClean As String = cleanText(sValue, logs, logTemplate)
        If sClean.Length <= iMaxLength Then Return sClean
        LogChange(logs, logTemplate, sFieldName & " longer than " & iMaxLength & " characters, cut", sClean, sClean.Substring(0, iMaxLength), EventType.Invalid_Entry)
        Return sClean.Substring(0, iMaxLength)
    End Function

    ''' <summary>
    ''' dtDefault in place of an empty date or one before it.
    ''' </summary>
    Friend Function DefaultIfBefore(ByVal dtValue As Date, ByVal dtDefault As Date, ByVal sFieldName As String,
                                    ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog) As Date
        If dtValue >= dtDefault Then Return dtValue
        LogChange(logs, logTemplate, sFieldName & " empty or before " & dtDefault.ToShortDateString() & ", default date used",
                  If(dtValue = Date.MinValue, String.Empty, dtValue.ToString()), dtDefault.ToString(), EventType.Invalid_Date)
        Return dtDefault
    End Function

    ''' <summary>
    ''' The date; Nothing when empty, or when earlier than a datetime column holds.
    ''' </summary>
    Friend Function CheckedDate(ByVal dtValue As Date?, ByVal sFieldName As String,
                                ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog) As Date?
        If dtValue.GetValueOrDefault() = Date.MinValue Then Return Nothing
        If dtValue.Value >= MIN_SQL_DATE Then Return dtValue
        LogChange(logs, logTemplate, "Invalid " & sFieldName & ", left empty", dtValue.Value.ToString(), String.Empty, EventType.Invalid_Date)
        Return Nothing
    End Function

    ''' <summary>
    ''' The state id of an abbreviation; 0 when empty or unknown (unknown is logged).
    ''' </summary>
    Friend Function StateIDOf(ByVal con As SqlConnection, ByVal sAbbrev As String, ByVal sFieldName As String,
                              ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog) As Integer
        Dim sClean As String = cleanText(sAbbrev, logs, logTemplate)
        If sClean = String.Empty Then Return 0
        Dim iStateID As Integer = GetStateCodeFromAbbrev(con, sClean)
        If iStateID = 0 Then LogChange(logs, logTemplate, "Unknown " & sFieldName & ": " & sClean, sClean, String.Empty, EventType.Invalid_Entry)
        Return iStateID
    End Function

End Module
