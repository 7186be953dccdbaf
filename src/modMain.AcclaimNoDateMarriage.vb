' Converts Acclaim marriage transaction items that have no record date, skipping expunged and
' sealed items, into the destination database together with their marriage license rows and party
' rows. It first counts the matching items to size a Status progress tracker, then streams them in
' TransactionItemId order through an OleDb reader. For each item it finds an instrument number,
' passes the license rows to ProcessAcclaimNoDateMarriages and each party row to
' ProcessAcclaimParties. The cancel checkbox on frmMain is checked in every loop, so a run stops
' between rows. Errors while reading licenses or parties are written to the conversion log at
' once, and the loop moves on to the next item.
Partial Module modMain

#Region "Acclaim Conveyances"

    Public Sub ConvertAcclaimNoDateMarriage(ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection)

        Dim dataTable As New DataTable
        Dim sqlDestCommand As New SqlClient.SqlCommand

        Dim parties As String = String.Empty
        Dim department As String = frmMain.cboDeptImageList.Text

        Dim excpLog As New ConversionStorage.Domain.ConversionLog

        Dim sql As String
        Dim numberOfRecords As Integer = 0
        Dim log As New List(Of ConversionStorage.Domain.ConversionLog)

        ' The instrument cache is loaded once from the doc type table and passed to every
        ' ProcessAcclaimNoDateMarriages call.
        Dim instrumentCache As Dictionary(Of Integer, String) = loadInstrumentsFromDocTypeTable(conSrc)

        Dim sqlSrcCommand = New OleDb.OleDbCommand
        ' One command serves three queries per item (instrument number, license, parties). Its
        ' CommandText is reset before each run, and each reader it opens is closed before it runs
        ' again.
        Dim sqlInstrumentCommand = New OleDb.OleDbCommand
        Dim sqlCountCommand = New OleDb.OleDbCommand
        Dim dataAdapter = New OleDb.OleDbDataAdapter

        sqlSrcCommand.Connection = conSrc
        sqlInstrumentCommand.Connection = conSrc
        sqlCountCommand.Connection = conSrc
        sqlDestCommand.Connection = sqlDestConnection

        sql = "SELECT * FROM tblTransactionItem " & _
                            " Where RecordDate is Null" & _
                            " And IsExpunged = 0 and IsSealed = 0 " & _
                            " and DocTypeId in (" & acclaimAllMarriageDocTypesToConvert & ") " & _
                            " ORDER BY TransactionItemId "

        sqlSrcCommand.CommandText = sql

        ' The COUNT(*) query uses the same filter as the main query, without ORDER BY. The other
        ' branch loads every row into dataTable just to count them, with no command timeout, and
        ' the main query then runs a second time as a reader.
        If System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed = True Or _
            frmMain.chkDataTable.Checked = False Then

            sql = "SELECT COUNT(*) FROM tblTransactionItem " & _
                            " Where RecordDate is Null" & _
                            " And IsExpunged = 0 and IsSealed = 0 " & _
                            " and DocTypeId in (" & acclaimAllMarriageDocTypesToConvert & ") "

            sqlCountCommand.CommandText = sql

            numberOfRecords = Val(sqlCountCommand.ExecuteScalar & "")
        Else
            dataAdapter.SelectCommand = sqlSrcCommand
            dataAdapter.SelectCommand.CommandTimeout = 0
            dataAdapter.Fill(dataTable)
            numberOfRecords = dataTable.Rows.Count
        End If

        ' Status starts at the counted total and is incremented once per transaction item at the
        ' top of the loop.
        Dim status As New Status(numberOfRecords)

        Dim transItemReader As OleDb.OleDbDataReader = sqlSrcCommand.executeReader()

        While transItemReader.Read() And frmMain.CheckBoxCancel.Checked = False

            status.incrementCount()

            Dim transactionItemId As Integer = GetDataFieldAsInteger(transItemReader, sTransactionItemIdField, Nothing, Nothing)
            Dim transactionId As Integer = GetDataFieldAsInteger(transItemReader, sTransactionIdField, Nothing, Nothing)

            ' The instrument number comes from any item in the same transaction that has a
            ' non-empty instrumentNumber, so items of one transaction share it. ExecuteScalar
            ' returns the first such value.
            sql = "SELECT instrumentNumber FROM tblTransactionItem " & _
                                "WHERE transactionId = " & transactionId & _
                                " And instrumentNumber <> '' "

            sqlInstrumentCommand.CommandText = sql

            Dim instrumentNumber As String = sqlInstrumentCommand.ExecuteScalar()

            ' Fallback example: transactionId 1234 with a DocType starting "CU" gives "CU-1234";
            ' any other DocType gives "ML-1234".
            If String.IsNullOrEmpty(instrumentNumber) Then
                Dim docType As String = GetDataField(transItemReader, "DocType")
                If docType.StartsWith("CU") Then
                    instrumentNumber = "CU-" & transactionId
                Else
                    instrumentNumber = "ML-" & transactionId
                End If
            End If

            ' A license row is linked to the item through MarriageLicenseId, which equals the
            ' transaction item id.
            sql = "SELECT * FROM " & marriageLicensesTable & " WHERE MarriageLicenseId = " & transactionItemId

            sqlInstrumentCommand.CommandText = sql

            Dim marriageLicenseReader As OleDb.OleDbDataReader
            Dim marriageLicenseSuccess As Boolean = False

            Try

                marriageLicenseReader = sqlInstrumentCommand.executeReader

                ' Each license row found is processed, and the flag records that at least one was
                ' read.
                While marriageLicenseReader.Read() And frmMain.CheckBoxCancel.Checked = False
                    marriageLicenseSuccess = True
                    ProcessAcclaimNoDateMarriages(transItemReader, marriageLicenseReader, instrumentNumber, sqlDestConnection, status, log, instrumentCache)
                End While

                marriageLicenseReader.Close()

            Catch ex As Exception
                ' The failure is logged with DocID 0 and an unknown doc number, then stored at
                ' once. The list is cleared afterwards so entries already stored are not written
                ' again.
                Dim licenseLog As New ConversionStorage.Domain.ConversionLog With { _
                    .DocID = 0, _
                    .DocNumber = "Unknown", _
                    .OriginalValue = String.Empty, _
                    .NewValue = String.Empty, _
                    .Exception = ex.Message, _
                    .InnerException = String.Empty, _
                    .Comment = "Exception occurred processing marriage license record", _
                    .ConversionSection = ConversionSections.AcclaimNoDateMarriage.ToString, _
                    .Type = EventType.Exception.ToString}
                log.Add(licenseLog)
                ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(log)
                log.Clear()
            Finally
                ' If an exception left the reader open, it is closed here so the shared command
                ' can run the parties query next.
                If marriageLicenseReader IsNot Nothing AndAlso Not marriageLicenseReader.IsClosed Then marriageLicenseReader.Close()
            End Try

            ' If no license row was read (none matched, an exception occurred, or the run was
            ' cancelled), the item is still converted, with vbNull passed in place of the license
            ' reader.
            If marriageLicenseSuccess = False Then
                ProcessAcclaimNoDateMarriages(transItemReader, vbNull, instrumentNumber, sqlDestConnection, status, log, instrumentCache)
            End If

            ' Party rows are matched on TransactionItemId, and each one is handed to
            ' ProcessAcclaimParties.
            sql = "SELECT * FROM " & partiesTable & " WHERE TransactionItemId = " & transactionItemId

            sqlInstrumentCommand.CommandText = sql

            Dim partiesReader As OleDb.OleDbDataReader

            Try

                partiesReader = sqlInstrumentCommand.executeReader

                While partiesReader.Read() And frmMain.CheckBoxCancel.Checked = False

                    ProcessAcclaimParties(partiesReader, sqlDestConnection, status, log)

                End While

                partiesReader.Close()

            Catch ex As Exception
                ' Same pattern as the license failure, but logged under the MarriageParties
                ' section.
                Dim partyLog As New ConversionStorage.Domain.ConversionLog With { _
                    .DocID = 0, _
                    .DocNumber = "Unknown", _
                    .OriginalValue = String.Empty, _
                    .NewValue = String.Empty, _
                    .Exception = ex.Message, _
                    .InnerException = String.Empty, _
                    .Comment = "Exception occurred processing marriage party record", _
                    .ConversionSection = ConversionSections.MarriageParties.ToString, _
                    .Type = EventType.Exception.ToString}
                log.Add(partyLog)
                ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(log)
                log.Clear()
            Finally
                If partiesReader IsNot Nothing AndAlso Not partiesReader.IsClosed Then partiesReader.Close()
            End Try

        End While

        ' The item reader is closed once the loop ends, whether all rows were read or the run was
        ' cancelled.
        transItemReader.Close()
        sqlSrcCommand.Dispose()
        sqlDestCommand.Dispose()
        sqlInstrumentCommand.Dispose()

    End Sub

#End Region

End Module
