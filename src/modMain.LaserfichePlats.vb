' Converts Laserfiche plat records and death-certificate records from a source TOC table into
' document records in the destination SQL Server database. ProcessLaserfichePlatDocuments takes
' one source row plus values set outside the method. It feeds them through a DocumentsValidator
' and skips reception numbers already used in the department. It then inserts the document,
' followed by its grantors/grantees, legal and image data, and flushes the shared logsList under
' that document id. ConvertLaserficheDeaths walks the TOC tree level by level from the
' death-certificate folder, converting entries that have no children and queuing the rest in
' parentTocIdList for the next pass.
Imports Microsoft.VisualBasic.FileIO
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain
Imports ConversionReview.ExceptionLogging

Partial Module modMain

#Region "Declarations"

    ''' <summary>
    ''' Expects dataReader to be positioned on the current TOC row; logsList is owned by the caller
    ''' and is emptied here on both the normal and the exception path.
    ''' </summary>
    Public Sub ProcessLaserfichePlatDocuments(ByVal dataReader As Object, ByVal conSrc As Object, ByVal sqlDestConnection As SqlConnection,
                                               ByVal cmdDest As SqlCommand,
                                               ByVal conversionStatus As Status, ByVal logsList As List(Of ConversionLog))

        Dim validator As New DocumentsValidator()
        Dim documentId As Integer
        ' DocNumber stays "Unknown" until a reception number is chosen, so an exception raised
        ' before that is logged under "Unknown".
        Dim logEntry As New ConversionLog With {.DocNumber = "Unknown", .ConversionSection = ConversionSections.LFPlats.ToString}
        Dim instrumentDescription As String = sLFPlatInstrumentName
        Dim instrumentCode As String = sLFDocType
        ' Read before the Try, so a TOC id that CInt cannot convert throws to the caller without
        ' being logged by the Catch below.
        Dim tocId As Integer = CInt(GetDataField(dataReader, lfTocIdField))
        Dim departmentId As Integer

        Try

            ' An empty doc type falls back to the plat code; any other code is logged as
            ' Unexpected_DocType, but conversion still proceeds with that code.
            If String.IsNullOrEmpty(instrumentCode) Then
                instrumentCode = sLFPlatInstCode
            ElseIf Not instrumentCode = sLFPlatInstCode Then
                logsList.Add(ConversionLogWriter.CreateLogEntry(logEntry,
                                                                "Unexpected Doc Type Processing " + sLFPlatInstrumentName, Nothing,
                                                                sLFPlatInstCode, instrumentCode, GlobalMethods.EventType.Unexpected_DocType))
            End If

            departmentId = 1
            'set Department to Real Estate Department (RE)
            departmentId = GetDepartmentID(sqlDestConnection, PLAT_DEPT_NAME)
            ' The department must be set before the number is checked, because GetDocID looks for
            ' duplicates only within this department.
            validator.setDepartmentID(departmentId)

            'set Reception Number
            Dim docNumber As String = "Unknown"
            ' With no reception number, the PVSEQ value is used, e.g. sLFPVSEQ "123" gives
            ' "PVSEQ-123"; the result is written back to sLFReceptNum so later steps see the same
            ' number.
            If Not String.IsNullOrEmpty(sLFReceptNum) Then
                docNumber = sLFReceptNum
            Else
                docNumber = "PVSEQ-" & sLFPVSEQ
            End If
            sLFReceptNum = docNumber

            logEntry.DocNumber = docNumber
            ' The log entry keeps the uncleaned number, while the duplicate lookup and the record
            ' itself use the cleaned one.
            docNumber = Cleaner.cleanText(docNumber, logsList, logEntry)
            documentId = GetDocID(sqlDestConnection, docNumber, departmentId)
            ' A positive id means the number already exists; nothing is inserted, and the logs
            ' below are stored against that existing document id.
            If documentId > 0 Then
                ConversionLogWriter.logErrorMessages("ReceptNo", EventType.Duplicate_Doc_Numbers.ToString.Replace("_", " "),
                                 "Duplicate Reception Number: " & docNumber, "Reception Numbers must be unique within a department TocID: " & tocId & " not converted", docNumber, "", logsList, logEntry)
            Else
                validator.setDocNumber(docNumber)
                conversionStatus.UpdateStatus("Processing LF Plat doc " & docNumber, False)

                'check for spaces in the document number
                If docNumber.Contains(" ") Then
                    ' Throwing skips the log flush below. The Catch stores the entries already
                    ' in logsList under this document and clears them.
                    Throw New DataFormatException("Document Number has spaces in it so we know we need to fix them")
                End If

                ' From here the setters only record values and log issues; the Document is not
                ' built until Validate runs.
                validator.setRecordingDateTime(dtLFRecDate, DEFAULT_DATE, logsList, logEntry)

                'set Number of Pages
                validator.setPages(GetDataFieldAsInteger(dataReader, lfTocPageCountField, logsList, logEntry), logsList, logEntry)
                validator.setCreateDateTime(GetDataFieldAsDateTime(dataReader, lfTocCreateDateTimeField, logsList, logEntry), logsList, logEntry)
                validator.setLastModDateTime(GetDataFieldAsDateTime(dataReader, lfTocModifiedDateTimeField, logsList, logEntry), logsList, logEntry)
                validator.setInstrumentCode(sqlDestConnection, instrumentCode, logsList, logEntry)

                'Set DocBook
                Dim strBook As String = sLFBook
                Dim strPage As String = sLFPage

                ' Runs when either book or page has text. Example: book "012" with page "5" throws
                ' "Book have(has) leading zeroes...", and both zero-led give "Book,Page
                ' have(has)...". The throw leaves the document uninserted and sends it to the
                ' Catch.
                If Not String.IsNullOrEmpty(strBook) Or Not String.IsNullOrEmpty(strPage) Then
                    Dim replacementText As String = ""
                    Dim delimiter As String = ""
                    If strBook.StartsWith("0") Or strPage.StartsWith("0") Then
                        If strBook.StartsWith("0") Then
                            replacementText = "Book"
                            delimiter = ","
                        End If
                        If strPage.StartsWith("0") Then
                            replacementText = replacementText & delimiter & "Page"
                        End If
                        replacementText = replacementText & " have(has) leading zeroes and Change Order is needed to correct this."

                        Throw New DataFormatException(replacementText)
                    End If
                    validator.setBook(strBook, logsList, logEntry)
                    validator.setPage(strPage, logsList, logEntry)
                End If

                validator.setNotes(sLFComments, logsList, logEntry)


                ' Validate assembles the Document from everything set above; InsertDocRecord
                ' returning 0 skips all child processing.
                Dim doc As Document = validator.Validate(logsList)

                'set Guarantor and Grantee
                If InsertDocRecord(sqlDestConnection, doc) > 0 Then
                    ' The new id is read back on the same connection immediately after the insert.
                    ' The document instrument, the insert event and the three child routines all
                    ' key off it, in the order shown.
                    documentId = GetNewRecordID(sqlDestConnection, "Documents")
                    Dim insertDocumentInstrument = validator.ValidateDocInstrument(documentId)
                    DocumentInstruments.StoreDocumentInstrument(insertDocumentInstrument)
                    InsertEventLogs(sqlDestConnection, documentId, logEntry.DocNumber, EventType.Insert_Record, 0)
                    ProcessLaserficheGrantorsGrantees(documentId, dataReader, sqlDestConnection, cmdDest, conversionStatus, logsList)
                    ProcessLaserficheLegal(documentId, dataReader, sqlDestConnection, cmdDest, conversionStatus, logsList)
                    ProcessLaserficheImages(documentId, dataReader, conSrc, sqlDestConnection, cmdDest, conversionStatus, logsList)
                End If
            End If

            'Store out logs
            If logsList.Any Then
                ' Every pending entry is stamped with documentId: the new id, the existing
                ' duplicate id, or whatever GetDocID returned when no insert happened.
                For Each log In logsList
                    log.DocID = documentId
                Next
                ConversionLogProvider.StoreConversionLogs(logsList)
                ' Clearing keeps these entries from being stored again with the next document's
                ' id, since the caller reuses the same list.
                logsList.Clear()
            End If

        Catch ex As Exception
            ' The exception row is written with document id 0, and includes the inner exception
            ' text when one exists.
            WriteConversionLog(0, logEntry.DocNumber, instrumentDescription, instrumentCode, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), "Exception occurred creating document record", ConversionSections.LFPlats.ToString, EventType.Exception.ToString)
            ' The entries gathered before the failure are stored under this document and cleared,
            ' so they are not stamped with the next document's id.
            For Each log In logsList
                ' documentId may already hold the new record's id if the failure came after the
                ' insert, so partial work is still tied to it.
                log.DocID = documentId
            Next
            ConversionLogProvider.StoreConversionLogs(logsList)
            logsList.Clear()
        End Try

    End Sub

#End Region

#Region "Laserfiche Deaths Conversion"

    'Convert LF Deaths Docs
    Public Sub ConvertLaserficheDeaths(ByVal conSrc As Object, ByVal sqlDestConnection As System.Data.SqlClient.SqlConnection)

        Dim parentList As List(Of Integer)
        Dim intTocID As Integer
        Dim intParentTocID As Integer
        Dim dsTemp As New DataTable
        Dim cmdLF, cmdCount, cmdParentCount As Object
        Dim cmdDest As New SqlCommand
        Dim daCount As Object

        Dim rsLF As OleDbDataReader
        Dim logsList As New List(Of ConversionLog)
        Dim logEntry As New ConversionLog
        Dim tocTable As String = "TOC"
        Dim sql As String
        Dim conversionStatus As Status
        Dim rowCount As Integer = 0
        Dim childCount As Integer = 0

        cmdLF = New System.Data.OleDb.OleDbCommand
        cmdCount = New System.Data.OleDb.OleDbCommand
        cmdParentCount = New System.Data.OleDb.OleDbCommand
        daCount = New System.Data.OleDb.OleDbDataAdapter

        cmdLF.Connection = conSrc
        cmdCount.Connection = conSrc
        cmdParentCount.Connection = conSrc
        cmdDest.Connection = sqlDestConnection

        ' parentTocIdList is shared at module level; clearing it drops folders queued by an
        ' earlier run.
        parentTocIdList.Clear()

        'Get Recs TOC Recs
        sql = "SELECT * FROM " & tocTable & " WHERE parentID = " & intDeathCertsId
        ' The first pass reads only the direct children of the death-certificate folder.
        cmdLF.CommandText = sql
        sql = "SELECT COUNT(*) FROM " & tocTable & " WHERE parentID = " & intDeathCertsId
        cmdParentCount.CommandText = sql

        ' Appending "" lets Val turn a null scalar into 0. This count covers only the folder's
        ' direct children and sizes the Status shown to the user.
        rowCount = Val(cmdParentCount.ExecuteScalar & "")
        conversionStatus = New Status(rowCount)

        rsLF = cmdLF.executeReader

        ' Cancellation is checked before each row; once the box is ticked no more rows are
        ' processed.
        While rsLF.Read And Not frmMain.CheckBoxCancel.Checked
            conversionStatus.incrementCount()
            intParentTocID = GetDataField(rsLF, lfTocIdField)
            sql = "SELECT COUNT(*) FROM " & tocTable & " WHERE parentID = " & intParentTocID
            cmdCount.CommandText = sql
            ' One COUNT query per row decides whether the entry is a document (no children) or a
            ' folder to descend into later.
            childCount = Val(cmdCount.ExecuteScalar & "")

            If childCount = 0 Then
                'get Prop Vals
                ProcessLaserfichePropValRecords(intParentTocID, conSrc, sqlDestConnection, logsList)
                ProcessLaserficheDeathDocuments(rsLF, conSrc, sqlDestConnection, cmdDest, conversionStatus, logsList)
            Else
                parentTocIdList.Add(intParentTocID)
            End If

        End While

        rsLF.Close()

        ' Each pass handles one tree level. Example: folder A containing folder B containing
        ' document C gives three passes (A queued, then B queued, then C converted), and the loop
        ' ends when a pass queues nothing. After cancellation no rows are read, nothing is queued,
        ' and the loop ends.
        While parentTocIdList.Count > 0
            parentList = New List(Of Integer)

            'always work with a copy so that the new parents can be added back
            'while processing the parents
            For Each RecID In parentTocIdList
                ' The queue is copied and cleared, so folders found during this pass are queued
                ' for the next pass instead of altering the list being iterated.
                parentList.Add(RecID)
            Next

            'remove recid
            parentTocIdList.Clear()

            For Each tocID In parentList
                sql = "SELECT * FROM " & tocTable & " WHERE parentID = " & tocID

                cmdLF.CommandText = sql
                ' cmdLF and rsLF are reused for every folder; each reader is closed before the
                ' next ExecuteReader.
                rsLF = cmdLF.executeReader

                While rsLF.Read And Not frmMain.CheckBoxCancel.Checked
                    conversionStatus.incrementCount()
                    intTocID = GetDataField(rsLF, lfTocIdField)
                    sql = "SELECT COUNT(*) FROM " & tocTable & " WHERE parentID = " & intTocID
                    cmdCount.CommandText = sql
                    childCount = Val(cmdCount.ExecuteScalar & "")

                    If childCount = 0 Then
                        'get Prop Vals
                        ProcessLaserfichePropValRecords(intTocID, conSrc, sqlDestConnection, logsList)
                        ProcessLaserficheDeathDocuments(rsLF, conSrc, sqlDestConnection, cmdDest, conversionStatus, logsList)
                    Else
                        parentTocIdList.Add(intTocID)
                    End If
                End While
                rsLF.Close()
            Next
        End While

        'cleanup
        cmdDest.Dispose()
        ' Only the commands are disposed; both connections belong to the caller and stay open.
        cmdLF.Dispose()
        cmdCount.Dispose()
        cmdParentCount.Dispose()

    End Sub

#End Region

End Module
