Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionStorage.DataController.MarriageLicense
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController
Partial Module modMain


    ''' <summary>
    ''' Converts one Acclaim marriage license: reads the transaction item and license readers,
    ''' validates and stores the license and its parties, then writes every log collected for the
    ''' record. Any exception is logged instead of rethrown, so one bad record does not stop the
    ''' caller.
    ''' </summary>
    Public Sub ProcessAcclaimMarriageLicense(marriageLicenseDataReader As Object, transItemDataReader As Object, sqlDestConnection As SqlConnection,
                                    status As Status, logsList As List(Of ConversionLog))


        Dim docID As Integer
        Dim ceremonyType As String
        Dim docNumber As String

        Dim lawFirmID As Integer
        Dim validator As New MarriageLicensesValidator()
        Dim validatedMarriageLicense As ConversionStorage.Domain.MarriageLicense
        ' Starts at 0 so the catch block and the final log stamping still have an ID if the lookup
        ' throws.
        docID = 0
        Dim acclaimRecID As String
        Dim instrumentNumber As String
        Dim importedLicense As ConversionLog
        Dim newParty As ConversionLog
        Dim issuedDate As Date
        Dim effectiveDate, expirationDate As Date
        Dim stateID As Integer
        Dim state As String

        Dim log As New ConversionLog

        log.ConversionSection = ConversionSections.AcclaimMarriageLic.ToString
        ' Both names point to the same object until the catch block assigns log a new one, so
        ' entries tied to importedLicense are unaffected.
        importedLicense = log

        docNumber = String.Empty
        Dim newRecID As Integer? = Nothing

        Try
            lawFirmID = GetDepartmentID(sqlDestConnection, MARRIAGE_LICENSE_DEPT_NAME)

            'Instrument Number 
            acclaimRecID = GetDataField(transItemDataReader, sTransactionItemIdField)

            instrumentNumber = acclaimRecID
            docID = GetKeyId(sqlDestConnection, instrumentNumber)

            docNumber = GetDocNumber(sqlDestConnection, docID)

            If docNumber <> "" Then 'document was found in foreclosures with this id
                status.UpdateStatus("Converting Acclaim Marriage License: " & docNumber, False)
            Else
                status.UpdateStatus("Converting Acclaim Marriage TransID: " & acclaimRecID, False)
            End If
            ' Nothing is validated or stored unless a destination document exists; the status
            ' message above is still shown.
            If docID > 0 Then
                docNumber = Cleaner.cleanText(docNumber, logsList, importedLicense)
                importedLicense.DocNumber = docNumber
                'RECORDED DOC ID
                validator.setRecordedDocID(docID)
                ' LICENSE NUMBER
                validator.setLicenseNumber(docNumber)
                ' INSTRUMENT DATE
                Dim recordDate As DateTime = GetDataFieldAsDate(transItemDataReader, recordDateField, logsList, importedLicense)
                validator.setRecordedDate(recordDate, logsList, importedLicense)
                'MARRIAGE DATE
                validator.setMarriageDate(GetDataFieldAsDate(transItemDataReader, marriageDateField, logsList, importedLicense), DEFAULT_DATE, logsList, importedLicense)
                'APPLICATION/ISSUED DATE
                issuedDate = GetDataFieldAsDate(marriageLicenseDataReader, marriageIssuedDateField, logsList, importedLicense)
                effectiveDate = GetDataFieldAsDate(marriageLicenseDataReader, marriageEffectiveDateField, logsList, importedLicense)
                expirationDate = GetDataFieldAsDate(marriageLicenseDataReader, marriageExpireDateField, logsList, importedLicense)
                If effectiveDate <> Nothing Then
                    validator.setApplicationDate(effectiveDate, logsList, importedLicense)
                Else
                    If expirationDate <> Nothing Then
                        validator.setApplicationDate(expirationDate, logsList, importedLicense)
                    Else
                        validator.setApplicationDate(recordDate, logsList, importedLicense)
                    End If

                End If
                ' MAIL To street
                validator.setMailToStreet(GetDataField(transItemDataReader, marriageMailtoStreetField), logsList, importedLicense)
                ' MAIL To city
                validator.setMailToCity(GetDataField(transItemDataReader, marriageMailToCityField), logsList, importedLicense)
                'MAIL TO STATE
                state = GetDataField(transItemDataReader, marriageMailToStateField)
                ' The validator takes the destination state ID, not the source abbreviation.
                stateID = GetStateCodeFromAbbrev(sqlDestConnection, state)
                validator.setMailToState(stateID, sqlDestConnection, logsList, importedLicense)
                'MAIL TO zip
                validator.setMailToZip(GetDataField(transItemDataReader, marriageMailToZipField), logsList, importedLicense)
                'MARRIAGE TYPE
                ceremonyType = GetCeremonyType(GetDataField(transItemDataReader, marriageTypeField))
                validator.setMarriageType(ceremonyType, logsList, importedLicense)
                '''// MARRIED/NOT MARRIED
                validator.setMaritalStatus(GetDataField(transItemDataReader, marriageStatusField), Nothing, Nothing)

                validatedMarriageLicense = New ConversionStorage.Domain.MarriageLicense
                validatedMarriageLicense = validator.Validate()
                ' insert main record in Acclaim Marriage Table
                StoreLicense(validatedMarriageLicense)

                ' Must follow StoreLicense so the parties are linked to the license just inserted.
                newRecID = GetNewRecordID(sqlDestConnection, "MarriageLicenses")

                ProcessMarriagePartiesFromMainData(marriageLicenseDataReader, transItemDataReader, sqlDestConnection,
                                                     docID, docNumber, importedLicense, logsList, newRecID)

            End If

        Catch ex As Exception
            ' A separate entry so the exception is recorded apart from the license's own entry.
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
            newParty = log
            logsList.Add(newParty)

        End Try
        ' Every log gathered for this record gets the final docID, which is 0 if no document was
        ' found. The list is cleared so the next record's logs start empty.
        If logsList.Any Then
            For Each logItem In logsList
                logItem.DocID = docID
            Next
            ConversionLogProvider.StoreConversionLogs(logsList)
            logsList.Clear()
        End If

    End Sub

End Module
