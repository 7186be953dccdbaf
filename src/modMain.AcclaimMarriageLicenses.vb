' Converts one Acclaim marriage license. It finds the destination document from the transaction
' item's record ID, feeds fields from both readers into a MarriageLicensesValidator, and stores
' the validated license. It then passes the new record ID on to party processing. Any exception
' becomes a single exception log entry instead of propagating. At the end, the entries gathered in
' the caller's logsList are stamped with the document ID, stored and cleared.
Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionStorage.DataController.MarriageLicense
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController
Partial Module modMain


    Public Sub ProcessAcclaimMarriageLicense(marriageLicenseDataReader As Object, transItemDataReader As Object, sqlDestConnection As SqlConnection,
                                    status As Status, logsList As List(Of ConversionLog))


        Dim docID As Integer
        Dim ceremonyType As String
        Dim docNumber As String

        Dim marriageLicenseDeptID As Integer
        Dim validator As New MarriageLicensesValidator()
        Dim validatedMarriageLicense As ConversionStorage.Domain.MarriageLicense
        ' Set before the Try so that the catch block and the final log stamping have a value even
        ' if the lookup throws.
        docID = 0
        Dim acclaimRecID As String
        Dim licenseLog As ConversionLog
        Dim issuedDate As Date
        Dim effectiveDate, expirationDate As Date
        Dim stateID As Integer
        Dim state As String

        Dim log As New ConversionLog

        log.ConversionSection = ConversionSections.AcclaimMarriageLic.ToString
        ' Both names point to the same object until the catch block assigns log a new one, so
        ' entries tied to licenseLog are unaffected.
        licenseLog = log

        ' Starts empty so the exception log and the status message still have a value when the
        ' lookup fails early.
        docNumber = String.Empty
        Dim newRecID As Integer? = Nothing

        Try
            marriageLicenseDeptID = GetDepartmentID(sqlDestConnection, MARRIAGE_LICENSE_DEPT_NAME)

            'Instrument Number 
            acclaimRecID = GetDataField(transItemDataReader, sTransactionItemIdField)

            docID = GetKeyId(sqlDestConnection, acclaimRecID)

            docNumber = GetDocNumber(sqlDestConnection, docID)

            ' The status shows the document number when one was found and falls back to the raw
            ' transaction ID otherwise. An empty number with an ID such as "12345" reports
            ' "TransID: 12345".
            If docNumber <> "" Then 'document was found in foreclosures with this id
                status.UpdateStatus("Converting Acclaim Marriage License: " & docNumber, False)
            Else
                status.UpdateStatus("Converting Acclaim Marriage TransID: " & acclaimRecID, False)
            End If
            ' Only a positive document ID leads to conversion. Otherwise only the status update
            ' runs and any pending logs are flushed below.
            If docID > 0 Then
                docNumber = Cleaner.cleanText(docNumber, logsList, licenseLog)
                licenseLog.DocNumber = docNumber
                'RECORDED DOC ID
                validator.setRecordedDocID(docID)
                ' LICENSE NUMBER
                validator.setLicenseNumber(docNumber)
                ' INSTRUMENT DATE
                Dim recordDate As DateTime = GetDataFieldAsDate(transItemDataReader, recordDateField, logsList, licenseLog)
                validator.setRecordedDate(recordDate, logsList, licenseLog)
                'MARRIAGE DATE
                validator.setMarriageDate(GetDataFieldAsDate(transItemDataReader, marriageDateField, logsList, licenseLog), DEFAULT_DATE, logsList, licenseLog)
                'APPLICATION/ISSUED DATE
                issuedDate = GetDataFieldAsDate(marriageLicenseDataReader, marriageIssuedDateField, logsList, licenseLog)
                effectiveDate = GetDataFieldAsDate(marriageLicenseDataReader, marriageEffectiveDateField, logsList, licenseLog)
                expirationDate = GetDataFieldAsDate(marriageLicenseDataReader, marriageExpireDateField, logsList, licenseLog)
                ' Comparing a Date to Nothing tests for the default Date value. The application
                ' date takes the effective date first, then the expiration date, then the record
                ' date. For example, an unset effective date with a set expiration date uses the
                ' expiration date.
                If effectiveDate <> Nothing Then
                    validator.setApplicationDate(effectiveDate, logsList, licenseLog)
                Else
                    If expirationDate <> Nothing Then
                        validator.setApplicationDate(expirationDate, logsList, licenseLog)
                    Else
                        validator.setApplicationDate(recordDate, logsList, licenseLog)
                    End If

                End If
                ' MAIL To street
                validator.setMailToStreet(GetDataField(transItemDataReader, marriageMailtoStreetField), logsList, licenseLog)
                ' MAIL To city
                validator.setMailToCity(GetDataField(transItemDataReader, marriageMailToCityField), logsList, licenseLog)
                'MAIL TO STATE
                state = GetDataField(transItemDataReader, marriageMailToStateField)
                ' The mail-to state arrives as an abbreviation and is turned into an ID through
                ' the destination connection before it reaches the validator.
                stateID = GetStateCodeFromAbbrev(sqlDestConnection, state)
                validator.setMailToState(stateID, sqlDestConnection, logsList, licenseLog)
                'MAIL TO zip
                validator.setMailToZip(GetDataField(transItemDataReader, marriageMailToZipField), logsList, licenseLog)
                'MARRIAGE TYPE
                ceremonyType = GetCeremonyType(GetDataField(transItemDataReader, marriageTypeField))
                validator.setMarriageType(ceremonyType, logsList, licenseLog)
                '''// MARRIED/NOT MARRIED
                validator.setMaritalStatus(GetDataField(transItemDataReader, marriageStatusField), Nothing, Nothing)

                validatedMarriageLicense = New ConversionStorage.Domain.MarriageLicense
                ' Validate is called only after every setter above, so the returned license
                ' carries all the fields set in this block. The instance created on the previous
                ' line is replaced by this result.
                validatedMarriageLicense = validator.Validate()
                ' insert main record in Acclaim Marriage Table
                StoreLicense(validatedMarriageLicense)

                ' The ID is read right after StoreLicense. It is passed with docID and docNumber
                ' so the parties can be written against this license.
                newRecID = GetNewRecordID(sqlDestConnection, "MarriageLicenses")

                ProcessMarriagePartiesFromMainData(marriageLicenseDataReader, transItemDataReader, sqlDestConnection,
                                                     docID, docNumber, licenseLog, logsList, newRecID)

            End If

        Catch ex As Exception
            ' A fresh log keeps the exception entry separate from licenseLog. It records how far
            ' the lookup got. For example, if GetKeyId throws, DocID stays 0 and DocNumber stays
            ' empty.
            log = New ConversionLog
            log.DocID = docID
            log.DocNumber = docNumber
            log.OriginalValue = String.Empty
            log.NewValue = String.Empty
            log.Exception = ex.Message
            log.InnerException = String.Empty
            log.Comment = "Exception occurred writing marriage license record"
            log.ConversionSection = ConversionSections.AcclaimMarriageLic.ToString
            log.Type = EventType.Exception.ToString
            logsList.Add(log)

        End Try
        ' Every entry, including earlier ones, gets this call's docID before the batch is stored.
        ' Clearing the list lets the next license start with an empty list.
        If logsList.Any Then
            For Each logItem In logsList
                logItem.DocID = docID
            Next
            ConversionLogProvider.StoreConversionLogs(logsList)
            logsList.Clear()
        End If

    End Sub

End Module
