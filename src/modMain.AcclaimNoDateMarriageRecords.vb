' Converts one Acclaim marriage transaction item into a destination document and links it to a
' marriage license row, creating the license when none matches the license number. The document is
' created first, and only a positive document id leads on to the license step. An existing license
' gets the id in DocId or RecordedDocId, chosen by the document type id. Otherwise a
' MarriageLicensesValidator is filled from both readers, validated and stored, and the parties are
' converted against the new license id. Collected logs are then stamped with the document id,
' stored and cleared.
Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController
Imports ConversionReview

Partial Module modMain

    ''' <summary>
    ''' Both readers are typed as Object and read only through the GetDataField helpers. logsList is
    ''' shared with callees and emptied before returning, so callers should not expect entries to
    ''' remain.
    ''' </summary>
    Public Sub ProcessAcclaimNoDateMarriages(transactionItemDataReader As Object, marriageLicenseDataReader As Object, sLicenseNum As String, sqlDestConnection As SqlConnection, status As Status, logsList As List(Of ConversionLog), instrumentTranslationDict As Dictionary(Of Integer, String))
        Dim docId As Integer = 0
        Dim acclaimLog As New ConversionLog With {
            .ConversionSection = ConversionSections.AcclaimMarriageLic.ToString()
        }

        Try

            Dim sTransactionItemId As String = GetDataField(transactionItemDataReader, sTransactionItemIdField)
            Dim sDocType As String

            ' The license number is shown unless it starts with "ML" or "CU", in which case the
            ' transaction item id is shown instead.
            If Not sLicenseNum.StartsWith("ML") And Not sLicenseNum.StartsWith("CU") Then
                status.UpdateStatus("Converting Acclaim Marriage License: " & sLicenseNum, False)

            Else
                status.UpdateStatus("Converting Acclaim Marriage TransID: " & sTransactionItemId, False)
            End If

            ' A result of zero or less skips all license work and goes straight to flushing the
            ' logs.
            docId = CreateAcclaimNoDateMarriageDocument(transactionItemDataReader, sLicenseNum, sqlDestConnection, status, logsList, instrumentTranslationDict)

            If docId > 0 Then
                acclaimLog.DocNumber = sLicenseNum

                Dim DocTypeID As Integer = GetDataFieldAsInteger(transactionItemDataReader, "DocTypeId", logsList, acclaimLog)
                sDocType = GetDataField(transactionItemDataReader, "DocType")

                Dim sqlCmd As New SqlCommand
                sqlCmd.Connection = sqlDestConnection

                Dim sSql As String
                Dim parentLicenseId As Integer

                sSql = "select LicenseID from MarriageLicenses Where LicenseNumber = @LicenseNumber"

                sqlCmd.CommandText = sSql
                sqlCmd.Parameters.AddWithValue("@LicenseNumber", sLicenseNum)

                ' ExecuteScalar gives Nothing when no row matches. Appending an empty string turns
                ' that into "", and Val("") is 0, which sends control to the create-new-license
                ' branch.
                parentLicenseId = Val(sqlCmd.ExecuteScalar & String.Empty)

                If parentLicenseId > 0 Then
                    ' Type ids 132, 187 and 192 go to DocId, and 53, 184 and 191 go to
                    ' RecordedDocId. Any other type id leaves an existing license untouched.
                    If DocTypeID = 132 Or DocTypeID = 187 Or DocTypeID = 192 Then

                        sSql = "Update MarriageLicenses set DocId = " & docId & " Where LicenseID = " & parentLicenseId
                        sqlCmd.CommandText = sSql
                        sqlCmd.ExecuteNonQuery()
                    ElseIf DocTypeID = 53 Or DocTypeID = 184 Or DocTypeID = 191 Then
                        sSql = "Update MarriageLicenses set RecordedDocId = " & docId & " Where LicenseID = " & parentLicenseId
                        sqlCmd.CommandText = sSql
                        sqlCmd.ExecuteNonQuery()
                    End If
                Else
                    ' The same type id sets decide which document id the new license receives. For
                    ' other type ids, the license is still created, without either id.
                    Dim marriageLicenseValidator As New MarriageLicensesValidator

                    If DocTypeID = 132 Or DocTypeID = 187 Or DocTypeID = 192 Then
                        marriageLicenseValidator.setDocID(docId)
                    ElseIf DocTypeID = 53 Or DocTypeID = 184 Or DocTypeID = 191 Then
                        marriageLicenseValidator.setRecordedDocID(docId)
                    End If

                    marriageLicenseValidator.setLicenseNumber(sLicenseNum)

                    Dim recordedDate As Date = GetDataFieldAsDate(transactionItemDataReader, "CreateDate", logsList, acclaimLog)

                    marriageLicenseValidator.setRecordedDate(recordedDate, logsList, acclaimLog)

                    ' The record date is only a default here. The block below may replace it with
                    ' the effective or expiration date.
                    marriageLicenseValidator.setApplicationDate(recordedDate, logsList, acclaimLog)

                    marriageLicenseValidator.setMailToStreet(GetDataField(transactionItemDataReader, marriageMailtoStreetField), logsList, acclaimLog)

                    marriageLicenseValidator.setMailToCity(GetDataField(transactionItemDataReader, marriageMailToCityField), logsList, acclaimLog)

                    Dim mailtoState As String = GetDataField(transactionItemDataReader, marriageMailToStateField)
                    ' The state abbreviation is turned into a code through the destination
                    ' database before the validator receives it.
                    Dim stateCode As Integer = GetStateCodeFromAbbrev(sqlDestConnection, mailtoState)

                    marriageLicenseValidator.setMailToState(stateCode, sqlDestConnection, logsList, acclaimLog)

                    marriageLicenseValidator.setMailToZip(GetDataField(transactionItemDataReader, marriageMailToZipField), logsList, acclaimLog)

                    Dim translateMarriageType As String = GlobalMethods.GetCeremonyType(GetDataField(transactionItemDataReader, marriageTypeField))

                    marriageLicenseValidator.setMarriageType(translateMarriageType, logsList, acclaimLog)


                    marriageLicenseValidator.setMaritalStatus(GetDataField(transactionItemDataReader, marriageStatusField))

                    ' The precedence is effective date, then expiration date, then record date; an
                    ' unset Date compares equal to Nothing. For example, with no effective date
                    ' and an expiration date present, the expiration date is used. Any exception
                    ' here is swallowed, so the application date set earlier stands.
                    Try
                        Dim issuedDate As Date = GetDataFieldAsDate(marriageLicenseDataReader, marriageIssuedDateField, logsList, acclaimLog)
                        Dim effectiveDate As Date = GetDataFieldAsDate(marriageLicenseDataReader, marriageEffectiveDateField, logsList, acclaimLog)
                        Dim expirationDate As Date = GetDataFieldAsDate(marriageLicenseDataReader, marriageExpireDateField, logsList, acclaimLog)
                        If effectiveDate <> Nothing Then
                            marriageLicenseValidator.setApplicationDate(effectiveDate, logsList, acclaimLog)
                        ElseIf expirationDate <> Nothing Then
                            marriageLicenseValidator.setApplicationDate(expirationDate, logsList, acclaimLog)
                        Else
                            marriageLicenseValidator.setApplicationDate(recordedDate, logsList, acclaimLog)
                        End If
                    Catch ex As Exception

                    End Try


                    Dim newMarriageLicense As New Domain.MarriageLicense

                    ' Validate returns the license to store, replacing the empty instance created
                    ' on the line above.
                    newMarriageLicense = marriageLicenseValidator.Validate()

                    DataController.MarriageLicense.StoreLicense(newMarriageLicense)

                    ' This runs directly after StoreLicense, and its result is the license id
                    ' handed to the party conversion.
                    Dim newLicenseId As Integer = GetNewRecordID(sqlDestConnection, "MarriageLicenses")

                    ProcessMarriagePartiesFromMainData(marriageLicenseDataReader, transactionItemDataReader, sqlDestConnection, docId, sLicenseNum, acclaimLog, logsList, newLicenseId)

                End If
                sqlCmd.Dispose()
            End If
        Catch ex As Exception

            ' Exceptions are recorded in the log list rather than rethrown, so the flush below
            ' still runs.
            Dim exceptionLog As New ConversionLog With {
                .DocID = docId,
                .DocNumber = sLicenseNum,
                .OriginalValue = String.Empty,
                .NewValue = String.Empty,
                .Exception = ex.Message,
                .InnerException = String.Empty,
                .Comment = "Exception occurred writing marriage license record",
                .ConversionSection = ConversionSections.AcclaimMarriageLic.ToString(),
                .Type = EventType.Exception.ToString()
            }

            logsList.Add(exceptionLog)

        End Try

        If logsList.Any Then

            ' Every entry in the list gets this call's docId, whoever added it. That docId is 0 if
            ' document creation failed or never returned.
            For Each log In logsList
                log.DocID = docId
            Next

            'write logs to the database
            ConversionLogProvider.StoreConversionLogs(logsList)
            ' Clearing the list keeps the next record's call from storing these entries a second
            ' time.
            logsList.Clear()
        End If

    End Sub

End Module
