Imports ConversionStorage
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController
Imports DocuProSecUtil

Partial Module modMain

    '
    '
    '
    '
    '
    '#########################  Laserfiche conversions ########################################
    '
#Region "    Laserfiche Sections "

#Region "        Deposit Plats "
    ''' <summary>
    ''' Converts every folder under the Deposit Plats TOC folder. Folders with no sub-folders are
    ''' converted at once, and folders with sub-folders are queued and walked level by level until a
    ''' level yields none.
    ''' </summary>
    Public Sub ConvertLaserficheDepositPlats(ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection)
        Dim dTable As New DataTable
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim childCount As Integer
        Dim docCount As Integer
        '
        Dim logsList As New List(Of ConversionLog)
        Dim convLog As New ConversionLog
        '
        Dim readerCmd As Object = New OleDb.OleDbCommand
        Dim cmd As Object = New OleDb.OleDbCommand
        Dim readerScalarCmd As Object = New OleDb.OleDbCommand
        Dim myReader As OleDb.OleDbDataReader
        Dim da As Object = New OleDb.OleDbDataAdapter
        Dim tableName As String = "TOC"
        Dim sSql As String
        Dim status As Status

        Dim rowCount As Integer = 0
        Dim tocId As Integer = 0
        Dim iBadFolders As Integer = 0
        '
        readerCmd.Connection = conSrc
        cmd.Connection = conSrc
        readerScalarCmd.Connection = conSrc
        sqlCmd.Connection = sqlDestConnection
        '
        parentTocIdList.Clear()
        '
        'Get all cases
        sSql = "SELECT * FROM " & tableName & " WHERE parentID = " & intDepositPlatsId
        readerCmd.CommandText = sSql
        '
        'Get sub cases
        sSql = "SELECT COUNT(*) FROM " & tableName & " WHERE parentID = " & intDepositPlatsId
        readerScalarCmd.CommandText = sSql
        ' Appending "" turns a Nothing or DBNull result into "", which Val reads as 0.
        rowCount = Val(readerScalarCmd.ExecuteScalar & "")
        ' The total counts only direct children of the Deposit Plats folder, while incrementCount
        ' also runs for every nested folder. The count can therefore pass the total.
        status = New Status(rowCount)
        '
        'Loop through all of the case folders until there are no more
        myReader = readerCmd.executeReader
        'repeat through the folders until all nested folders have been processed
        While myReader.Read() And Not frmMain.CheckBoxCancel.Checked
            ' Cancel is checked before each row. Once it is set, no inner loop queues new parents,
            ' so the level loop ends after the current pass.
            status.incrementCount()
            'Get the ID of the case folder
            tocId = GetDataField(myReader, lfTocIdField)
            '
            'see if this folder has sub-folders and set aside to process later
            sSql = "SELECT COUNT(*) FROM " & tableName & " WHERE parentID = " & tocId
            cmd.CommandText = sSql
            childCount = Val(cmd.ExecuteScalar() & "")
            If childCount = 0 Then
                'doesn't have the child, so it can be processed now
                'Process all the prop val records in this folder
                ProcessLaserfichePropValRecords(tocId, conSrc, sqlDestConnection, logsList)
                'Account for lack of Reception Number
                If String.IsNullOrEmpty(sLFReceptNum) Then
                    iBadFolders = iBadFolders + 1
                    ' Gives each folder without a reception number its own placeholder in
                    ' encounter order; the third one becomes "DP-3". This is done only for
                    ' top-level folders. In the nested loop an empty number falls through to the
                    ' PVSEQ rule.
                    sLFReceptNum = "DP-" & iBadFolders
                End If
                'Find all of the deposit plat
                ProcessLaserficheDepositPlatDocuments(myReader, conSrc, sqlDestConnection, sqlCmd, status, logsList)
            Else
                'it does have the child, so store the ID for later processing
                parentTocIdList.Add(tocId)
            End If
        End While
        ' The reader must be closed before readerCmd runs again for the next level.
        myReader.Close()
        '
        'loop through the folders with child folders and process them
        While parentTocIdList.Count > 0
            '
            'Work off of a new id list copy so the old one can be deleted
            'This will make sure that the loop qill process children child folders
            Dim parentContainers As New List(Of Integer)
            '
            For Each i As Integer In parentTocIdList
                'Hold the Parent Containers in a new table so we can remove them from the original table
                'This will allow us to run through all children as well - if add another level
                parentContainers.Add(i)
            Next
            '
            parentTocIdList.Clear()
            '
            For Each i As Integer In parentContainers
                'Get the child folder
                sSql = "SELECT * FROM " & tableName & " WHERE parentID = " & i
                readerCmd.CommandText = sSql
                ' Each parent's children are read with the same readerCmd. That reader is closed
                ' before the next parent is queried.
                myReader = readerCmd.executeReader
                'repeat through the folders until all nested folders have been processed
                While myReader.Read() And Not frmMain.CheckBoxCancel.Checked
                    status.incrementCount()
                    'Get the ID of the case folder
                    tocId = GetDataField(myReader, lfTocIdField)
                    'see if this folder has sub-folders and set aside to process later
                    sSql = "SELECT COUNT(*) FROM " & tableName & " WHERE parentID = " & tocId
                    cmd.CommandText = sSql
                    childCount = Val(cmd.ExecuteScalar() & "")
                    If childCount = 0 Then
                        'doesn't have the child, so it can be processed now
                        'Process all the prop val records in this folder
                        ProcessLaserfichePropValRecords(tocId, conSrc, sqlDestConnection, logsList)
                        'Find all of the deposit plat
                        ProcessLaserficheDepositPlatDocuments(myReader, conSrc, sqlDestConnection, sqlCmd, status, logsList)
                    Else
                        'it does have the child, so store the ID for later processing
                        parentTocIdList.Add(tocId)
                    End If
                End While
                myReader.Close()
            Next
        End While
        '
        sqlCmd.Dispose()
        readerCmd.Dispose()
        cmd.Dispose()
        readerScalarCmd.Dispose()
        '
    End Sub

    ''' <summary>
    ''' Converts one deposit-plat document. dataReader must be positioned on the folder's TOC row,
    ''' because the id, page count and dates are read from that row. The sLF module fields must
    ''' already hold this folder's values.
    ''' </summary>
    Public Sub ProcessLaserficheDepositPlatDocuments(ByVal dataReader As Object, ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection, _
                                                     ByVal cmdDest As SqlClient.SqlCommand, _
                                                     ByVal status As Status, ByVal logsList As List(Of ConversionLog))

        Dim newDocId As Integer
        Dim validator As New DocumentsValidator
        '
        Dim convLog As New ConversionLog With {.DocNumber = "Unknown", .ConversionSection = GlobalMethods.ConversionSections.LFDepositPlats.ToString()}
        '
        Dim LFInstrumentName As String = sLFDepositPlatInstrumentName
        Dim LFInstrumentCode As String = sLFDocType
        Dim tocId As Integer = GetDataField(dataReader, lfTocIdField)
        '
        Dim departmentName As String
        ' This starting value is always replaced by the GetDepartmentID result before use.
        Dim departmentId As Integer = 1
        '
        Dim receptNumber As String
        '
        Dim docNum As String
        Dim book As String
        Dim page As String
        '
        Dim docToInsert As Document
        Dim docInstr As DocumentInstrument
        Dim convLogItem As ConversionLog
        '
        Try
            'find/create department name - this could be the Court name in regular cases
            departmentId = GetDepartmentID(sqlDestConnection, DEPOSIT_PLAT_DEPT_NAME)
            'set the validator ID
            validator.setDepartmentID(departmentId)
            '
            'Get document number
            receptNumber = "Unknown"
            ' Priority is plat number, then reception number, then the PVSEQ value. For example,
            ' with neither number and sLFPVSEQ "123", the number becomes "PVSEQ-123".
            If Not String.IsNullOrEmpty(sLFPlatNo) Then
                receptNumber = sLFPlatNo
            ElseIf Not String.IsNullOrEmpty(sLFReceptNum) Then
                receptNumber = sLFReceptNum
            Else
                receptNumber = "PVSEQ-" & sLFPVSEQ
            End If
            '
            sLFReceptNum = receptNumber
            convLog.DocNumber = sLFReceptNum
            ' docNum is the cleaned form used for the duplicate check and the insert. The log
            ' keeps the number as found.
            docNum = Cleaner.cleanText(sLFReceptNum, logsList, convLog)
            '
            'Look to see if this instrument type is known or if we add for review
            If String.IsNullOrEmpty(LFInstrumentCode) Then
                ' An empty folder type falls back to the expected deposit-plat code.
                LFInstrumentCode = sLFDepositPlatInstCode
            ElseIf Not LFInstrumentCode = sLFDepositPlatInstCode Then
                ' A mismatch is only logged. The folder's own code is still the one passed to
                ' setInstrumentCode.
                logsList.Add(ConversionLogWriter.CreateLogEntry(convLog, "Unexpected Doc Type Processing Deposit Plats", Nothing, sLFDepositPlatInstCode, LFInstrumentCode, GlobalMethods.EventType.Unexpected_DocType))
            End If
            '
            newDocId = GetDocID(sqlDestConnection, docNum, departmentId)
            ' A positive id means this number already exists in the department. The document is
            ' only logged, and newDocId keeps that existing id, so the log entries below are
            ' stamped with it.
            If newDocId > 0 Then
                'Don't process the data again - it already exists
                ConversionLogWriter.logErrorMessages("ReceptNo", GlobalMethods.EventType.Duplicate_Doc_Numbers.ToString().Replace("_", " "), "Duplicate Reception Number: " & docNum, _
                    "Reception Numbers must be unique within a department TocID: " & tocId & " not converted", docNum, "", logsList, convLog)
            Else
                '
                'set the validator docNumber
                validator.setDocNumber(docNum)
                '
                status.UpdateStatus("Processing LF Deposit Plat doc " & docNum, False)
                ' Throwing here skips all validation and the insert; the Catch below logs it under
                ' the current DocNumber.
                If docNum.Contains(" ") Then Throw New GlobalMethods.DataFormatException("Document Number has spaces in it so we know we need to fix them")
                '
                'Examine and set the dates
                'Recording DateTime : Only date for these records
                validator.setRecordingDateTime(dtLFRecDate, DEFAULT_DATE, logsList, convLog)
                'Set Pages
                validator.setPages(GlobalMethods.GetDataFieldAsInteger(dataReader, lfTocPageCountField, logsList, convLog), logsList, convLog)
                'Document Creation Date
                validator.setCreateDateTime(GlobalMethods.GetDataFieldAsDateTime(dataReader, lfTocCreateDateTimeField, logsList, convLog), logsList, convLog)
                'Modified Date
                validator.setLastModDateTime(GlobalMethods.GetDataFieldAsDateTime(dataReader, lfTocModifiedDateTimeField, logsList, convLog), logsList, convLog)
                '
                validator.setInstrumentCode(sqlDestConnection, LFInstrumentCode, logsList, convLog)
                '
                'get the book and page to set the doc number
                book = sLFBook
                page = sLFPage
                'should set the book type if we have a book and page number
                If Not String.IsNullOrEmpty(book) Or Not String.IsNullOrEmpty(page) Then
                    'check for leading zeroes in the bookand page and throw a data format execption to cause the document to be imported manually
                    If book.StartsWith("0") Or page.StartsWith("0") Then
                        Dim sMsg As String = ""
                        Dim sDelimiter As String = ""
                        If book.StartsWith("0") Then
                            sMsg = "Book"
                            sDelimiter = ","
                        End If
                        If page.StartsWith("0") Then
                            sMsg = sMsg & sDelimiter & "Page"
                        End If
                        sMsg = sMsg & " have(has) leading zeroes and Change Order is needed to correct this."
                        Throw New GlobalMethods.DataFormatException(sMsg)
                    End If
                    ' These run only when a book or page was given. A document without either
                    ' keeps no book/page.
                    validator.setBook(book, logsList, convLog)
                    validator.setPage(page, logsList, convLog)
                End If
                'Set Miscellaneous Data
                validator.setNotes(sLFComments, logsList, convLog)
                'Validate and Store the Validated Document 
                'Validated Document have had the common field validations performed on them 
                '  before the specific ones can be inserted or having their image files stored
                'This includes:
                '   Setting the book-page
                '   Verify there is a instrument type
                '   Set Record Dates
                '   If adding for Review - assuring a review reason exists
                docToInsert = validator.Validate(logsList)
                '
                'ADD THE DOCUMENT RECORD TO THE DOCUMENT TABLE
                If InsertDocRecord(sqlDestConnection, docToInsert) > 0 Then
                    'Enter the DocInstrument record
                    newDocId = GetNewRecordID(sqlDestConnection, "Documents")
                    docInstr = validator.ValidateDocInstrument(newDocId)
                    '
                    DocumentInstruments.StoreDocumentInstrument(docInstr)
                    '
                    InsertEventLogs(sqlDestConnection, newDocId, convLog.DocNumber, EventType.Insert_Record, 0)
                    '
                    'Insert Grantors/Grantees
                    ProcessLaserficheGrantorsGrantees(newDocId, dataReader, sqlDestConnection, cmdDest, status, logsList)
                    'Insert Legal 
                    ProcessLaserficheLegal(newDocId, dataReader, sqlDestConnection, cmdDest, status, logsList)
                    'Insert Image Files
                    ProcessLaserficheImages(newDocId, dataReader, conSrc, sqlDestConnection, cmdDest, status, logsList)
                End If
            End If
            '
            'Store the logs for the conversion of the this document
            If logsList.Any() Then
                For Each convLogItem In logsList
                    ' Every pending entry gets this document's id. If the insert returned 0, this
                    ' is still the value GetDocID returned.
                    convLogItem.DocID = newDocId
                Next
                ConversionLogProvider.StoreConversionLogs(logsList)
                ' Cleared so the next document's entries are not stamped with this id again.
                logsList.Clear()
            End If
            '
        Catch ex As Exception
            ' newDocId is 0 here when the failure came before any id lookup or insert.
            WriteConversionLog(newDocId, convLog.DocNumber, LFInstrumentName, LFInstrumentCode, ex.Message, (If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString)), "Exception occurred creating document record", GlobalMethods.ConversionSections.LFDepositPlats.ToString(), GlobalMethods.EventType.Exception.ToString())
            ' The entries gathered before the failure are stored under this document and cleared.
            For Each convLogItem In logsList
                convLogItem.DocID = newDocId
            Next
            ConversionLogProvider.StoreConversionLogs(logsList)
            logsList.Clear()
        End Try
    End Sub
#End Region

#Region "        Plats "
    ''' <summary>
    ''' Same walk as ConvertLaserficheDepositPlats, rooted at the Plats folder. There is no
    ''' placeholder for folders without a reception number.
    ''' </summary>
    Public Sub ConvertLaserfichePlats(ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection)
        Dim dTable As New DataTable
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim childCount As Integer
        Dim docCount As Integer
        '
        Dim logsList As New List(Of ConversionLog)
        Dim convLog As New ConversionLog
        '
        Dim readerCmd As Object = New OleDb.OleDbCommand
        Dim cmd As Object = New OleDb.OleDbCommand
        Dim readerScalarCmd As Object = New OleDb.OleDbCommand
        Dim myReader As OleDb.OleDbDataReader
        Dim da As Object = New OleDb.OleDbDataAdapter
        Dim tableName As String = "TOC"
        Dim sSql As String
        Dim status As Status

        Dim rowCount As Integer = 0
        Dim tocId As Integer = 0
        '
        readerCmd.Connection = conSrc
        cmd.Connection = conSrc
        readerScalarCmd.Connection = conSrc
        sqlCmd.Connection = sqlDestConnection
        '
        parentTocIdList.Clear()
        '
        'Get all cases
        sSql = "SELECT * FROM " & tableName & " WHERE parentID = " & intPlatsId
        readerCmd.CommandText = sSql
        '
        'Get sub cases
        sSql = "SELECT COUNT(*) FROM " & tableName & " WHERE parentID = " & intPlatsId
        readerScalarCmd.CommandText = sSql
        rowCount = Val(readerScalarCmd.ExecuteScalar & "")
        status = New Status(rowCount)
        '
        'Loop through all of the case folders until there are no more
        myReader = readerCmd.executeReader
        'repeat through the folders until all nested folders have been processed
        While myReader.Read() And Not frmMain.CheckBoxCancel.Checked
            status.incrementCount()
            'Get the ID of the case folder
            tocId = GetDataField(myReader, lfTocIdField)
            '
            'see if this folder has sub-folders and set aside to process later
            sSql = "SELECT COUNT(*) FROM " & tableName & " WHERE parentID = " & tocId
            cmd.CommandText = sSql
            childCount = Val(cmd.ExecuteScalar() & "")
            ' A folder with no sub-folders is converted now, and its properties are read before
            ' the document.
            If childCount = 0 Then
                'doesn't have the child, so it can be processed now
                'Process all the prop val records in this folder
                ProcessLaserfichePropValRecords(tocId, conSrc, sqlDestConnection, logsList)
                'Find all of the plats
                ProcessLaserfichePlatDocuments(myReader, conSrc, sqlDestConnection, sqlCmd, status, logsList)
            Else
                'it does have the child, so store the ID for later processing
                parentTocIdList.Add(tocId)
            End If
        End While
        myReader.Close()
        '
        'loop through the folders with child folders and process them
        While parentTocIdList.Count > 0
            '
            'Work off of a new id list copy so the old one can be deleted
            'This will make sure that the loop qill process children child folders
            Dim parentContainers As New List(Of Integer)
            '
            For Each i As Integer In parentTocIdList
                'Hold the Parent Containers in a new table so we can remove them from the original table
                'This will allow us to run through all children as well - if add another level
                parentContainers.Add(i)
            Next
            '
            parentTocIdList.Clear()
            '
            For Each i As Integer In parentContainers
                'Get the child folder
                sSql = "SELECT * FROM " & tableName & " WHERE parentID = " & i
                readerCmd.CommandText = sSql
                myReader = readerCmd.executeReader
                'repeat through the folders until all nested folders have been processed
                While myReader.Read() And Not frmMain.CheckBoxCancel.Checked
                    status.incrementCount()
                    'Get the ID of the case folder
                    tocId = GetDataField(myReader, lfTocIdField)
                    'see if this folder has sub-folders and set aside to process later
                    sSql = "SELECT COUNT(*) FROM " & tableName & " WHERE parentID = " & tocId
                    cmd.CommandText = sSql
                    childCount = Val(cmd.ExecuteScalar() & "")
                    If childCount = 0 Then
                        'doesn't have the child, so it can be processed now
                        'Process all the prop val records in this folder
                        ProcessLaserfichePropValRecords(tocId, conSrc, sqlDestConnection, logsList)
                        'Find all of the plats
                        ProcessLaserfichePlatDocuments(myReader, conSrc, sqlDestConnection, sqlCmd, status, logsList)
                    Else
                        'it does have the child, so store the ID for later processing
                        parentTocIdList.Add(tocId)
                    End If
                End While
                myReader.Close()
            Next
        End While
        '
        sqlCmd.Dispose()
        readerCmd.Dispose()
        cmd.Dispose()
        readerScalarCmd.Dispose()
        '
    End Sub

#End Region
#End Region

End Module
