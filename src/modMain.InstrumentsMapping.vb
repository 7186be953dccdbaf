' Loads old-to-new instrument code pairs from the mapping table into a dictionary through the
' caller's ODBC command, and gives blank instrument values a fallback document type.
#Region "Imports"
Imports System.Data.OleDb
Imports System.Data.Odbc
#End Region

Module modMain

    Public Function loadInstrumentsMappingFile(ByVal odbcSrcCommand As Odbc.OdbcCommand, ByVal odbcDataAdapter As Odbc.OdbcDataAdapter) As Dictionary(Of String, String)
        Dim instrumentsMapping As New Dictionary(Of String, String)
        Dim dTable As New DataTable
        ' Rows with a null OldCode are filtered out, so each key read below has a value.
        Dim strSQL = "SELECT OldCode, NewCode FROM " & instrumentsMappingTable & " where OldCode IS NOT NULL"
        ' The caller's command is reused with its text overwritten, so it must be bound to a
        ' connection that ExecuteReader can run on.
        odbcSrcCommand.CommandText = strSQL
        odbcDataAdapter.SelectCommand = odbcSrcCommand
        odbcDataAdapter.Fill(dTable)
        Dim dReader = odbcSrcCommand.ExecuteReader()
        Dim iCount As Integer = 0
        ' The reader is closed in the Finally, so a throw in the loop does not leave it open.
        Try
            While dReader.Read()
                iCount += 1
                Dim sKey As String = ""
                Dim sValue As String = ""
                sKey = CStr(dReader.Item("OldCode"))
                sValue = CStr(dReader.Item("NewCode"))
                ' Add throws on a repeated OldCode, so the table must hold each old code once.
                instrumentsMapping.Add(sKey, sValue)
            End While
        Finally
            dReader.Close()
        End Try
        Return instrumentsMapping
    End Function

    Public Function mapDocType(ByVal sInstrument As String) As String
        ' Both Nothing and "" return MISC; any other value, such as "ABC", is returned unchanged.
        If String.IsNullOrEmpty(sInstrument) Then
            Return "MISC"
        ElseIf sInstrument.Equals("") Then
            Return ""
        Else
            Return sInstrument
        End If
    End Function
End Module
