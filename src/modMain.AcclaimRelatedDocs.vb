' Converts Acclaim related-document links and marriage-license records from a source database into
' the destination SQL Server database, recording problems as conversion logs.
' ProcessAcclaimRelatedDocs handles one source row. It maps both transaction item ids to
' destination document ids, falls back to matching the related instrument number within the source
' document's department, and stores a RelatedDocument. ConvertAcclaimMarriageLicenses selects
' licenses for a record-date range chosen on the main form and counts them for the status window.
' For each license it looks up the transaction item rows and passes them to
' ProcessAcclaimMarriageLicense. Both routines catch exceptions per record, so one bad record does
' not stop the run.
Imports System.Net.Mail
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Data.OleDb

Imports ConversionDomain = ConversionStorage.Domain
Imports ConversionEnums = ConversionStorage.Enums
Imports ConversionProviders = ConversionStorage.Providers
Imports ConversionDataController = ConversionStorage.DataController


Partial Module modMain

    ''' <summary>
    ''' Expects dataReader to be positioned on a row carrying FromTransactionItemId, FromInstNum,
    ''' ToTransactionItemId and ToInstNum. Nothing is stored unless the source item maps to a
    ''' destination document id above zero.
    ''' </summary>
    Public Sub ProcessAcclaimRelatedDocs(dataReader As Object, sqlDestconnection As SqlConnection, status As Status)
        Dim cmd As SqlCommand
        Dim departmentId As Integer
        Dim docId As Integer
        Dim conversionLogs As New List(Of ConversionDomain.ConversionLog)
        ' Passed to the field readers below so that read problems are logged under the
        ' AcclaimRelated section.
        Dim conversionLog As ConversionDomain.ConversionLog = New ConversionDomain.ConversionLog With {.ConversionSection = GlobalMethods.ConversionSections.AcclaimRelated.ToString()}
        Dim relatedDocId As Integer
        Dim docNumber As String
        Dim sql As String
        Dim relatedDocNumber As String
        Dim validator As RelatedDocsValidator
        Dim toItemId As Integer
        Dim fromItemId As Integer
        Dim relatedDoc As ConversionDomain.RelatedDocument

        docId = 0
        departmentId = 0
        relatedDocId = 0
        validator = New RelatedDocsValidator()
        ' Placeholders so the exception log still carries a value if reading the row fails before
        ' the real numbers are read.
        docNumber = "Unknown"
        relatedDocNumber = "UnknownRelated"
        cmd = New SqlCommand()
        cmd.Connection = sqlDestconnection

        Try
            fromItemId = GlobalMethods.GetDataFieldAsInteger(dataReader, "FromTransactionItemId", conversionLogs, conversionLog)
            docId = GlobalMethods.GetKeyId(sqlDestconnection, fromItemId.ToString())
            docNumber = GlobalMethods.GetDataField(dataReader, "FromInstNum")
            ' Set before the To fields are read, so any log raised by those reads names this
            ' document.
            conversionLog.DocNumber = docNumber

            toItemId = GlobalMethods.GetDataFieldAsInteger(dataReader, "ToTransactionItemId", conversionLogs, conversionLog)
            relatedDocId = GlobalMethods.GetKeyId(sqlDestconnection, toItemId.ToString())
            relatedDocNumber = GlobalMethods.GetDataField(dataReader, "ToInstNum")

            status.UpdateStatus("Converting Acclaim related doc#  " & docNumber, False)

            If docId > 0 Then
                validator.setDocID(docId)
                relatedDoc = New ConversionDomain.RelatedDocument()
                relatedDoc = validator.Validate()

                ' The to item has no mapped destination id, so the code tries to find the related
                ' document by its instrument number inside the source document's department.
                If relatedDocId = 0 Then
                    sql = "SELECT departmentId FROM Documents WHERE docid = " & docId
                    cmd.CommandText = sql
                    departmentId = CInt(cmd.ExecuteScalar())

                    sql = "SELECT docid FROM Documents WHERE docnumber = @docNumber and departmentId = " & departmentId
                    cmd.CommandText = sql
                    ' Ensures the command carries only this one parameter before the lookup.
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@docNumber", relatedDocNumber)
                    ' If no document matches, ExecuteScalar returns Nothing and CInt turns that
                    ' into 0. That sends the code to the unresolved branch below.
                    relatedDocId = CInt(cmd.ExecuteScalar())
                End If

                ' An unresolved link keeps only the raw instrument number. A resolved link points
                ' at the destination id and blanks the number, book and page text.
                If relatedDocId = 0 Then
                    relatedDoc.RelatedDocNumber = relatedDocNumber
                Else
                    relatedDoc.RelatedDocID = relatedDocId
                    relatedDoc.RelatedDocNumber = String.Empty
                    relatedDoc.RelatedBook = String.Empty
                    relatedDoc.RelatedPage = String.Empty
                End If

                ConversionDataController.relatedDocs.StoreRelatedDoc(relatedDoc)
            End If
        Catch ex As Exception
            ' Logged per record so the caller can continue with the next row. docId and docNumber
            ' hold whatever values were reached before the failure.
            Dim exceptionLog As ConversionDomain.ConversionLog = New ConversionDomain.ConversionLog With {
                .DocID = docId,
                .DocNumber = docNumber,
                .OriginalValue = String.Empty,
                .NewValue = String.Empty,
                .Exception = ex.Message,
                .InnerException = String.Empty,
                .Comment = "Exception occurred writing related record",
                .ConversionSection = GlobalMethods.ConversionSections.Related.ToString(),
                .Type = GlobalMethods.EventType.Exception.ToString()
            }
            conversionLogs.Add(exceptionLog)
        End Try

        ' Flushes the field-read and exception logs collected for this row only, since the list is
        ' local to the call.
        If conversionLogs.Any() Then
            ConversionDataController.ConversionLogProvider.StoreConversionLogs(conversionLogs)
            conversionLogs.Clear()
        End If
    End Sub

    ''' <summary>
    ''' conSrc is late bound, as are the OleDb command and adapter objects, so their members are
    ''' resolved at run time.
    ''' </summary>
    Public Sub ConvertAcclaimMarriageLicenses(conSrc As Object, sqlDestConnection As SqlConnection)
        Dim countCmd As Object
        Dim sqlCmd As SqlCommand
        Dim selectCmd, transactionCmd, adapter As Object
        Dim dt As New DataTable
        sqlCmd = New SqlCommand()
        Dim found As Boolean
        Dim conversionLogs As List(Of ConversionDomain.ConversionLog)
        Dim reader As OleDbDataReader
        Dim sql As String
        Dim statusWindow As Status
        Dim totalCount As Integer = 0
        Dim transactionItemId As Integer
        Dim transactionReader As OleDbDataReader

        conversionLogs = New List(Of ConversionDomain.ConversionLog)
        selectCmd = New OleDbCommand()
        transactionCmd = New OleDbCommand()
        countCmd = New OleDbCommand()
        adapter = New OleDbDataAdapter()

        selectCmd.Connection = conSrc
        transactionCmd.Connection = conSrc
        countCmd.Connection = conSrc
        sqlCmd.Connection = sqlDestConnection

        ' Resets the shared warning flag before this conversion run starts.
        GlobalMethods.mWarning = False

        ' Bulk mode selects an earlier, bounded record-date range; otherwise only records from the
        ' later cutoff onward are selected. Both exclude expunged and sealed items and order by
        ' license id.
        If My.Forms.frmMain.chkBulkConversion.Checked Then
            sql = "SELECT * FROM " & marriageLicensesTable & " WHERE MarriageLicenseId in  (Select TransactionItemId from tblTransactionItem  Where RecordDate >= '09/24/2012' and RecordDate < '01/01/2016'  And IsExpunged = 0 and IsSealed = 0)  ORDER BY MarriageLicenseId "
        Else
            sql = "SELECT * FROM " & marriageLicensesTable & " WHERE MarriageLicenseId in  (Select TransactionItemId from tblTransactionItem WHERE RecordDate >= '01/01/2016' And IsExpunged = 0 and IsSealed = 0)  ORDER BY MarriageLicenseId "
        End If
        selectCmd.CommandText = sql

        ' The total comes from a COUNT(*) query when deployed over the network or when the
        ' data-table option is off. Otherwise the full result is loaded into a DataTable and its
        ' rows are counted. The count query's filter must mirror the select so the total matches
        ' the rows read.
        If System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed Or Not My.Forms.frmMain.chkDataTable.Checked Then
            If My.Forms.frmMain.chkBulkConversion.Checked Then
                sql = "SELECT COUNT(*) FROM " & marriageLicensesTable & " WHERE MarriageLicenseId in  (Select TransactionItemId from tblTransactionItem  Where RecordDate >= '09/24/2012' and RecordDate < '01/01/2016'And IsExpunged = 0 and IsSealed = 0) "
            Else
                sql = "SELECT COUNT(*) FROM " & marriageLicensesTable & " WHERE MarriageLicenseId in  (Select TransactionItemId from tblTransactionItem WHERE RecordDate >= '01/01/2016' And IsExpunged = 0 and IsSealed = 0) "
            End If
            countCmd.CommandText = sql
            ' Concatenating with an empty string turns a Nothing or null result into text, so Val
            ' yields 0 instead of failing. A result of 1234 becomes "1234" and then 1234.
            totalCount = Val(countCmd.ExecuteScalar() & "")
        Else
            adapter.SelectCommand = selectCmd
            ' A timeout of 0 lets the fill run without a time limit.
            adapter.SelectCommand.CommandTimeout = 0
            adapter.Fill(dt)
            totalCount = dt.Rows.Count
        End If

        statusWindow = New Status(totalCount)
        found = False
        reader = selectCmd.executeReader()

        ' The cancel checkbox is tested before each row. Because And does not short-circuit, Read
        ' still advances once on the row where cancellation is seen.
        While reader.Read() And Not My.Forms.frmMain.CheckBoxCancel.Checked
            statusWindow.incrementCount()
            Try
                ' The license id is read from the configured field and used as the transaction
                ' item id. No log list or log entry is passed for this read.
                transactionItemId = GlobalMethods.GetDataFieldAsInteger(reader, marriageLicenseNumberField, Nothing, Nothing)
                sql = "SELECT * FROM tblTransactionItem WHERE TransactionItemId = " & transactionItemId
                transactionCmd.CommandText = sql
                transactionReader = transactionCmd.executeReader()
                ' Reset for each license so a previous license's match does not suppress the
                ' fallback call.
                found = False
                While transactionReader.Read()
                    found = True
                    ProcessAcclaimMarriageLicense(reader, transactionReader, sqlDestConnection, statusWindow, conversionLogs)
                End While
                transactionReader.Close()
                If Not found Then
                    ' Without a matching transaction row the license is still processed, with
                    ' VariantType.Null given in place of the transaction reader.
                    ProcessAcclaimMarriageLicense(reader, VariantType.Null, sqlDestConnection, statusWindow, conversionLogs)
                End If
            Catch ex As Exception
                Dim exceptionLog As ConversionDomain.ConversionLog = New ConversionDomain.ConversionLog With {
                    .DocID = 0,
                    .DocNumber = "Unknown",
                    .OriginalValue = String.Empty,
                    .NewValue = String.Empty,
                    .Exception = ex.Message,
                    .InnerException = String.Empty,
                    .Comment = "Exception occurred processing marriage license record",
                    .ConversionSection = GlobalMethods.ConversionSections.AcclaimMarriageLic.ToString(),
                    .Type = GlobalMethods.EventType.Exception.ToString()
                }
                conversionLogs.Add(exceptionLog)
                ' Stored at once, together with anything the processing calls had already added to
                ' the shared list. The list is then cleared so entries are not written twice.
                ConversionDataController.ConversionLogProvider.StoreConversionLogs(conversionLogs)
                conversionLogs.Clear()
            Finally
                ' A failure while the transaction reader is open must not leave it open on the
                ' source connection for the next license.
                If transactionReader IsNot Nothing AndAlso Not transactionReader.IsClosed Then transactionReader.Close()
            End Try
        End While

        ' Only the main reader and the commands are released here; the source and destination
        ' connections stay open for the caller.
        reader.Close()
        selectCmd.Dispose()
        sqlCmd.Dispose()
    End Sub

End Module
