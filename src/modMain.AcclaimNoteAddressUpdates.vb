' Takes Acclaim source rows into the destination database in two ways. One routine takes a single
' record, finds the matching destination document by instrument number and department, and
' overwrites that document's return-to address, received-from, returned date and notes with values
' built by a DocumentsValidator. Another routine queries tblDocLink links from the source and
' counts them so a Status window can show progress. It then streams the rows and passes each one,
' with the same status, to ProcessAcclaimRelatedDocs until the rows run out or the cancel box on
' frmMain is checked.
#Region "Imports"

Option Explicit On
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionStorage.DataController
Imports System.Security.Cryptography
Imports System.Deployment.Application
Imports ConversionStorage.Domain
Imports ConversionCommon
Imports ConversionReview
Imports System.Web.Script.Serialization
#End Region

Partial Module modMain

    'NOTE for all section public names on fields.  Have to be the exact name we use in the database.  Where possible we 
    'should put name manipulation in form of database_fieldNamePreiously_DBField so we know what is being changed.
    'Also try to use "With" when possible.  This makes the code much cleaner and easier to work with.

    'NOTE: search for ***NW to get section that are not set properly, yet.  If it has ***NW, like the above line, that means it is not
    'finished.
    'NOTE:  You can also search for ### to see comments on items needing to be changed, items needing maniuplated, etc...

    'When REF and REL values exist in the same column, use a prefix of TF and R to distinguish between transaction (TF) and relationship(R)
    'indexes.  When moving this into the DB the index type can captured in the comment.

#Region "Variables Used across multiple codes"

    'Compumod variables

    'Acclaim

    'notes
#End Region

#Region "Acclaim"

    ''' <summary>
    ''' Updates one destination document from the current source row. Log entries gathered during
    ''' the update go into conLogs and are saved at the end, even when an exception was caught.
    ''' </summary>
    Public Sub ProcessAcclaimLaserficheNoteAddressUpdates(ByVal dataReader As Object, _
      ByVal sqlDestConnection As SqlConnection, ByVal status As Status)

        Dim thisConversionLog As ConversionLog = New ConversionLog()
        thisConversionLog.ConversionSection = GlobalMethods.ConversionSections.AcclaimLegals.ToString()
        Dim conLogs As List(Of ConversionLog) = New List(Of ConversionLog)
        Dim workflowLogWriter As ConversionLogWriter = New ConversionLogWriter(GlobalMethods.ConversionSections.AcclaimDocuments)

        Dim docNumber As String = String.Empty
        Dim docType As String = String.Empty

        ' Department 1 is the default; only a DocType of exactly "DP" (a case-sensitive match)
        ' moves the lookup to department 2.
        Dim docDepartmentId As Integer = 1

        Dim docId As Integer = 0

        Dim sqlCommand As SqlCommand
        sqlCommand = New SqlCommand
        sqlCommand.Connection = sqlDestConnection

        Try

            ' The instrument number is cleaned before use, so the lookup and every log entry use
            ' the cleaned value.
            docNumber = GlobalMethods.GetDataField(dataReader, "InstrumentNumber")
            docNumber = Cleaner.cleanText(docNumber, conLogs, thisConversionLog)
            docType = GlobalMethods.GetDataField(dataReader, "DocType")

            thisConversionLog.DocNumber = docNumber
            status.UpdateStatus("Searching for doc#  " & docNumber, False)

            If docType.Equals("DP") Then
                docDepartmentId = 2
            End If

            ' The document number is bound as a parameter, while the department id, which is
            ' always 1 or 2 here, is put straight into the SQL text.
            Dim sql As String = "SELECT docid FROM Documents WHERE docnumber = @docNumber and departmentId = " & docDepartmentId
            sqlCommand.CommandText = sql
            sqlCommand.Parameters.AddWithValue("@docNumber", docNumber)

            ' When no document matches, ExecuteScalar returns Nothing, which converts to 0. docId
            ' then stays 0, the update is skipped, and any log entries are stamped with DocID 0.
            docId = sqlCommand.ExecuteScalar()

            If docId > 0 Then


                status.UpdateStatus("Updating Notes for doc#  " & docNumber, False)

                ' The validator collects the source values and records any problems in conLogs.
                ' Validate then builds a Document from what was set.
                Dim validator As New DocumentsValidator
                validator.setDocNumber(docNumber)

                Dim recordDate As DateTime = GlobalMethods.GetDataFieldAsDateTime(dataReader, recordDateField, conLogs, thisConversionLog, "")
                validator.setRecordingDateTime(recordDate, DEFAULT_DATE, conLogs, thisConversionLog)

                validator.setReturnTo(GlobalMethods.GetDataField(dataReader, returnToField), conLogs, thisConversionLog)
                validator.setReturnAdd1(GlobalMethods.GetDataField(dataReader, returnAdd1Field), conLogs, thisConversionLog)
                validator.setReturnAdd2(GlobalMethods.GetDataField(dataReader, returnAdd2Field), conLogs, thisConversionLog)
                validator.setReturnCity(GlobalMethods.GetDataField(dataReader, returnCityField), conLogs, thisConversionLog)
                validator.setReturnState(GlobalMethods.GetDataField(dataReader, returnStateField), conLogs, thisConversionLog)
                validator.setReturnZip(GlobalMethods.GetDataField(dataReader, returnZipField), conLogs, thisConversionLog)

                ' Both note fields are passed to setNotes in turn, docNotesField first and then
                ' docNote1Field. How the two are joined depends on the validator.
                Dim strDocNotes = GlobalMethods.GetDataField(dataReader, docNotesField)
                validator.setNotes(strDocNotes, conLogs, thisConversionLog)
                Dim strDocNote1 = GlobalMethods.GetDataField(dataReader, docNote1Field)
                validator.setNotes(strDocNote1, conLogs, thisConversionLog)

                Dim thisDoc As Document = validator.Validate(conLogs)
                Dim docInstrumentID As Integer = GlobalMethods.GetDocInstrumentID(sqlDestConnection, docId)

                ' The stored document is loaded so that only the fields copied below change; all
                ' its other columns keep their destination values when it is written back.
                Dim destDoc As Document = ConversionStorage.DataController.Documents.GetDocument(docNumber, docDepartmentId)

                ' If validation returns Nothing, nothing is copied, but destDoc is still saved
                ' below with its values as loaded.
                If Not thisDoc Is Nothing Then
                    destDoc.ReceivedFrom = thisDoc.ReceivedFrom
                    destDoc.ReturnTo = thisDoc.ReturnTo
                    destDoc.ReturnAdd1 = thisDoc.ReturnAdd1
                    destDoc.ReturnAdd2 = thisDoc.ReturnAdd2
                    destDoc.ReturnCity = thisDoc.ReturnCity
                    destDoc.ReturnState = thisDoc.ReturnState
                    destDoc.ReturnZip = thisDoc.ReturnZip
                    destDoc.DateReturned = thisDoc.DateReturned
                    destDoc.Notes = thisDoc.Notes
                End If

                ConversionStorage.DataController.Documents.UpdateDocument(destDoc)

            End If

        Catch ex As Exception
            ' The exception is logged and not rethrown, so one bad record does not stop the
            ' caller's loop, and the log flush below still runs.
            ConversionLogWriter.LogException(docId, docNumber, GlobalMethods.ConversionSections.AcclaimLegals, _
                                             "Exception occurred while writing legal record", ex, GlobalMethods.EventType.Exception)
        End Try

        ' Each collected entry gets the final docId before the list is stored. Clearing afterwards
        ' keeps entries from being stored twice if the list is used again.
        If conLogs.Any Then
            For Each conLog As ConversionLog In conLogs
                conLog.DocID = docId
            Next
            conLogs.StoreConversionLogs()
            conLogs.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Converts document links. The frmMain check boxes choose the date window (bulk or the later
    ''' open-ended range) and how the total is counted. Rows are then handed one at a time to
    ''' ProcessAcclaimRelatedDocs.
    ''' </summary>
    Public Sub ConvertAcclaimRelatedDocs(ByVal conSrc As Object, ByVal sqlDestConnection As SqlConnection)
        Dim dt As New DataTable
        Dim cmd As Object
        Dim sqlCmd As New SqlCommand
        Dim adapter As Object
        Dim stmt As String
        Dim tableName As String = String.Empty

        Dim imageListName As String
        imageListName = My.Forms.frmMain.cboDeptImageList.Text

        Dim thisConLog As ConversionLog = New ConversionLog()
        'Get a status object instantiated and ready to update the window (if available)
        Dim stat As Status
        Dim reader As OleDbDataReader
        Dim totalRecords As Integer = 0
        Dim conLogs As List(Of ConversionLog) = New List(Of ConversionLog)

        cmd = New OleDbCommand
        Dim countCmd As Object = New OleDbCommand
        adapter = New OleDbDataAdapter
        cmd.Connection = conSrc
        countCmd.Connection = conSrc
        sqlCmd.Connection = sqlDestConnection

        ' The shared warning flag is reset before the run starts.
        GlobalMethods.mWarning = False

        tableName = relatedDocsTable

        cmd.Connection = conSrc
        sqlCmd.Connection = sqlDestConnection

        'query for tfs(TransactionFrom) 
        If My.Forms.frmMain.chkBulkConversion.Checked = True Then
            ' Each link row carries the transaction item id and instrument number for both ends.
            ' Only links whose "from" item lies in the bulk window, is not expunged or sealed, and
            ' has a target are kept; rows are sorted by target item.
            stmt = "SELECT transItem1.TransactionItemId transItemId1, transItem1.instrumentnumber FromInstNum, transItem2.TransactionItemId transItemId2, transItem2.instrumentnumber ToInstNum, FromTransactionItemId,ToTransactionItemId " & _
                " FROM tblDocLink  " & _
             "  LEFT JOIN tblTransactionItem transItem1 on tblDocLink.FromTransactionItemId = transItem1.TransactionItemId  " & _
              "  LEFT JOIN tblTransactionItem transItem2 on tblDocLink.ToTransactionItemId = transItem2.TransactionItemId  " & _
              "  Where transItem1.RecordDate >= '09/24/2012' and transItem1.RecordDate < '01/01/2016'     " & _
                    "     And transItem1.IsExpunged = 0 and transItem1.IsSealed = 0    " & _
                    "    and ToTransactionItemId is not null   " & _
                    " order by ToTransactionItemId"
        Else
            ' This is the same query as the bulk one, except the "from" item's date window is
            ' open-ended.
            stmt = "SELECT transItem1.TransactionItemId transItemId1, transItem1.instrumentnumber FromInstNum, transItem2.TransactionItemId transItemId2, transItem2.instrumentnumber ToInstNum, FromTransactionItemId,ToTransactionItemId " & _
             " FROM tblDocLink  " & _
             "  LEFT JOIN tblTransactionItem transItem1 on tblDocLink.FromTransactionItemId = transItem1.TransactionItemId  " & _
              "  LEFT JOIN tblTransactionItem transItem2 on tblDocLink.ToTransactionItemId = transItem2.TransactionItemId  " & _
              "  Where transItem1.RecordDate >= '01/01/2016'     " & _
                    "     And transItem1.IsExpunged = 0 and transItem1.IsSealed = 0    " & _
                    "    and ToTransactionItemId is not null   " & _
                    " order by ToTransactionItemId"
        End If

        cmd.CommandText = stmt

        ' The total comes from a COUNT query on network-deployed runs or when the data table
        ' option is off. Otherwise the full result is loaded into a DataTable and its rows are
        ' counted.
        If ApplicationDeployment.IsNetworkDeployed Or Not My.Forms.frmMain.chkDataTable.Checked Then

            If My.Forms.frmMain.chkBulkConversion.Checked = True Then
                ' The joins and filters match the select above, without ORDER BY, so the count
                ' fits the rows that are read. Change both together.
                stmt = "SELECT COUNT(*) FROM tblDocLink  " & _
            "  LEFT JOIN tblTransactionItem transItem1 on tblDocLink.FromTransactionItemId = transItem1.TransactionItemId  " & _
             "  LEFT JOIN tblTransactionItem transItem2 on tblDocLink.ToTransactionItemId = transItem2.TransactionItemId  " & _
             "  Where transItem1.RecordDate >= '09/24/2012' and transItem1.RecordDate < '01/01/2016'     " & _
                    "     And transItem1.IsExpunged = 0 and transItem1.IsSealed = 0    " & _
                    "    and ToTransactionItemId is not null "
            Else
                stmt = "SELECT COUNT(*) FROM tblDocLink  " & _
              "  LEFT JOIN tblTransactionItem transItem1 on tblDocLink.FromTransactionItemId = transItem1.TransactionItemId  " & _
               "  LEFT JOIN tblTransactionItem transItem2 on tblDocLink.ToTransactionItemId = transItem2.TransactionItemId  " & _
               "  Where transItem1.RecordDate >= '01/01/2016'     " & _
                    "     And transItem1.IsExpunged = 0 and transItem1.IsSealed = 0    " & _
                    "    and ToTransactionItemId is not null "
            End If
            countCmd.CommandText = stmt

            ' Appending "" turns a Nothing or DBNull result into a string, and Val of an empty
            ' string gives 0. A count of 42 comes back as "42" and gives 42.
            totalRecords = Val(countCmd.ExecuteScalar & "")
        Else
            adapter.SelectCommand = cmd

            ' A timeout of 0 lets the fill run without a time limit.
            adapter.SelectCommand.CommandTimeout = 0

            adapter.Fill(dt)

            ' The rows in the DataTable are used only for the count; the rows that get processed
            ' come from the reader opened below.
            totalRecords = dt.Rows.Count
        End If
        'Open up a status window
        stat = New Status(totalRecords)

        ' The reader runs the same select statement again, so the rows are streamed instead of
        ' being read from the DataTable.
        reader = cmd.executeReader

        ' The cancel box is checked on every pass. Ticking it ends the loop after the current row,
        ' and the rows already processed stay converted.
        Do While reader.Read And Not My.Forms.frmMain.CheckBoxCancel.Checked
            ' The count is raised before the row is processed, so the status shows the row that is
            ' in progress.
            stat.incrementCount()

            ProcessAcclaimRelatedDocs(reader, sqlDestConnection, stat)

        Loop

        ' Clean up
        reader.Close()
        ' The reader, the SQL command and the source command are released here, but both
        ' connections stay open for the caller.
        sqlCmd.Dispose()

        cmd.Dispose()

        Exit Sub
    End Sub

#End Region

End Module
