Imports System.Data.SqlClient
Imports System.IO
Imports ConversionStorage

Partial Module GlobalMethods

    ''' <summary>
    ''' Writes ConversionReport.txt in logPath: the number of ConversionLog rows per section and type.
    ''' </summary>
    Public Sub DoConversionReport(ByVal con As SqlConnection, ByVal logPath As String, ByVal status As Status)
        status.UpdateStatus("Writing conversion report...")
        WriteReport(con, logPath, "ConversionReport.txt",
                    "Section" & vbTab & "Type" & vbTab & "Rows",
                    "SELECT ConversionSection, Type, COUNT(*) FROM ConversionLog GROUP BY ConversionSection, Type ORDER BY ConversionSection, Type")
    End Sub

    ''' <summary>
    ''' Writes DocCountReport.txt in logPath: the number of converted documents per department and
    ''' instrument, and in all.
    ''' </summary>
    Public Sub DoDocCountsReport(ByVal con As SqlConnection, ByVal logPath As String)
        WriteReport(con, logPath, "DocCountReport.txt",
                    "Department" & vbTab & "Instrument" & vbTab & "Documents",
                    "SELECT dp.DepartmentName, i.InstrumentName, COUNT(*) FROM Documents d LEFT JOIN Departments dp ON dp.DepartmentID = d.DepartmentID " &
                    "LEFT JOIN DocumentInstruments di ON di.DocID = d.DocID LEFT JOIN Instruments i ON i.InstrumentID = di.InstrumentId " &
                    "GROUP BY dp.DepartmentName, i.InstrumentName ORDER BY dp.DepartmentName, i.InstrumentName",
                    "Total documents", "SELECT COUNT(*) FROM Documents")
    End Sub

    ''' <summary>
    ''' Writes MarriageLicenseReport.txt in logPath: the marriage licenses, how many have their
    ''' document and their recorded document, and the licenses whose document is missing.
    ''' </summary>
    Public Sub DoMarriageLicenseBalanceReport(ByVal con As SqlConnection, ByVal logPath As String)
        WriteReport(con, logPath, "MarriageLicenseReport.txt",
                    "Licenses", "SELECT COUNT(*) FROM MarriageLicenses",
                    "Licenses with their document", "SELECT COUNT(*) FROM MarriageLicenses m INNER JOIN Documents d ON d.DocID = m.DocID",
                    "Licenses with their recorded document", "SELECT COUNT(*) FROM MarriageLicenses m INNER JOIN Documents d ON d.DocID = m.RecordedDocID",
                    "Licenses without a document" & vbTab & "DocID",
                    "SELECT m.LicenseNumber, m.DocID FROM MarriageLicenses m LEFT JOIN Documents d ON d.DocID = m.DocID WHERE d.DocID IS NULL ORDER BY m.LicenseNumber")
    End Sub

    ''' <summary>
    ''' Writes TitlesReport.txt in logPath: per instrument (title), its documents, parties, legals and images.
    ''' </summary>
    Public Sub DoTitlesBalancingReport(ByVal con As SqlConnection, ByVal logPath As String)
        Dim sections As New List(Of String)
        For Each sTable As String In {"Documents", "Parties", "Legals", "Images"}
            sections.Add("Instrument" & vbTab & sTable)
            sections.Add("SELECT i.InstrumentName, COUNT(*) FROM [" & sTable & "] t INNER JOIN DocumentInstruments di ON di.DocID = t.DocID " &
                         "LEFT JOIN Instruments i ON i.InstrumentID = di.InstrumentId GROUP BY i.InstrumentName ORDER BY i.InstrumentName")
        Next
        WriteReport(con, logPath, "TitlesReport.txt", sections.ToArray())
    End Sub

    ''' <summary>
    ''' Logs each document that has no Images row as a File_Not_Found ConversionLog row.
    ''' </summary>
    Public Sub FindDocumentsWithoutImages(ByVal con As SqlConnection, ByVal status As Status)
        Dim cmd As New SqlCommand("SELECT d.DocID, d.DocNumber FROM Documents d LEFT JOIN Images i ON i.DocID = d.DocID WHERE i.DocID IS NULL ORDER BY d.DocID", con)
        Dim logs As New List(Of Domain.ConversionLog)
        Dim reader As SqlDataReader = cmd.ExecuteReader()
        While reader.Read()
            status.incrementCount()
            status.UpdateStatus("Document without images: " & reader("DocNumber").ToString())
            logs.Add(New Domain.ConversionLog With {.DocID = CInt(reader("DocID")), .DocNumber = reader("DocNumber").ToString(),
                     .ConversionSection = ConversionSections.Conversion.ToString(), .Type = EventType.File_Not_Found.ToString(),
                     .Comment = "Document has no images"})
        End While
        reader.Close()
        cmd.Dispose()
        DataController.ConversionLogProvider.StoreConversionLogs(logs)
    End Sub

    ''' <summary>
    ''' Writes sFileName into logPath: its name and the time, then for each heading and query pair
    ''' the heading and one tab-separated line per row of the query.
    ''' </summary>
    Private Sub WriteReport(ByVal con As SqlConnection, ByVal logPath As String, ByVal sFileName As String, ByVal ParamArray sHeadingsAndQueries() As String)
        If logPath.EndsWith("\") = False Then
            logPath = logPath & "\"
        End If
        Using writer As New StreamWriter(logPath & sFileName, False)
            writer.WriteLine(Path.GetFileNameWithoutExtension(sFileName) & " " & Now.ToString())
            For i As Integer = 0 To sHeadingsAndQueries.Length - 2 Step 2
                writer.WriteLine()
                writer.WriteLine(sHeadingsAndQueries(i))
                Dim cmd As New SqlCommand(sHeadingsAndQueries(i + 1), con)
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim values(reader.FieldCount - 1) As Object
                        reader.GetValues(values)
                        writer.WriteLine(String.Join(vbTab, values))
                    End While
                End Using
                cmd.Dispose()
            Next
        End Using
    End Sub

End Module
