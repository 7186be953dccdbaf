' Copies party and legal-description rows from an OLE DB source into a SQL Server destination, and
' stores document records. Each Convert routine builds a row query from the bulk-conversion
' checkbox and gets a row count to size a Status progress bar. It then streams the rows through a
' data reader and hands each row to a per-row routine until the cancel checkbox is ticked. The
' party routine shares one log list across all rows and writes it to the database after every row.
' InsertDocRecord returns the new Documents id, or 0 after logging any exception.
Imports System.Deployment.Application
Imports ConversionStorage
Imports ConversionStorage.DataController

Partial Module modMain

    ''' <summary>
    ''' Stores the document, then reads back the id of the row just added to the Documents table. A
    ''' return of 0 means the store or the id lookup threw, so callers can treat 0 as failure.
    ''' </summary>
    Public Function InsertDocRecord(ByVal con As SqlClient.SqlConnection, ByVal document As Domain.Document) As Integer

        Try

            Documents.StoreDocument(document)
            Return GetNewRecordID(con, "Documents")

        Catch ex As Exception
            ' The inner exception text is logged only when one exists; otherwise an empty string
            ' is written.
            WriteConversionLog(0, document.DocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), "Exception occurred writing document record", ConversionSections.AcclaimDocuments.ToString, EventType.Exception.ToString)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Converts every party row that passes the filter, one row at a time. The count is only used
    ''' to size the progress bar, and the rows themselves always come from a second run of the query
    ''' through a data reader.
    ''' </summary>
    Public Sub ConvertAcclaimParties(ByVal conSrc As OleDb.OleDbConnection, ByVal sqlDestConnection As SqlClient.SqlConnection)

        Dim rst As New DataTable
        Dim cmd As New SqlClient.SqlCommand
        ' These are declared without a type, so calls on them such as executeReader are resolved
        ' at run time.
        Dim cmdCounter, cmdPartiesData
        Dim adapA
        Dim strTableName As String
        Dim sql As String = String.Empty
        Dim strImageListValue As String
        Dim conversionLog As New Domain.ConversionLog
        Dim logsList As New Generic.List(Of Domain.ConversionLog)
        Dim readerParties As OleDb.OleDbDataReader
        Dim statBar As Status
        Dim recCount As Integer = 0

        cmdPartiesData = New OleDb.OleDbCommand
        cmdCounter = New OleDb.OleDbCommand
        adapA = New OleDb.OleDbDataAdapter

        cmdPartiesData.Connection = conSrc
        cmdCounter.Connection = conSrc

        cmd.Connection = sqlDestConnection

        mWarning = False

        strTableName = partiesTable
        strImageListValue = frmMain.cboDeptImageList.Text

        ' The checkbox picks one of two RecordDate windows on the parent transaction, and the bulk
        ' window ends where the other one starts. Both drop expunged, sealed and
        ' deleted-after-verify rows. Ordering by transaction and then SequencePosition keeps a
        ' document's parties together and in source order.
        If frmMain.chkBulkConversion.Checked Then
            sql = "SELECT * FROM " & strTableName & " Where TransactionItemId in (Select TransactionItemId from tblTransactionItem WHERE RecordDate >= '09/24/2012' and RecordDate < '01/01/2016' And IsExpunged = 0 and IsSealed = 0) And DeletedAfterVerify = 0  order by TransactionItemId, SequencePosition"
        Else
            sql = "SELECT * FROM " & strTableName & " Where TransactionItemId in (Select TransactionItemId from tblTransactionItem  WHERE RecordDate >= '01/01/2016' And IsExpunged = 0 and IsSealed = 0) And DeletedAfterVerify = 0 order by TransactionItemId, SequencePosition"
        End If

        cmdPartiesData.CommandText = sql

        ' The COUNT query repeats the row query's filter without the ORDER BY, so its number
        ' matches the rows the reader will return. That count is taken when the app is network
        ' deployed or the data-table option is off.
        If ApplicationDeployment.IsNetworkDeployed Or Not frmMain.chkDataTable.Checked Then

            If frmMain.chkBulkConversion.Checked Then
                sql = "SELECT COUNT(*) FROM " & strTableName & " Where TransactionItemId in (Select TransactionItemId from tblTransactionItem WHERE RecordDate >= '09/24/2012' and RecordDate < '01/01/2016' And IsExpunged = 0 and IsSealed = 0)And DeletedAfterVerify = 0 "
            Else
                sql = "SELECT COUNT(*) FROM " & strTableName & " Where TransactionItemId in (Select TransactionItemId from tblTransactionItem  WHERE RecordDate >= '01/01/2016' And IsExpunged = 0 and IsSealed = 0)And DeletedAfterVerify = 0 "
            End If

            cmdCounter.CommandText = sql
            ' Appending "" turns a null scalar into text, and Val gives 0 for empty or non-numeric
            ' text, so recCount never fails to parse.
            recCount = Val(cmdCounter.ExecuteScalar & "")
        Else
            ' The adapter shares cmdPartiesData, so a timeout of 0 (no limit) also applies to the
            ' later ExecuteReader on this path. The table is filled only to count its rows.
            adapA.SelectCommand = cmdPartiesData
            adapA.SelectCommand.CommandTimeout = 0
            adapA.Fill(rst)
            recCount = rst.Rows.Count
        End If

        statBar = New Status(recCount)
        readerParties = cmdPartiesData.executeReader

        ' Cancel is checked once per row, so a ticked box stops the loop before the next row is
        ' processed.
        While readerParties.Read And Not frmMain.CheckBoxCancel.Checked

            statBar.incrementCount()

            ProcessAcclaimParties(readerParties, sqlDestConnection, statBar, logsList)

        End While

        readerParties.Close()
        cmdPartiesData.Dispose()
        cmd.Dispose()
        cmdCounter.Dispose()


    End Sub

    ''' <summary>
    ''' Adds one party for the current reader row. Rows whose document key has no destination
    ''' document (id 0 or less) are skipped without a party or a log entry. Any log entries
    ''' collected so far are still flushed.
    ''' </summary>
    Public Sub ProcessAcclaimParties(ByVal dataReader As OleDb.OleDbDataReader, ByVal sqlDestConnection As SqlClient.SqlConnection, ByVal status As Status, ByVal logsList As Generic.List(Of Domain.ConversionLog))

        Dim partyValidator As New PartiesValidator
        Dim partyType As PartiesValidator.PartyType = PartiesValidator.PartyType.Grantor
        Dim documentID As Integer
        Dim documentKey As String
        Dim documentNumber As String = String.Empty
        Dim partyTypeCode As Integer
        Dim partySort As Integer
        Dim party As Domain.Party
        Dim conversionLog As New Domain.ConversionLog
        conversionLog.ConversionSection = ConversionSections.AcclaimParties.ToString

        Try

            ' The key is read as an integer and turned into text for the GetKeyId lookup.
            documentKey = GetDataFieldAsInteger(dataReader, sPartyDocKeyField, logsList, conversionLog).ToString
            documentID = GetKeyId(sqlDestConnection, documentKey)
            documentNumber = String.Empty

            If documentID > 0 Then

                documentNumber = GetDocNumber(sqlDestConnection, documentID)
                status.UpdateStatus("Converting Parties for doc# " & documentNumber, False)

                conversionLog.DocID = documentID
                conversionLog.DocNumber = documentNumber

                partyTypeCode = GetDataFieldAsInteger(dataReader, sPartyTypeField, logsList, conversionLog)

                ' Only a type code of 0 means Grantor; any other value, such as 1 or 2, becomes
                ' Grantee.
                If partyTypeCode = 0 Then
                    partyType = PartiesValidator.PartyType.Grantor
                Else
                    partyType = PartiesValidator.PartyType.Grantee
                End If

                partyValidator.setPartyName(GetDataField(dataReader, sPartyNameField), logsList, conversionLog)
                ' Each new party goes after the value GetPartySort returns for this document and
                ' side. For example, a return of 2 gives the new party sort order 3.
                partySort = GetPartySort(sqlDestConnection, documentID, partyType)
                partyValidator.setSortOrder(partySort + 1, logsList, conversionLog)
                partyValidator.setPartyType(partyType)
                partyValidator.setDocID(documentID)
                party = New Domain.Party
                ' Validate may return Nothing, and then nothing is stored for this row.
                party = partyValidator.Validate()

                If party IsNot Nothing Then
                    Parties.StoreParty(party)
                End If

            End If

        Catch ex As Exception
            Dim exceptionLog As New Domain.ConversionLog
            ' If the exception came before the key lookup finished, documentID is still 0 and the
            ' document number is empty.
            exceptionLog.DocID = documentID
            exceptionLog.DocNumber = conversionLog.DocNumber
            exceptionLog.OriginalValue = String.Empty
            exceptionLog.NewValue = String.Empty
            exceptionLog.Exception = ex.Message
            exceptionLog.InnerException = String.Empty
            exceptionLog.Comment = "Exception occurred writing party record"
            exceptionLog.ConversionSection = ConversionSections.AcclaimParties.ToString
            exceptionLog.Type = EventType.Exception.ToString
            logsList.Add(exceptionLog)
        End Try

        'Write the log entries to the database in bulk
        If logsList.Any Then
            ' The list belongs to the caller and is cleared after each row, so each row's entries
            ' are written once and the list does not grow across rows.
            ConversionLogProvider.StoreConversionLogs(logsList)
            logsList.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Follows the same query, count, progress and cancel steps as ConvertAcclaimParties, ordering
    ''' by Sequence. Each row is handed to ProcessAcclaimLegalRecords, which gets no log list.
    ''' </summary>
    Public Sub ConvertAcclaimLegals(ByVal conSrc As OleDb.OleDbConnection, ByVal sqlDestConnection As SqlClient.SqlConnection)

        Dim rst As New DataTable
        Dim cmd As New SqlClient.SqlCommand
        Dim cmdCounter, cmdLegalsData
        Dim adapA
        Dim strTableName As String
        Dim sql As String = String.Empty
        Dim strImageListValue As String
        Dim conversionLog As New Domain.ConversionLog
        Dim logsList As New Generic.List(Of Domain.ConversionLog)
        Dim readerLegals As OleDb.OleDbDataReader
        Dim statBar As Status
        Dim recCount As Integer = 0

        cmdLegalsData = New OleDb.OleDbCommand
        cmdCounter = New OleDb.OleDbCommand
        adapA = New OleDb.OleDbDataAdapter

        cmdLegalsData.Connection = conSrc
        cmdCounter.Connection = conSrc

        cmd.Connection = sqlDestConnection


        mWarning = False

        strTableName = legalsTable
        strImageListValue = frmMain.cboDeptImageList.Text

        cmdLegalsData.Connection = conSrc
        cmd.Connection = sqlDestConnection

        If frmMain.chkBulkConversion.Checked Then
            ' These are the same date windows and exclusion filters as the party query, so the
            ' legals and the parties cover the same set of transactions.
            sql = "SELECT * FROM " & strTableName & " Where TransactionItemId in (Select TransactionItemId from tblTransactionItem WHERE RecordDate >= '09/24/2012' and RecordDate < '01/01/2016' And IsExpunged = 0 and IsSealed = 0) And DeletedAfterVerify = 0  order by TransactionItemId, Sequence"
        Else
            sql = "SELECT * FROM " & strTableName & " Where TransactionItemId in (Select TransactionItemId from tblTransactionItem  WHERE RecordDate >= '01/01/2016' And IsExpunged = 0 and IsSealed = 0) And DeletedAfterVerify = 0 order by TransactionItemId, Sequence"
        End If

        cmdLegalsData.CommandText = sql

        If ApplicationDeployment.IsNetworkDeployed Or Not frmMain.chkDataTable.Checked Then

            If frmMain.chkBulkConversion.Checked Then
                sql = "SELECT COUNT(*) FROM " & strTableName & " Where TransactionItemId in (Select TransactionItemId from tblTransactionItem WHERE RecordDate >= '09/24/2012' and RecordDate < '01/01/2016' And IsExpunged = 0 and IsSealed = 0)And DeletedAfterVerify = 0 "
            Else
                sql = "SELECT COUNT(*) FROM " & strTableName & " Where TransactionItemId in (Select TransactionItemId from tblTransactionItem  WHERE RecordDate >= '01/01/2016' And IsExpunged = 0 and IsSealed = 0)And DeletedAfterVerify = 0 "
            End If

            cmdCounter.CommandText = sql
            recCount = Val(cmdCounter.ExecuteScalar & "")
        Else
            ' As with parties, the shared command gets an unlimited timeout only on the data-table
            ' path.
            adapA.SelectCommand = cmdLegalsData
            adapA.SelectCommand.CommandTimeout = 0
            adapA.Fill(rst)
            recCount = rst.Rows.Count
        End If

        statBar = New Status(recCount)
        readerLegals = cmdLegalsData.executeReader

        ' Rows are read until the reader runs out or the cancel box is ticked. Whatever was
        ' converted before a cancel stays in the destination.
        While readerLegals.Read And Not frmMain.CheckBoxCancel.Checked

            statBar.incrementCount()

            ProcessAcclaimLegalRecords(readerLegals, sqlDestConnection, statBar)

        End While

        readerLegals.Close()
        cmdLegalsData.Dispose()
        cmd.Dispose()
        cmdCounter.Dispose()

    End Sub

End Module
