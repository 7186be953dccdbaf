Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController


Partial Module modMain

    ''' <summary>
    ''' Converts one source customer row. Each field is read, passed through Cleaner.cleanText with
    ''' the shared logs list and this record's log template, then handed to CustomersValidator,
    ''' whose Validate builds the Customer that InsertCustomer stores. Any exception skips the
    ''' record after an exception entry is written, so the caller's read loop moves on to the next
    ''' row.
    ''' </summary>
    Sub ProcessCustomers(ByVal dataReader As Object, ByVal con As SqlConnection, ByVal status As Status, ByVal logs As List(Of ConversionLog))

        Dim log As New ConversionLog
        log.DocNumber = ""
        log.ConversionSection = ConversionSections.Customers.ToString
        Dim docNumber As String = String.Empty

        Try
            Dim custValidation As New CustomersValidator
            Dim customerRecord As Customer

            Dim address1, address2, city, contact, externalID, fax, eMail As String
            Dim state, telePhone, zipCode As String
            Dim name As String = GetDataField(dataReader, "Name")

            ' The raw name is captured before cleaning, so it identifies the record in log entries
            ' and in the exception message below.
            docNumber = name
            log.DocNumber = docNumber

            name = Cleaner.cleanText(name, logs, log)
            custValidation.setName(name)

            status.UpdateStatus("Converting customer " & name)

            address1 = GetDataField(dataReader, "Address1")
            address1 = Cleaner.cleanText(address1, logs, log)
            custValidation.setAddress1(address1)

            address2 = GetDataField(dataReader, "Address2")
            address2 = Cleaner.cleanText(address2, logs, log)
            custValidation.setAddress2(address2)

            city = GetDataField(dataReader, "City")
            city = Cleaner.cleanText(city, logs, log)
            custValidation.setCity(city)

            state = GetDataField(dataReader, "State")
            state = Cleaner.cleanText(state, logs, log)
            custValidation.setState(state)

            zipCode = GetDataField(dataReader, "ZipCode")
            zipCode = Cleaner.cleanText(zipCode, logs, log)
            custValidation.setZip(zipCode)

            telePhone = GetDataField(dataReader, "Telephone")
            telePhone = Cleaner.cleanText(telePhone, logs, log)
            custValidation.setPhone(telePhone)

            fax = GetDataField(dataReader, "FaxNumber")
            fax = Cleaner.cleanText(fax, logs, log)
            custValidation.setFax(fax)

            eMail = GetDataField(dataReader, "EmailAddress")
            eMail = Cleaner.cleanText(eMail, logs, log)
            custValidation.setEMail(eMail)

            contact = GetDataField(dataReader, "Attention")
            contact = Cleaner.cleanText(contact, logs, log)
            custValidation.setContact(contact)
            ' The source AgentKey becomes the customer's external ID.
            externalID = GetDataField(dataReader, "AgentKey")
            externalID = Cleaner.cleanText(externalID, logs, log)

            custValidation.setExternalID(externalID)

            customerRecord = custValidation.Validate()

            ' Store failures are logged inside InsertCustomer, which returns 0 instead of
            ' throwing, so execution still reaches the log flush below.
            InsertCustomer(con, customerRecord)

            ' Entries gathered while cleaning this record are saved, then the list is cleared so
            ' they are stored once and do not carry into the next row. If an exception occurs
            ' earlier, this step is skipped and those entries stay in the list.
            If logs.Any Then
                ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If

        Catch ex As Exception
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), _
                               "Exception occurred processing customer record for " _
                                   & docNumber, ConversionSections.Customers.ToString, _
                               EventType.Exception.ToString)

        End Try

    End Sub

    ''' <summary>
    ''' Stores the customer and returns the ID that GetNewRecordID reports for the Customers table
    ''' on sqlConnection. On any exception it writes an exception entry and returns 0, so 0 marks a
    ''' failed insert.
    ''' </summary>
    Function InsertCustomer(ByVal sqlConnection As SqlConnection, _
                            ByVal customer As Customer) As Integer

        Try
            Customers.StoreCustomer(customer)
            Return GetNewRecordID(sqlConnection, "Customers")

        Catch ex As Exception
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), _
                                "Exception occurred writing customer record", ConversionSections.Customers.ToString, _
                                EventType.Exception.ToString)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Streams every row of the table named by birthTable through ProcessBirth. frmMain.radDb
    ''' selects OLE DB or ODBC classes, and the command and adapter are held as Object so the same
    ''' calls bind late to either provider.
    ''' </summary>
    Sub ConvertAcclaimAlphaIndex(ByVal conSrc As Object, ByVal destinationSqlConnection As SqlClient.SqlConnection)

        Dim dNames As New DataTable
        Dim dNameCmd As New SqlCommand ' OdbcCommand OleDbCommand 
        Dim conversionLogs As New List(Of ConversionLog)
        Dim tblName As String = String.Empty
        Dim dNameCmdTarget As Object
        Dim adDN As Object

        Dim sSQL As String
        Dim status As Status
        Dim recCount As Integer

        If frmMain.radDb.Checked = True Then
            dNameCmdTarget = New OleDb.OleDbCommand
            adDN = New OleDb.OleDbDataAdapter
        Else
            dNameCmdTarget = New Odbc.OdbcCommand
            adDN = New Odbc.OdbcDataAdapter
        End If

        tblName = birthTable

        dNameCmdTarget.Connection = conSrc
        dNameCmd.Connection = destinationSqlConnection

        recCount = 0

        sSQL = "SELECT * FROM " & tblName
        dNameCmdTarget.CommandText = sSQL
        adDN.SelectCommand = dNameCmdTarget
        ' The whole table is loaded only to count its rows for the Status total, and the same
        ' query then runs again as a reader, so the source is read twice. With 500 rows,
        ' Status(500) is created and the count reaches 500 after the last row.
        adDN.Fill(dNames)

        recCount = dNames.Rows.Count

        status = New Status(recCount)

        If frmMain.radDb.Checked = True Then
            Dim dnRd As OleDb.OleDbDataReader
            ' ExecuteReader needs conSrc to be open at this point.
            dnRd = dNameCmdTarget.executeReader

            While dnRd.Read
                ' The count is incremented before ProcessBirth, so the status shows the position
                ' of the row being processed, from 1 up to recCount.
                status.incrementCount()
                ' One conversionLogs list is passed to every call, so entries can build up across
                ' rows.
                ProcessBirth(dnRd, destinationSqlConnection, status, conversionLogs)
            End While
            dnRd.Close()

        Else
            Dim dnRd As Odbc.OdbcDataReader
            dnRd = dNameCmdTarget.executeReader

            While dnRd.Read
                status.incrementCount()
                ProcessBirth(dnRd, destinationSqlConnection, status, conversionLogs)
            End While
            dnRd.Close()

        End If

        dNameCmd.Dispose()
        dNameCmdTarget.Dispose()

    End Sub

    ''' <summary>
    ''' Follows the same flow as ConvertAcclaimAlphaIndex, reading deathTable and passing rows to
    ''' ProcessDeath, but the loop also stops once frmMain.CheckBoxCancel is checked.
    ''' </summary>
    Sub ConvertDeath(ByVal sourceConnection As Object, ByVal sqlDestConnection As SqlConnection)

        Dim dNames As New DataTable
        Dim dNameCmd As New SqlCommand ' OdbcCommand OleDbCommand 
        Dim conversionLogs As New List(Of ConversionLog)
        Dim tblName As String = String.Empty
        Dim dNameCmdTarget As Object
        Dim adDN As Object

        Dim sSQL As String
        Dim status As Status
        Dim recCount As Integer

        If frmMain.radDb.Checked = True Then
            dNameCmdTarget = New OleDb.OleDbCommand
            adDN = New OleDb.OleDbDataAdapter
        Else
            dNameCmdTarget = New Odbc.OdbcCommand
            adDN = New Odbc.OdbcDataAdapter
        End If

        tblName = deathTable

        dNameCmdTarget.Connection = sourceConnection
        dNameCmd.Connection = sqlDestConnection

        recCount = 0

        sSQL = "SELECT * FROM " & tblName
        dNameCmdTarget.CommandText = sSQL
        adDN.SelectCommand = dNameCmdTarget
        adDN.Fill(dNames)

        recCount = dNames.Rows.Count

        status = New Status(recCount)

        If frmMain.radDb.Checked = True Then
            Dim dnRd As OleDb.OleDbDataReader
            dnRd = dNameCmdTarget.executeReader

            ' And evaluates both sides, so Read has already advanced when the cancel box is found
            ' checked, and that row is left unprocessed. A row already inside ProcessDeath
            ' finishes before the box is checked again.
            While dnRd.Read And frmMain.CheckBoxCancel.Checked = False
                status.incrementCount()
                ProcessDeath(dnRd, sqlDestConnection, status, conversionLogs)
            End While
            dnRd.Close()

        Else
            Dim dnRd As Odbc.OdbcDataReader
            dnRd = dNameCmdTarget.executeReader

            ' The ODBC branch follows the same cancel rule.
            While dnRd.Read And frmMain.CheckBoxCancel.Checked = False
                status.incrementCount()
                ProcessDeath(dnRd, sqlDestConnection, status, conversionLogs)
            End While
            dnRd.Close()

        End If


        dNameCmdTarget.Dispose()
        dNameCmd.Dispose()

    End Sub

End Module
