' Converts Laserfiche TOC rows into destination documents. The death routine builds one document
' from the current row and module-level fields, and the military discharge routine walks the TOC
' tree to find the rows to convert. In the death routine, a DocumentsValidator gathers the
' department, number, dates, pages, instrument code, book, page and notes, then validates them
' into a Document. After the insert, the grantor-grantee, legal and image routines run against the
' new doc ID. Conversion log entries build up in the caller's list and are stored and cleared at
' the end of each document, including after an exception.
Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionStorage.Domain


Partial Module modMain

#Region " Laserfiche DEATH Document Specific Methods "

    ''' <summary>
    ''' Converts the current TOC row as a death certificate. The reception number, book, page,
    ''' comments and instrument values come from module-level fields that must be filled for this
    ''' row before the call. Any exception ends the document and is logged in the Catch with doc ID
    ''' 0; the entries already gathered are stored under the document and cleared there.
    ''' </summary>
    Public Sub ProcessLaserficheDeathDocuments(ByVal dataReader As Object, ByVal conSrc As Object, ByVal sqlDestConnection As SqlConnection, ByVal cmdDest As SqlCommand, ByVal status As Status, ByVal logsList As List(Of ConversionLog))

        Dim currentDocumentConverter As New DocumentsValidator()
        Dim shouldProcessLegal As Boolean = False
        Dim deathValidator As New BirthAndDeathValidator()
        Dim docID As Integer
        ' Template handed to every logging call for this document, and read again in the Catch. It
        ' starts with the raw reception number and is updated once the fallback number is chosen.
        Dim logEntry As ConversionLog = New ConversionLog With {.DocNumber = sLFReceptNum, _
                                                                .ConversionSection = GlobalMethods.ConversionSections.LFDeaths.ToString()}
        ' These are captured before the Try so the Catch can report them. If the failure comes
        ' before the type is replaced, sDocType still holds the trimmed source type.
        Dim sDeathName As String = sLFDeathInstrumentName
        Dim sDocType As String = sLFDocType.Trim
        Dim iTocId As Integer
        Dim iDepartmentId As Integer

        ' This read is outside the Try, so a failure here is not logged by this method's Catch and
        ' passes to the caller.
        iTocId = GlobalMethods.GetDataField(dataReader, lfTocIdField)

        Try

            iDepartmentId = 1
            iDepartmentId = GlobalMethods.GetDepartmentID(sqlDestConnection, DEATH_DEPT_NAME)
            currentDocumentConverter.setDepartmentID(iDepartmentId)

            ' When the reception number is empty, the number is built from the PVSEQ field, e.g.
            ' "123" gives "PVSEQ-123". The module field is overwritten so it holds the number
            ' actually used.
            Dim sDocNumber As String = "Unknown"
            If Not String.IsNullOrEmpty(sLFReceptNum) Then
                sDocNumber = sLFReceptNum
            Else
                sDocNumber = "PVSEQ-" & sLFPVSEQ
            End If
            sLFReceptNum = sDocNumber
            logEntry.DocNumber = sDocNumber
            ' The cleaned number is used for the lookup and storage, while logEntry keeps the
            ' uncleaned form.
            sDocNumber = Cleaner.cleanText(sDocNumber, logsList, logEntry)

            status.UpdateStatus("Processing LF Death doc " & sDocNumber, False)

            ' A positive ID means the department already has a document with this number. The row
            ' is then only logged, and the stored logs later receive that existing document's ID.
            docID = GlobalMethods.GetDocID(sqlDestConnection, sDocNumber, iDepartmentId)
            If docID > 0 Then 'duplicate doc number
                ConversionLogWriter.logErrorMessages("ReceptNo", GlobalMethods.EventType.Duplicate_Doc_Numbers.ToString.Replace("_", " "), _
                                   "Duplicate Reception Number: " & sDocNumber, "Reception Numbers must be unique within a department TocID: " & iTocId & " not converted", sDocNumber, "", logsList, logEntry)
            Else 'not a dupe
                'determine the document type

                If String.IsNullOrEmpty(sDocType) Or sDocType = "DEATH CERTIFICATE" Then
                    ' Every branch leaves sDocType equal to sLFDeathInstCode: an empty value or
                    ' "DEATH CERTIFICATE" is replaced, and so is any other value that differs from
                    ' it.
                    sDocType = sLFDeathInstCode
                ElseIf Not sDocType = sLFDeathInstCode Then
                    sDocType = sLFDeathInstCode
                End If

                currentDocumentConverter.setDocNumber(sDocNumber)
                ' Process dates
                If ((sDocNumber.Contains(" "))) Then
                    ' This check comes after cleaning and the duplicate lookup. The exception is
                    ' caught below, so the row is logged as an exception and no document is
                    ' inserted.
                    Throw New GlobalMethods.DataFormatException("Document Number has spaces in it so we know we need to fix them")
                End If

                currentDocumentConverter.setRecordingDateTime(dtLFRecDate, DEFAULT_DATE, logsList, logEntry)
                ' Page count and the create and modified timestamps come from the current TOC row,
                ' while the recording date comes from module state.
                currentDocumentConverter.setPages(GlobalMethods.GetDataFieldAsInteger(dataReader, lfTocPageCountField, logsList, logEntry), logsList, logEntry)
                currentDocumentConverter.setCreateDateTime(GlobalMethods.GetDataFieldAsDateTime(dataReader, lfTocCreateDateTimeField, logsList, logEntry), logsList, logEntry)
                currentDocumentConverter.setLastModDateTime(GlobalMethods.GetDataFieldAsDateTime(dataReader, lfTocModifiedDateTimeField, logsList, logEntry), logsList, logEntry)

                ' The code is resolved over the destination connection from sDocType, which by now
                ' is always sLFDeathInstCode.
                currentDocumentConverter.setInstrumentCode(sqlDestConnection, sDocType, logsList, logEntry)

                Dim sBook As String = sLFBook
                Dim sPage As String = sLFPage
                ' Book and page are set only when at least one is non-empty. A leading zero in
                ' either ends the document: book "012" with page "5" gives "Book have(has) leading
                ' zeroes...", and both gives "Book,Page have(has)...".
                If ((Not String.IsNullOrEmpty(sBook)) Or (Not String.IsNullOrEmpty(sPage))) Then
                    If sBook.StartsWith("0") Or sPage.StartsWith("0") Then
                        Dim sErrorMessage As String = ""
                        Dim sCommaNeeded As String = ""

                        If sBook.StartsWith("0") Then
                            sErrorMessage = "Book"
                            ' The comma is inserted only after Book, so a zero-led page alone
                            ' yields "Page have(has)...".
                            sCommaNeeded = ","
                        End If
                        If sPage.StartsWith("0") Then
                            sErrorMessage = sErrorMessage & sCommaNeeded & "Page"
                        End If
                        sErrorMessage = sErrorMessage & " have(has) leading zeroes and Change Order is needed to correct this."

                        Throw New GlobalMethods.DataFormatException(sErrorMessage)
                    End If

                    currentDocumentConverter.setBook(sBook, logsList, logEntry)
                    currentDocumentConverter.setPage(sPage, logsList, logEntry)

                End If

                currentDocumentConverter.setNotes(sLFComments, logsList, logEntry)

                Dim currentDocument As Document = currentDocumentConverter.Validate(logsList)

                ' Only a positive insert result continues. The new ID is then read back from the
                ' Documents table by a separate call rather than taken from the insert.
                If InsertDocRecord(sqlDestConnection, currentDocument) > 0 Then
                    docID = GlobalMethods.GetNewRecordID(sqlDestConnection, "Documents")

                    'Set the doc ID in the log list
                    logEntry.DocID = docID

                    ' The instrument link is built from the validator's state plus the new doc ID.
                    Dim di As DocumentInstrument = currentDocumentConverter.ValidateDocInstrument(docID)
                    DataController.DocumentInstruments.StoreDocumentInstrument(di)

                    GlobalMethods.InsertEventLogs(sqlDestConnection, docID, logEntry.DocNumber, GlobalMethods.EventType.Insert_Record, 0)

                    If shouldProcessLegal Then
                        logsList.Add(ConversionLogWriter.CreateLogEntry(logEntry, "Unexpected Doc Type Processing " & sLFDeathInstrumentName, Nothing, sLFDeathInstCode, sDocType, GlobalMethods.EventType.Unexpected_DocType))
                    End If

                    ' Process Grantor-Grantee
                    ProcessLaserficheGrantorsGrantees(docID, dataReader, sqlDestConnection, cmdDest, status, logsList)

                    ' Process Legals
                    ProcessLaserficheLegal(docID, dataReader, sqlDestConnection, cmdDest, status, logsList)

                    ' Process Images
                    ProcessLaserficheImages(docID, dataReader, conSrc, sqlDestConnection, cmdDest, status, logsList)
                End If
            End If

            ' Write all ConversionLog records
            If logsList.Any Then
                ' Every entry for this row, including those added by the child routines, is
                ' stamped with docID. That is the new ID, the duplicate's existing ID, or whatever
                ' GetDocID returned when the insert result was not positive.
                For Each log As ConversionLog In logsList
                    log.DocID = docID
                Next
                DataController.ConversionLogProvider.StoreConversionLogs(logsList)
                ' Clearing lets the caller reuse the same list for the next row.
                logsList.Clear()
            End If
        Catch ex As Exception
            ' The exception itself is written directly with doc ID 0. The inner exception's full
            ' text goes in the detail when one exists.
            GlobalMethods.WriteConversionLog(0, logEntry.DocNumber, sDeathName, sDocType, ex.Message, _
                                            If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), _
                                            "Exception occurred creating document record", _
                                            GlobalMethods.ConversionSections.LFDeaths.ToString, GlobalMethods.EventType.Exception.ToString)
            ' docID holds the value it had reached: 0 before the lookup, the lookup result before
            ' the insert, or the new ID when a later step failed.
            For Each log As ConversionLog In logsList
                log.DocID = docID
            Next
            DataController.ConversionLogProvider.StoreConversionLogs(logsList)
            logsList.Clear()
        End Try

    End Sub

#End Region

#Region " Laserfiche Deprecable Document Processing "

    ''' <summary>
    ''' Walks the TOC tree under intMilitaryDischargesId breadth-first. Rows without children are
    ''' converted as documents, and rows with children are queued in the module-level
    ''' parentTocIdList so their children are read on a later pass. The OleDb objects are held as
    ''' Object and used through late binding.
    ''' </summary>
    Public Sub ConvertLaserficheMilitaryDischarges(ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection)
        Dim sSQLString As String
        Dim cmdCRCount As Object

        Dim daData As Object
        Dim rsRecords As OleDb.OleDbDataReader

        Dim dtParentTocIDs As New DataTable
        Dim cmdExec As New SqlCommand
        Dim sLaserficheTbl As String = "TOC"
        Dim logsList As New List(Of ConversionLog)
        Dim logEntry As New ConversionLog
        Dim daTocParentId As Object
        Dim daTocChildRecords As Object

        Dim intTotalTocCount As Integer = 0
        Dim theStatus As Status
        Dim intChildCount As Integer = 0

        daTocParentId = New OleDb.OleDbCommand
        daTocChildRecords = New OleDb.OleDbCommand
        cmdCRCount = New OleDb.OleDbCommand
        daData = New OleDb.OleDbDataAdapter

        ' Bind command classes to connector
        daTocParentId.Connection = conSrc
        daTocChildRecords.Connection = conSrc
        cmdCRCount.Connection = conSrc

        cmdExec.Connection = sqlDestConnection

        parentTocIdList.Clear()

        ' The same command object is reused for each parent's children, with its text replaced
        ' before each reader is opened.
        sSQLString = "SELECT * FROM " & sLaserficheTbl & " WHERE parentID = " & intMilitaryDischargesId

        daTocParentId.CommandText = sSQLString

        'get a total count
        sSQLString = "SELECT COUNT(*) FROM " & sLaserficheTbl & " WHERE parentID = " & intMilitaryDischargesId
        cmdCRCount.CommandText = sSQLString
        ' Appending "" turns a Nothing or DBNull scalar into 0 through Val. The total counts only
        ' the root's direct children, while incrementCount runs for rows at every depth.
        intTotalTocCount = Val(cmdCRCount.ExecuteScalar & "")

        theStatus = New Status(intTotalTocCount)

        rsRecords = daTocParentId.executeReader

        ' Once cancel is checked, no more rows are read. Queued parents are still opened, but none
        ' is re-queued, so the level loop ends after that pass.
        While rsRecords.Read And Not frmMain.CheckBoxCancel.Checked
            theStatus.incrementCount()
            ' Read all ID's
            Dim iTocID As Integer = GlobalMethods.GetDataField(rsRecords, lfTocIdField)

            'Do any of the records for this type of doc have children?
            sSQLString = "SELECT COUNT(*) FROM " & sLaserficheTbl & " WHERE parentID = " & iTocID
            daTocChildRecords.CommandText = sSQLString
            ' A row is treated as a document only if no TOC row names it as its parent.
            intChildCount = Val(daTocChildRecords.ExecuteScalar & "")

            If intChildCount = 0 Then
                'No children so just process the record
                ProcessLaserfichePropValRecords(iTocID, conSrc, sqlDestConnection, logsList)
                ' PropVal records for this TOC ID are processed first. The document routine then
                ' receives the reader still positioned on this row.
                ProcessLaserficheMilitaryDischargeDocuments(rsRecords, conSrc, sqlDestConnection, cmdExec, theStatus, logsList)

            Else 'must be a parent record, add this tocID to the parent list to process later
                ' Parents are deferred until the root's reader has been closed.
                parentTocIdList.Add(iTocID)
            End If
        End While

        rsRecords.Close()

        ' Each pass handles one tree level and ends when a level yields no further parents.
        While parentTocIdList.Count > 0
            'create a second list object to iterate through 
            'no other way to do this because the underlying collection is being modified by these methods
            Dim parentIdList2 As New List(Of Integer)
            For Each iTocID As Integer In parentTocIdList
                parentIdList2.Add(iTocID)
            Next

            ' all processed, clear the first list, it will be refilled next loop
            parentTocIdList.Clear()

            ' Find Child Records
            For Each iParentID As Integer In parentIdList2

                sSQLString = "SELECT * FROM " & sLaserficheTbl & " WHERE parentID = " & iParentID
                daTocParentId.CommandText = sSQLString
                ' A fresh reader is opened for each parent and closed before the next one is
                ' opened.
                rsRecords = daTocParentId.executeReader

                While rsRecords.Read And Not frmMain.CheckBoxCancel.Checked
                    'up the current record count
                    theStatus.incrementCount()

                    ' Read all child TOC ID's
                    Dim iTocID As Integer = GlobalMethods.GetDataField(rsRecords, lfTocIdField)

                    'Do any of the records for this type of doc have children?
                    sSQLString = "SELECT COUNT(*) FROM " & sLaserficheTbl & " WHERE parentID = " & iTocID
                    daTocChildRecords.CommandText = sSQLString
                    intChildCount = Val(daTocChildRecords.ExecuteScalar & "")

                    ' Store parent TocID with children and Read Child Records
                    If intChildCount = 0 Then
                        ProcessLaserfichePropValRecords(iTocID, conSrc, sqlDestConnection, logsList)
                        ProcessLaserficheMilitaryDischargeDocuments(rsRecords, conSrc, sqlDestConnection, cmdExec, theStatus, logsList)
                    Else
                        parentTocIdList.Add(iTocID)
                    End If
                End While
                rsRecords.Close()
            Next
        End While

        ' Only the commands are disposed here. The source and destination connections are left
        ' open for the caller.
        cmdExec.Dispose()
        daTocParentId.Dispose()
        daTocChildRecords.Dispose()
        cmdCRCount.Dispose()

    End Sub

#End Region


End Module
