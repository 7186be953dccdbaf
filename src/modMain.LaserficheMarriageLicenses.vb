' Converts marriage license entries from a hierarchical TOC table, read over an OleDb connection,
' into document records on a SQL Server connection. Each walk starts from the rows whose parentID
' is a fixed root id and counts each row's children. Rows with no children are leaves:
' ProcessLaserfichePropValRecords runs first, then a document routine that reads module-level sLF
' values, so those two calls must stay in that order. Rows with children go into the shared
' parentTocIdList, which is drained one level at a time until a level queues nothing. Log entries
' gather in one list that the document routine stores and clears after each row.
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController
Imports System.Data.SqlClient

Partial Module modMain


    ''' <summary>
    ''' Walks the tree under intMarriageLicensesId and converts each leaf row. The cancel checkbox
    ''' is checked before every row, and all three source commands share conSrc.
    ''' </summary>
    Public Sub ConvertLaserficheMarriageLicenses(ByVal conSrc As Object, ByVal sqlDestConnection As SqlConnection)
        Dim daDepartments As New DataTable
        Dim cmdSrcAlternate, cmdSrcParent, cmdSrcCount, adptSrc
        Dim cmdDest As New SqlCommand
        Dim logsList As New List(Of ConversionLog)
        Dim logEntry As New ConversionLog
        Dim datSrcReader As OleDb.OleDbDataReader
        Dim strTableName As String = "TOC"
        Dim strSQL As String
        Dim status As Status
        Dim intParentRecordCount As Integer = 0
        Dim intChildrenCount As Integer = 0
        Dim intTocId As Integer

        cmdSrcParent = New OleDb.OleDbCommand
        cmdSrcAlternate = New OleDb.OleDbCommand
        cmdSrcCount = New OleDb.OleDbCommand
        adptSrc = New OleDb.OleDbDataAdapter

        cmdSrcParent.Connection = conSrc
        cmdSrcAlternate.Connection = conSrc
        cmdSrcCount.Connection = conSrc

        cmdDest.Connection = sqlDestConnection

        'Get the top level marriage license records
        parentTocIdList.Clear()
        ' The SQL is built by joining the table name and an integer id into the text, so only
        ' numeric ids ever reach it.
        strSQL = "SELECT * FROM " & strTableName & " WHERE parentID = " & intMarriageLicensesId
        cmdSrcParent.CommandText = strSQL

        'Get the count of records so the status can know how many there are
        strSQL = "SELECT COUNT(*) FROM " & strTableName & " WHERE parentID = " & intMarriageLicensesId
        cmdSrcCount.CommandText = strSQL
        ' Appending "" lets Val turn a null or DBNull scalar into 0; a count of 12 gives 12. Rows
        ' at every depth call incrementCount, but this total counts only the root's direct
        ' children.
        intParentRecordCount = Val(cmdSrcCount.ExecuteScalar & "")
        status = New Status(intParentRecordCount)

        datSrcReader = cmdSrcParent.executeReader
        ' Because And is used rather than AndAlso, Read runs even when cancel is checked; the loop
        ' ends on the first row read after the box is ticked.
        Do While datSrcReader.Read And frmMain.CheckBoxCancel.Checked = False
            status.incrementCount()
            intTocId = GetDataField(datSrcReader, lfTocIdField)
            'Get any children this record may have
            strSQL = "SELECT COUNT(*) FROM " & strTableName & " WHERE parentID = " & intTocId
            cmdSrcAlternate.CommandText = strSQL

            'Process only if no children
            intChildrenCount = Val(cmdSrcAlternate.ExecuteScalar & "")

            ' This is the leaf-or-folder decision. A row with 3 children is queued for the next
            ' pass, while a row with 0 children is converted now.
            If intChildrenCount = 0 Then
                'process the record if there are no children
                ProcessLaserfichePropValRecords(intTocId, conSrc, sqlDestConnection, logsList)

                ' The reader is passed still on the current row, because the document routine
                ' reads that row's TOC id, page count and timestamps from it.
                ProcessLaserficheMarriageLicenseDocuments(datSrcReader, conSrc, sqlDestConnection, cmdDest, status, logsList)
            Else
                'Add this doc to the list of parents that have children
                parentTocIdList.Add(intTocId)
            End If
        Loop
        datSrcReader.Close()

        ' This pass is breadth-first. Each pass takes the current level, clears the shared list,
        ' reads every queued parent's children, and lets folder children refill the list. If
        ' cancel is checked, no rows are read and nothing is queued, so the loop ends after the
        ' current pass.
        Do While parentTocIdList.Count > 0
            'create a copy of the parent list
            Dim tempParentTocIdList As New List(Of Integer)
            ' The copy is required because the body adds to parentTocIdList, and changing a list
            ' while a For Each runs over it throws InvalidOperationException.
            For Each parentTocId As Integer In parentTocIdList
                tempParentTocIdList.Add(parentTocId)
            Next
            parentTocIdList.Clear()

            For Each parentTocId As Integer In tempParentTocIdList
                strSQL = "SELECT * FROM " & strTableName & " WHERE parentID = " & parentTocId
                cmdSrcParent.CommandText = strSQL
                ' cmdSrcParent is reused for each parent, so each reader is closed before the next
                ' parent's query opens a new one.
                datSrcReader = cmdSrcParent.executeReader
                Do While datSrcReader.Read And frmMain.CheckBoxCancel.Checked = False
                    status.incrementCount()
                    intTocId = GetDataField(datSrcReader, lfTocIdField)
                    'Get any children this record may have
                    strSQL = "SELECT COUNT(*) FROM " & strTableName & " WHERE parentID = " & intTocId
                    cmdSrcAlternate.CommandText = strSQL

                    'Process only if no children
                    intChildrenCount = Val(cmdSrcAlternate.ExecuteScalar & "")

                    If intChildrenCount = 0 Then
                        'process the record if there are no children
                        ProcessLaserfichePropValRecords(intTocId, conSrc, sqlDestConnection, logsList)

                        ProcessLaserficheMarriageLicenseDocuments(datSrcReader, conSrc, sqlDestConnection, cmdDest, status, logsList)
                    Else
                        'Add this doc to the list of parents that have children
                        parentTocIdList.Add(intTocId)
                    End If
                Loop
                datSrcReader.Close()
            Next
        Loop
        cmdDest.Dispose()
        cmdSrcParent.Dispose()
        cmdSrcAlternate.Dispose()
        cmdSrcCount.Dispose()
    End Sub

    ''' <summary>
    ''' Builds one Document for the current TOC row through DocumentsValidator and inserts it. It
    ''' then adds the instrument, event log, grantors and grantees, legal data and images under the
    ''' new id. Most field values come from module-level sLF variables; only the TOC id, page count
    ''' and create and modified times come from the reader. Logs are stamped with a doc id, stored
    ''' and cleared on the success path and the exception path alike.
    ''' </summary>
    Public Sub ProcessLaserficheMarriageLicenseDocuments(ByVal dataReader As Object, ByVal conSrc As Object, ByVal sqlDestConnection As SqlConnection, ByVal cmdDest As SqlCommand, ByVal status As Status, ByVal logsList As List(Of ConversionLog))
        Dim documentValidator As New DocumentsValidator
        Dim intDocId, intTocID, intDepartmentID, intPageCount As Integer
        Dim strInstrumentName, strDocType, strLFBook, strLFPage As String
        ' DocNumber starts as "Unknown" so entries logged before the reception number is known
        ' still have a label.
        Dim docLogEntry As New ConversionLog With {.DocNumber = "Unknown", .ConversionSection = ConversionSections.LFMarriageLics.ToString}
        Dim documentRecord As Document
        Dim documentInstrument As DocumentInstrument
        Dim updateLogEntry As ConversionLog
        strInstrumentName = sLFMarriageLicenseInstrumentName
        strDocType = sLFDocType
        intTocID = GetDataField(dataReader, lfTocIdField)
        Try

            intDepartmentID = GetDepartmentID(sqlDestConnection, MARRIAGE_LICENSE_DEPT_NAME)
            documentValidator.setDepartmentID(intDepartmentID)

            'The Reception Number will be the PVSEQ number and will be unique
            Dim strReceptionNum As String = "Unknown"
            ' If there is no reception number, one is made from the sequence value; sLFPVSEQ 4512
            ' gives "PVSEQ-4512". The result is written back to sLFReceptNum, and the log entry
            ' keeps this form from before cleaning.
            If Not String.IsNullOrEmpty(sLFReceptNum) Then
                strReceptionNum = sLFReceptNum
            Else
                strReceptionNum = "PVSEQ-" & sLFPVSEQ
            End If

            'set the current reception number
            sLFReceptNum = strReceptionNum
            docLogEntry.DocNumber = strReceptionNum

            'set the document number
            strReceptionNum = Cleaner.cleanText(strReceptionNum, logsList, docLogEntry)

            ' The doc type always ends up as the marriage license instrument code. An empty type
            ' is replaced without a log entry, while any other value is logged as
            ' Unexpected_DocType and then overridden.
            If String.IsNullOrEmpty(strDocType) Then
                strDocType = sLFMarriageLicenseInstCode
            ElseIf strDocType <> sLFMarriageLicenseInstCode Then
                logsList.Add(
                    ConversionLogWriter.CreateLogEntry(docLogEntry, "Unexpected Doc Type Processing Marriage Licenses", Nothing, sLFMarriageLicenseInstCode, strDocType, GlobalMethods.EventType.Unexpected_DocType)
                )
                strDocType = sLFMarriageLicenseInstCode
            End If

            ' The cleaned number is looked up within the department. A hit is logged as a
            ' duplicate and the row is not inserted, and intDocId keeps the existing document's id
            ' for the log stamping below.
            intDocId = GetDocID(sqlDestConnection, strReceptionNum, intDepartmentID)
            If intDocId > 0 Then   'check for duplicate doc number
                ConversionLogWriter.logErrorMessages("ReceptNo", EventType.Duplicate_Doc_Numbers.ToString.Replace("_", " "), "Duplicate Reception Number: " & strReceptionNum, "Reception Numbers must be unique within a department TocID: " & intTocID & " not converted", strReceptionNum, "", logsList, docLogEntry)
            Else
                documentValidator.setDocNumber(strReceptionNum)
                'update the status bar text
                status.UpdateStatus("Processing LF ML doc " & strReceptionNum, False)

                ' A space left after cleaning makes the row fail. The exception goes to the Catch
                ' below, which logs it and skips the document.
                If strReceptionNum.Contains(" ") Then
                    Throw New GlobalMethods.DataFormatException("Document Number has spaces in it so we know we need to fix them")
                End If

                ' The recording date comes from the module-level dtLFRecDate, with DEFAULT_DATE
                ' passed along to the setter.
                documentValidator.setRecordingDateTime(dtLFRecDate, DEFAULT_DATE, logsList, docLogEntry)
                intPageCount = GetDataFieldAsInteger(dataReader, lfTocPageCountField, logsList, docLogEntry)
                documentValidator.setPages(intPageCount, logsList, docLogEntry)
                documentValidator.setCreateDateTime(GetDataFieldAsDateTime(dataReader, lfTocCreateDateTimeField, logsList, docLogEntry), logsList, docLogEntry)
                documentValidator.setLastModDateTime(GetDataFieldAsDateTime(dataReader, lfTocModifiedDateTimeField, logsList, docLogEntry), logsList, docLogEntry)
                documentValidator.setInstrumentCode(sqlDestConnection, strDocType, logsList, docLogEntry)

                strLFBook = sLFBook
                strLFPage = sLFPage
                ' Book and page are checked only when at least one of them is non-empty. A leading
                ' zero aborts the row with a message naming the field: Book "0012" with page "5"
                ' gives "Book have(has) leading zeroes...", and zeroes in both give "Book,Page
                ' have(has)...".
                If Not String.IsNullOrEmpty(strLFBook) Or Not String.IsNullOrEmpty(strLFPage) Then
                    If strLFBook.StartsWith("0") Or strLFPage.StartsWith("0") Then
                        Dim strError As String = ""
                        Dim delimiter As String = ""
                        If strLFBook.StartsWith("0") Then
                            strError = "Book"
                            delimiter = ","
                        End If
                        If strLFPage.StartsWith("0") Then
                            strError = strError & delimiter & "Page"
                        End If
                        strError = strError & " have(has) leading zeroes and Change Order is needed to correct this."
                        Throw New GlobalMethods.DataFormatException(strError)
                    Else
                        documentValidator.setBook(strLFBook, logsList, docLogEntry)
                        documentValidator.setPage(strLFPage, logsList, docLogEntry)
                    End If
                End If

                documentValidator.setNotes(sLFComments, logsList, docLogEntry)
                documentValidator.setFileNumber(sLFApplicationNumber, logsList, docLogEntry)

                ' Validate produces the record from everything set above and may add its own
                ' entries to logsList.
                documentRecord = documentValidator.Validate(logsList)

                ' A positive result means a row was inserted, and GetNewRecordID then fetches its
                ' id from "Documents" on the same connection. Every later call is keyed by that id
                ' and uses the same reader row. A result of 0 inserts nothing further.
                If InsertDocRecord(sqlDestConnection, documentRecord) > 0 Then
                    intDocId = GetNewRecordID(sqlDestConnection, "Documents")

                    documentInstrument = documentValidator.ValidateDocInstrument(intDocId)
                    DocumentInstruments.StoreDocumentInstrument(documentInstrument)

                    'Create the Event Log Entry
                    InsertEventLogs(sqlDestConnection, intDocId, docLogEntry.DocNumber, EventType.Insert_Record, 0)

                    'process the grantors and grantees
                    ProcessLaserficheGrantorsGrantees(intDocId, dataReader, sqlDestConnection, cmdDest, status, logsList)

                    'process the legal data records
                    ProcessLaserficheLegal(intDocId, dataReader, sqlDestConnection, cmdDest, status, logsList)

                    'process the images
                    ProcessLaserficheImages(intDocId, dataReader, conSrc, sqlDestConnection, cmdDest, status, logsList)
                End If

            End If

            'save the logs
            If logsList.Any Then
                ' The stamped DocID is the new id after an insert, the existing id for a
                ' duplicate, or whatever GetDocID returned if the insert added nothing.
                For Each updateLogEntry In logsList
                    updateLogEntry.DocID = intDocId
                Next
                ConversionLogProvider.StoreConversionLogs(logsList)
                logsList.Clear()
            End If
        Catch ex As Exception
            ' The exception gets its own log record with doc id 0 and whichever DocNumber had been
            ' set by the time of the failure.
            WriteConversionLog(0, docLogEntry.DocNumber, strInstrumentName, strDocType, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty),
                        "Exception occurred creating document record", ConversionSections.LFMarriageLics.ToString, EventType.Exception.ToString)
            ' The entries gathered before the failure are stored under this record and cleared.
            For Each updateLogEntry In logsList
                ' intDocId is 0 if the failure came before the lookup, or the new id if a step
                ' after the insert failed.
                updateLogEntry.DocID = intDocId
            Next
            ConversionLogProvider.StoreConversionLogs(logsList)
            logsList.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Walks the tree under intOldMarriageLicensesId the same way and passes each leaf to
    ''' ProcessLaserficheOldMarriageLicenseDocuments. Leaves with no reception number get a
    ''' generated one.
    ''' </summary>
    Public Sub ConvertLaserficheOldMarriageLicenses(ByVal conSrc As Object, ByVal sqlDestConnection As SqlConnection)
        Dim daDepartments As New DataTable
        Dim cmdSrcAlternate, cmdSrcParent, cmdSrcCount, adptSrc
        Dim cmdDest As New SqlCommand
        Dim logsList As New List(Of ConversionLog)
        Dim logEntry As New ConversionLog
        Dim datSrcReader As OleDb.OleDbDataReader
        Dim strTableName As String = "TOC"
        Dim strSQL As String
        Dim status As Status
        Dim intParentRecordCount As Integer = 0
        Dim intChildrenCount As Integer = 0
        Dim intTocId As Integer
        ' intCount lives for the whole walk, so generated numbers keep rising across both phases.
        Dim intCount As Integer = 0

        cmdSrcParent = New OleDb.OleDbCommand
        cmdSrcAlternate = New OleDb.OleDbCommand
        cmdSrcCount = New OleDb.OleDbCommand
        adptSrc = New OleDb.OleDbDataAdapter

        cmdSrcParent.Connection = conSrc
        cmdSrcAlternate.Connection = conSrc
        cmdSrcCount.Connection = conSrc

        cmdDest.Connection = sqlDestConnection

        'Get the top level old marriage license records
        parentTocIdList.Clear()
        strSQL = "SELECT * FROM " & strTableName & " WHERE parentID = " & intOldMarriageLicensesId
        cmdSrcParent.CommandText = strSQL

        'Get the count of records so the status can know how many there are
        strSQL = "SELECT COUNT(*) FROM " & strTableName & " WHERE parentID = " & intOldMarriageLicensesId
        cmdSrcCount.CommandText = strSQL
        intParentRecordCount = Val(cmdSrcCount.ExecuteScalar & "")
        status = New Status(intParentRecordCount)

        datSrcReader = cmdSrcParent.executeReader
        Do While datSrcReader.Read And frmMain.CheckBoxCancel.Checked = False
            status.incrementCount()
            intTocId = GetDataField(datSrcReader, lfTocIdField)
            'Get any children this record may have
            strSQL = "SELECT COUNT(*) FROM " & strTableName & " WHERE parentID = " & intTocId
            cmdSrcAlternate.CommandText = strSQL

            'Process only if no children
            intChildrenCount = Val(cmdSrcAlternate.ExecuteScalar & "")

            If intChildrenCount = 0 Then
                'process the record if there are no children
                ProcessLaserfichePropValRecords(intTocId, conSrc, sqlDestConnection, logsList)
                ' The number is filled in after the property values load and before the document
                ' call that uses it. Only rows lacking a number advance the counter, so the first
                ' two such rows become "M-1" and "M-2" however many rows between them had real
                ' numbers.
                If String.IsNullOrEmpty(sLFReceptNum) Then
                    intCount += 1
                    sLFReceptNum = "M-" & intCount
                End If
                ProcessLaserficheOldMarriageLicenseDocuments(datSrcReader, conSrc, sqlDestConnection, cmdDest, status, logsList)
            Else
                'Add this doc to the list of parents that have children
                parentTocIdList.Add(intTocId)
            End If
        Loop
        datSrcReader.Close()

        ' This is the same level-by-level drain as in the new-license walk, with the same
        ' copy-then-clear step and the same cancel behaviour.
        Do While parentTocIdList.Count > 0
            'create a copy of the parent list
            Dim tempParentTocIdList As New List(Of Integer)
            For Each parentTocId As Integer In parentTocIdList
                tempParentTocIdList.Add(parentTocId)
            Next
            parentTocIdList.Clear()

            For Each parentTocId As Integer In tempParentTocIdList
                strSQL = "SELECT * FROM " & strTableName & " WHERE parentID = " & parentTocId
                cmdSrcParent.CommandText = strSQL
                datSrcReader = cmdSrcParent.executeReader
                Do While datSrcReader.Read And frmMain.CheckBoxCancel.Checked = False
                    status.incrementCount()
                    intTocId = GetDataField(datSrcReader, lfTocIdField)
                    'Get any children this record may have
                    strSQL = "SELECT COUNT(*) FROM " & strTableName & " WHERE parentID = " & intTocId
                    cmdSrcAlternate.CommandText = strSQL

                    'Process only if no children
                    intChildrenCount = Val(cmdSrcAlternate.ExecuteScalar & "")

                    If intChildrenCount = 0 Then
                        'process the record if there are no children
                        ProcessLaserfichePropValRecords(intTocId, conSrc, sqlDestConnection, logsList)
                        ' The numbering applies to nested leaves too and shares the counter with
                        ' the top-level loop, so numbers stay unique within one run.
                        If String.IsNullOrEmpty(sLFReceptNum) Then
                            intCount += 1
                            sLFReceptNum = "M-" & intCount
                        End If
                        ProcessLaserficheOldMarriageLicenseDocuments(datSrcReader, conSrc, sqlDestConnection, cmdDest, status, logsList)
                    Else
                        'Add this doc to the list of parents that have children
                        parentTocIdList.Add(intTocId)
                    End If
                Loop
                datSrcReader.Close()
            Next
        Loop
        cmdDest.Dispose()
        cmdSrcParent.Dispose()
        cmdSrcAlternate.Dispose()
        cmdSrcCount.Dispose()
    End Sub

End Module
