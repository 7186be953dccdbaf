' Converts Laserfiche military discharge and marriage application records into the destination SQL
' database. The military routine builds a new document through DocumentsValidator and inserts it,
' then stores its instrument link and an insert event, and hands the new id to the grantor/grantee
' and image routines. The marriage routine walks the source TOC folder tree level by level from
' intMarriageApplicationsId and loads property values for each leaf before calling the
' per-document routine, which only attaches images to a document that already exists in the
' marriage license department. Both per-document routines read module-level sLF values that must
' already describe the current record, and both stamp, store and clear the shared logsList after
' each document, including after an exception.
Imports ConversionStorage
Imports ConversionStorage.DataController

Partial Module modMain

    ''' <summary>
    ''' Converts the TOC row the reader is positioned on into one military discharge document.
    ''' documentId stays 0 unless the lookup or the insert yields an id, and every collected log
    ''' entry is stamped with it.
    ''' </summary>
    Public Sub ProcessLaserficheMilitaryDischargeDocuments(ByVal dataReader As Object, ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection, ByVal cmdDest As SqlClient.SqlCommand, ByVal status As Status, ByVal logsList As List(Of Domain.ConversionLog))

        Dim docValidator As New DocumentsValidator()

        Dim documentId As Integer
        ' The "Unknown" placeholder gives log entries a label if something fails before the
        ' document number is resolved.
        Dim docConversionLog As New Domain.ConversionLog With {
            .DocNumber = "Unknown",
            .ConversionSection = ConversionSections.LFMilitary.ToString
        }
        Dim docNumber As String
        Dim instrumentName As String = sLFMilitaryInstrumentName
        Dim sourceDocCode As String = sLFDocType
        ' This is read outside the Try, so a failure here reaches the caller rather than the
        ' handler below.
        Dim tocId As Integer = GetDataField(dataReader, lfTocIdField)
        Try
            Dim departmentID As Integer = 1
            ' The default of 1 is always overwritten. The department scopes both the duplicate
            ' check and the validator.
            departmentID = GetDepartmentID(sqlDestConnection, MILITARY_DISCH_DEPT_NAME)
            docValidator.setDepartmentID(departmentID)
            docNumber = "Unknown"
            ' The receipt number is preferred. Without one the number is built from the sequence
            ' value, so a sequence of 42 gives "PVSEQ-42".
            If Not String.IsNullOrEmpty(sLFReceptNum) Then
                docNumber = sLFReceptNum
            Else
                docNumber = "PVSEQ-" & sLFPVSEQ
            End If
            ' The chosen number is written back to the shared field before cleaning, so later
            ' readers of sLFReceptNum see the uncleaned form.
            sLFReceptNum = docNumber
            ' The log receives the cleaned number, unlike the marriage routine, which records it
            ' before cleaning.
            docNumber = cleanText(docNumber, logsList, docConversionLog)
            docConversionLog.DocNumber = docNumber
            ' An empty source type falls back to the military code. A different type is logged as
            ' Unexpected_DocType and then replaced, so the document is stored with the military
            ' code either way.
            If String.IsNullOrEmpty(sourceDocCode) Then
                sourceDocCode = sLFMilitaryInstCode
            ElseIf sourceDocCode <> sLFMilitaryInstCode Then
                logsList.Add(ConversionLogWriter.CreateLogEntry(docConversionLog, "Unexpected Doc Type Processing " & sLFMilitaryInstrumentName, Nothing, sLFMilitaryInstCode, sourceDocCode, GlobalMethods.EventType.Unexpected_DocType))
                sourceDocCode = sLFMilitaryInstCode
            End If
            ' A positive id means the number already exists in this department. The record is then
            ' only logged as a duplicate, and its log entries carry the existing id.
            documentId = GetDocID(sqlDestConnection, docNumber, departmentID)
            If documentId > 0 Then
                ' This document already exists in converted_data system
                ConversionLogWriter.logErrorMessages("ReceptNo", _
                                 EventType.Duplicate_Doc_Numbers.ToString.Replace("_", " "), _
                                 "Duplicate Reception Number: " & docNumber, _
                                 "Reception Numbers must be unique within a department TocID: " & tocId.ToString & " not converted" _
                                 , docNumber, _
                                 "", _
                                 logsList, _
                                 docConversionLog)
            Else
                docValidator.setDocNumber(docNumber)
                Call status.UpdateStatus("Processing LF Military doc " & docNumber)
                ' A space left after cleaning aborts the record. The handler below logs it, and
                ' the collected entries are stored with documentId.
                If docNumber.Contains(" ") Then
                    Throw New DataFormatException("Document Number has spaces in it so we know we need to fix them")
                End If

                ' Perform DocValidator
                docValidator.setRecordingDateTime(dtLFRecDate, DEFAULT_DATE, logsList, docConversionLog)
                ' Page count, creation time and modification time come from TOC columns. Each
                ' getter and setter adds any conversion problem to logsList.
                docValidator.setPages(GetDataFieldAsInteger(dataReader, lfTocPageCountField, logsList, docConversionLog), logsList, docConversionLog)
                docValidator.setCreateDateTime(GetDataFieldAsDateTime(dataReader, lfTocCreateDateTimeField, logsList, docConversionLog), logsList, docConversionLog)
                docValidator.setLastModDateTime(GetDataFieldAsDateTime(dataReader, lfTocModifiedDateTimeField, logsList, docConversionLog), logsList, docConversionLog)
                ' The instrument code is resolved against the destination database, using the code
                ' chosen above.
                docValidator.setInstrumentCode(sqlDestConnection, sourceDocCode, logsList, docConversionLog)


                Dim book As String = sLFBook
                Dim page As String = sLFPage

                ' Book and page are applied only when at least one of them has a value.
                If Not String.IsNullOrEmpty(book) Or Not String.IsNullOrEmpty(page) Then

                    ' A leading zero rejects the whole document. delim is set only when book
                    ' matches, so book "012" alone gives "Book have(has)...", page alone gives
                    ' "Page have(has)...", and both give "Book,Page have(has)...".
                    If book.StartsWith("0") Or page.StartsWith("0") Then
                        Dim errorMessage As String = ""
                        Dim delim As String = ""
                        If book.StartsWith("0") Then
                            errorMessage = "Book"
                            delim = ","
                        End If
                        If page.StartsWith("0") Then
                            errorMessage &= delim & "Page"
                        End If

                        errorMessage &= " have(has) leading zeroes and Change Order is needed to correct this."

                        Throw New DataFormatException(errorMessage)
                    End If

                    docValidator.setBook(book, logsList, docConversionLog)
                    docValidator.setPage(page, logsList, docConversionLog)
                End If


                ' Comments from the source become the document notes.
                docValidator.setNotes(sLFComments, logsList, docConversionLog)

                ' setup document object
                Dim docRecord As Domain.Document = docValidator.Validate(logsList)

                ' A positive return counts as a successful insert. The id read back from Documents
                ' then drives every later step. On a zero return nothing more is stored, and the
                ' log entries keep the id from the lookup.
                If InsertDocRecord(sqlDestConnection, docRecord) > 0 Then
                    'This means insertion was a success
                    documentId = GetNewRecordID(sqlDestConnection, "Documents")


                    ' The instrument link is built from the validator's state once the new id is
                    ' known.
                    Dim documentInstrument As Domain.DocumentInstrument = docValidator.ValidateDocInstrument(documentId)
                    ConversionStorage.DataController.DocumentInstruments.StoreDocumentInstrument(documentInstrument)

                    InsertEventLogs(sqlDestConnection, documentId, docConversionLog.DocNumber, EventType.Insert_Record, 0)

                    ' Parties are processed before images, both keyed by the new id and both
                    ' adding to the same logsList.
                    Call ProcessLaserficheGrantorsGrantees(documentId, dataReader, sqlDestConnection, cmdDest, status, logsList)

                    Call ProcessLaserficheImages(documentId, dataReader, conSrc, sqlDestConnection, cmdDest, status, logsList)
                End If

            End If
            ' Entries are flushed per document, so none carry over to the next record.
            If logsList.Any Then
                For Each convlog As Domain.ConversionLog In logsList
                    convlog.DocID = documentId
                Next

                ConversionLogProvider.StoreConversionLogs(logsList)
                logsList.Clear()
            End If

        Catch ex As Exception
            ' The exception itself is written with document id 0. The entries gathered so far are
            ' stored separately under documentId.
            WriteConversionLog(0, docConversionLog.DocNumber, instrumentName, sourceDocCode, ex.Message, _
                          If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), _
                          "Exception occurred creating document record", _
                                ConversionSections.LFMilitary.ToString, _
                                EventType.Exception.ToString)
            ' The entries gathered before the failure are stored under this document and cleared.
            For Each convlog As Domain.ConversionLog In logsList
                convlog.DocID = documentId
            Next
            ConversionLogProvider.StoreConversionLogs(logsList)
            logsList.Clear()

        End Try

    End Sub


    ''' <summary>
    ''' Walks the TOC tree below intMarriageApplicationsId. Rows without children are treated as
    ''' documents and converted. Rows with children are queued, and their children are read one
    ''' level at a time until a level produces no further parents.
    ''' </summary>
    Public Sub ConvertLaserficheMarriageApplications(ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection)


        Dim dataTable As New DataTable
        Dim cmdDest As New SqlClient.SqlCommand
        Dim logsList As New List(Of Domain.ConversionLog)
        Dim deptLog As New Domain.ConversionLog
        Dim dataReader As OleDb.OleDbDataReader
        Dim tblName As String = "TOC"
        Dim sSql As String
        Dim status As Status
        Dim tocCount As Int32 = 0
        Dim docCount As Int32 = 0
        Dim cmd As Object = New OleDb.OleDbCommand
        Dim cntcmd As Object = New OleDb.OleDbCommand
        Dim docCountCommand As Object = New OleDb.OleDbCommand
        Dim da As Object = New OleDb.OleDbDataAdapter

        ' All three OLE DB commands share the source connection. cmd reads child rows, cntcmd
        ' counts each row's children, and docCountCommand counts the top level.
        cmd.Connection = conSrc
        cntcmd.Connection = conSrc
        docCountCommand.Connection = conSrc

        cmdDest.Connection = sqlDestConnection

        ' parentTocIdList is module-level, so it is cleared to keep ids from an earlier run out of
        ' this walk.
        parentTocIdList.Clear()

        ' Ids are concatenated into the SQL as integers.
        sSql = "SELECT * FROM " & tblName & " WHERE parentID = " & intMarriageApplicationsId 'Child Documents
        cmd.CommandText = sSql

        'build sql string to get count of parent TOC folder records 
        sSql = "SELECT COUNT(*) FROM " & tblName & " WHERE parentID = " & intMarriageApplicationsId 'Child Documents
        ' Appending "" before Val turns a null scalar into 0. The status total counts only the
        ' direct children, while rows at every depth increment it.
        docCountCommand.CommandText = sSql

        'Get number of Doc(s) 
        tocCount = Val(docCountCommand.ExecuteScalar & "")

        'create a status indicator
        status = New Status(tocCount)

        dataReader = cmd.executeReader()
        Dim parentTocId As Integer

        ' The cancel checkbox is checked before each row. Once cancelled, no new parents are
        ' queued, so the level loop below ends as well.
        Do While dataReader.Read() And Not frmMain.CheckBoxCancel.Checked


            status.incrementCount()
            ' parentTocId here is the row's own id, which is tested for children of its own.
            parentTocId = GetDataField(dataReader, lfTocIdField)


            sSql = "SELECT COUNT(*) FROM " & tblName & " WHERE parentID = " & parentTocId 'Child Documents
            cntcmd.CommandText = sSql

            'Get number of Doc(s) 
            docCount = Val(cntcmd.ExecuteScalar & "")

            ' A row with no children is a leaf. Its property values are loaded first, then the
            ' same reader row is passed on, and the document routine reads its TOC id from that
            ' row.
            If (docCount = 0) Then
                'We've reached a leaf node. Process its property values
                'and its document images.
                Call ProcessLaserfichePropValRecords(parentTocId, conSrc, sqlDestConnection, logsList)
                Call ProcessLaserficheMarriageApplicationDocuments(dataReader, conSrc, sqlDestConnection, cmdDest, status, logsList)
            Else
                'Still a parent object add the tocid to the parent list
                parentTocIdList.Add(parentTocId)
            End If


        Loop

        dataReader.Close()

        ' The level is copied and the list cleared, so children found while processing this level
        ' fill the list for the next pass. The loop ends when a level queues no parents.
        Do While parentTocIdList.Count > 0

            'We copy the parent list so we're not trying to loop through it and alter it at the same time
            Dim aTmpParentTocIdList As New List(Of Int32)

            For Each tmpParentID As Int32 In parentTocIdList
                aTmpParentTocIdList.Add(tmpParentID)
            Next

            parentTocIdList.Clear()

            For Each LFParentID As Int32 In aTmpParentTocIdList

                sSql = "SELECT * FROM " & tblName & " WHERE parentID = " & LFParentID 'Child Documents
                cmd.CommandText = sSql

                ' The reader is reassigned for each parent and closed before the next one opens.
                dataReader = cmd.executeReader()
                Dim tocID As Integer
                Do While dataReader.Read() And Not frmMain.CheckBoxCancel.Checked


                    status.incrementCount()
                    tocID = GetDataField(dataReader, lfTocIdField)


                    sSql = "SELECT COUNT(*) FROM " & tblName & " WHERE parentID = " & tocID 'Child Documents
                    cntcmd.CommandText = sSql

                    'Get number of Doc(s) 
                    docCount = Val(cntcmd.ExecuteScalar & "")

                    If (docCount = 0) Then
                        'We've reached a leaf node. Process its property values
                        'and its document images.
                        Call ProcessLaserfichePropValRecords(tocID, conSrc, sqlDestConnection, logsList)
                        Call ProcessLaserficheMarriageApplicationDocuments(dataReader, conSrc, sqlDestConnection, cmdDest, status, logsList)
                    Else
                        'Still a parent object add the tocid to the parent list
                        parentTocIdList.Add(tocID)
                    End If


                Loop

                dataReader.Close()

            Next

        Loop

        ' Only the commands are disposed here. Both connections belong to the caller.
        cmdDest.Dispose()
        cmd.Dispose()
        cntcmd.Dispose()
        docCountCommand.Dispose()


    End Sub

    ''' <summary>
    ''' Attaches marriage application images to an existing document with the same number in the
    ''' marriage license department. A new document is never created.
    ''' </summary>
    Public Sub ProcessLaserficheMarriageApplicationDocuments(ByVal dataReader As Object, ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection, ByVal cmdDest As SqlClient.SqlCommand, ByVal status As Status, ByVal logsList As List(Of Domain.ConversionLog))

        Dim docValidator As New DocumentsValidator()

        Dim documentId As Integer
        Dim instrumentId As Integer?
        Dim docConversionLog As New Domain.ConversionLog With {
            .DocNumber = "Unknown",
            .ConversionSection = ConversionSections.LFMarriageApps.ToString
        }
        Dim docNumber As String
        Dim instrumentName As String = sLFMarriageApplicationInstrumentName
        Dim sourceDocCode As String = sLFDocType
        Dim tocId As Integer = GetDataField(dataReader, lfTocIdField)
        Try
            Dim departmentID As Integer = 1
            departmentID = GetDepartmentID(sqlDestConnection, MARRIAGE_LICENSE_DEPT_NAME)
            docValidator.setDepartmentID(departmentID)

            docNumber = "Unknown"
            If Not String.IsNullOrEmpty(sLFReceptNum) Then
                docNumber = sLFReceptNum
            Else
                docNumber = "PVSEQ-" & sLFPVSEQ
            End If
            ' The log is labelled with the raw number, while the lookup below uses the cleaned
            ' one.
            sLFReceptNum = docNumber
            docConversionLog.DocNumber = docNumber
            docNumber = cleanText(docNumber, logsList, docConversionLog)
            ' Same fallback and override as the military routine, using the marriage application
            ' code.
            If String.IsNullOrEmpty(sourceDocCode) Then
                sourceDocCode = sLFMarriageApplicationInstCode
            ElseIf sourceDocCode <> sLFMarriageApplicationInstCode Then
                logsList.Add(ConversionLogWriter.CreateLogEntry(docConversionLog, "Unexpected Doc Type Processing Marriage Applications", Nothing, sLFMarriageApplicationInstCode, sourceDocCode, GlobalMethods.EventType.Unexpected_DocType))
                sourceDocCode = sLFMarriageApplicationInstCode
            End If

            Call status.UpdateStatus("Processing LF MA doc " & docNumber)

            documentId = GetDocID(sqlDestConnection, docNumber, departmentID)
            ' An existing document receives the images. Otherwise No_Marriage_License_Found is
            ' logged and the images are skipped.
            If documentId > 0 Then
                ' This document already exists in converted_data system
                ProcessLaserficheImages(documentId, dataReader, conSrc, sqlDestConnection, cmdDest, status, logsList)
            Else

                ConversionLogWriter.logErrorMessages("ReceptNo", _
                                 EventType.No_Marriage_License_Found.ToString.Replace("_", " "), _
                                 "No ML record found for MA Reception Number: " & docNumber, _
                                 "Images skipped because no existing Marriage License record could be found" _
                                 , docNumber, _
                                 "", _
                                 logsList, _
                                 docConversionLog)
            End If
            ' The entries are stamped with whatever id the lookup returned and are flushed so the
            ' next record starts empty.
            If logsList.Any Then
                For Each convlog As Domain.ConversionLog In logsList
                    convlog.DocID = documentId
                Next

                ConversionLogProvider.StoreConversionLogs(logsList)
                logsList.Clear()
            End If

        Catch ex As Exception
            ' As in the military routine, the exception is written with id 0 and the collected
            ' entries are then stored and cleared.
            WriteConversionLog(0, docConversionLog.DocNumber, instrumentName, sourceDocCode, ex.Message, _
                          If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), _
                          "Exception occurred creating document record", _
                                ConversionSections.LFMarriageApps.ToString, _
                                EventType.Exception.ToString)
            ' The entries gathered before the failure are stored under this document and cleared.
            For Each convlog As Domain.ConversionLog In logsList
                convlog.DocID = documentId
            Next
            ConversionLogProvider.StoreConversionLogs(logsList)
            logsList.Clear()

        End Try

    End Sub

End Module
