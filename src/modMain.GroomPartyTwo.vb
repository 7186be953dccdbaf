Partial Module modMain

    ''' <summary>
    ''' Reads partner-two fields from two readers, passes each through a MarriagePartiesValidator,
    ''' stores the validated party, then builds and stores father and mother records keyed to the
    ''' new party's ID. Setters receive logsList and logTemplate so they can append entries, and
    ''' logsList is shared with the caller and in this method is only added to. iDocID and
    ''' docNumToLog are used only for the exception entries of the handlers below.
    ''' </summary>
    Public Sub processGroomPartyTwoData(ByVal marriageLicenseDataReader As Object, ByVal transItemDataReader As Object, ByVal sqlDestConnection As SqlClient.SqlConnection, ByVal iDocID As Integer, ByVal docNumToLog As String, ByVal logTemplate As ConversionStorage.Domain.ConversionLog, ByVal logsList As List(Of ConversionStorage.Domain.ConversionLog), ByVal licenseId As Integer?)
        ' Collects both parent records so they are stored in a single call after each has been
        ' validated.
        Dim newMarriagePartyParentsList As New List(Of ConversionStorage.Domain.MarriagePartyParent)

        Try
            'Initialize and set common data for Party and PartyParent
            Dim mpValidator As New MarriagePartiesValidator
            ' licenseId may be Nothing and is handed on as it is.
            mpValidator.setLicenseID(licenseId)
            mpValidator.setType(MarriagePartiesValidator.Type.Groom)

            ' Proof-of-age data comes from transItemDataReader, unlike the party fields below,
            ' which all come from marriageLicenseDataReader.
            Dim proofStr As String = GetDataField(transItemDataReader, marriageParty2ProofIDField)
            ' The raw proof text is mapped to an ID by GetProofID before the validator sees it.
            Dim proofID As Integer = GetProofID(proofStr)
            mpValidator.setProofTypeID(proofID, logsList, logTemplate)

            Dim proofAddtlStr As String = GetDataField(transItemDataReader, marriageParty2ProofAgeField)
            ' The additional proof-of-age text is preferred as the description; when it is Nothing
            ' or empty, the same raw proof text used for the ID is stored instead.
            If Not String.IsNullOrEmpty(proofAddtlStr) Then
                mpValidator.setProofDescription(proofAddtlStr, logsList, logTemplate)
            Else
                mpValidator.setProofDescription(proofStr, logsList, logTemplate)
            End If

            ' Any exception from a setter in this block is caught and logged, so the setters
            ' after it are skipped and Validate below runs with whatever fields were already set.
            Try
                'Party setters
                mpValidator.setFirstName(GetDataField(marriageLicenseDataReader, marriageParty2FirstNameField), logsList, logTemplate)
                mpValidator.setMiddleName(GetDataField(marriageLicenseDataReader, marriageParty2MiddleNameField), logsList, logTemplate)
                mpValidator.setLastName(GetDataField(marriageLicenseDataReader, marriageParty2LastNameField), logsList, logTemplate)
                mpValidator.setSuffix(GetDataField(marriageLicenseDataReader, marriageParty2SuffixNameField), logsList, logTemplate)
                mpValidator.setAltFirstName(GetDataField(marriageLicenseDataReader, marriageParty2AltFirstNameField), logsList, logTemplate)
                mpValidator.setAltMiddleName(GetDataField(marriageLicenseDataReader, marriageParty2AltMiddleNameField), logsList, logTemplate)
                mpValidator.setAltLastName(GetDataField(marriageLicenseDataReader, marriageParty2AltLastNameField), logsList, logTemplate)
                mpValidator.setBirthName(GetDataField(marriageLicenseDataReader, marriageParty2BirthNameField), logsList, logTemplate)
                mpValidator.setMaidenName(GetDataField(marriageLicenseDataReader, marriageParty2MaidenNameField), logsList, logTemplate)
                mpValidator.setBirthplace(GetDataField(marriageLicenseDataReader, marriageParty2BirthplaceCityField), logsList, logTemplate)
                mpValidator.setStreet(GetDataField(marriageLicenseDataReader, marriageParty2StreetField), logsList, logTemplate)
                mpValidator.setCity(GetDataField(marriageLicenseDataReader, marriageParty2CityField), logsList, logTemplate)
                mpValidator.setZip(GetDataField(marriageLicenseDataReader, marriageParty2ZipField), logsList, logTemplate)
                mpValidator.setResidenceCounty(GetDataField(marriageLicenseDataReader, marriageParty2ResidenceCountyField), logsList, logTemplate)
                mpValidator.setPrevMarriageLocation(GetDataField(marriageLicenseDataReader, marriageParty2PrevMarriageLocationField), logsList, logTemplate)

                mpValidator.setApproximateEndDate(GetDataField(marriageLicenseDataReader, marriageParty2ApproximateEndDateField), logsList, logTemplate)
                mpValidator.setFelonyLocation(GetDataField(marriageLicenseDataReader, MarriageParty2FelonyLocationField), logsList, logTemplate)
                ' A proof description on the license row replaces the one set above only when it is
                ' not empty.
                If GetDataField(marriageLicenseDataReader, marriageParty2ProofDescriptionField) <> "" Then mpValidator.setProofDescription(GetDataField(marriageLicenseDataReader, marriageParty2ProofDescriptionField), logsList, logTemplate)

                Dim stateStr As String = GetDataField(marriageLicenseDataReader, marriageParty2StateField)
                ' The state abbreviation is looked up against the destination database to get its
                ' ID, and setState also receives the connection.
                Dim stateID As Integer = GetStateCodeFromAbbrev(sqlDestConnection, stateStr)
                mpValidator.setState(stateID, sqlDestConnection, logsList, logTemplate)

                Dim maritalStatusStr As String = GetDataField(marriageLicenseDataReader, marriageParty2MaritalStatusField)
                ' The marital-status text is turned into an end-reason ID; setEndReasonID takes no
                ' log arguments, so this step adds no log entries.
                Dim maritalEndID As Integer = GetMarriageEndID(maritalStatusStr)
                mpValidator.setEndReasonID(maritalEndID)

                mpValidator.setPreviousPartner(GetDataField(marriageLicenseDataReader, marriageParty2PreviousPartnerField), logsList, logTemplate)

                Dim pobStr As String = GetDataField(marriageLicenseDataReader, marriageParty2POBStateField)
                ' The birthplace state uses the same abbreviation lookup as the residence state.
                Dim pobID As Integer = GetStateCodeFromAbbrev(sqlDestConnection, pobStr)
                mpValidator.setPOB(pobID, logsList, logTemplate)

                mpValidator.setGender(GetDataField(marriageLicenseDataReader, marriageParty2GenderField), logsList, logTemplate)

                mpValidator.setCourtType(GetDataField(marriageLicenseDataReader, MarriageParty2CourtTypeField), logsList, logTemplate)

                ' The integer, date and boolean readers take the log list themselves, so
                ' conversion problems are logged when the field is read rather than in the setter.
                mpValidator.setMarriageCount(GetDataFieldAsInteger(marriageLicenseDataReader, marriageParty2MarriageCountField, logsList, logTemplate))
                mpValidator.setCollege(GetDataFieldAsInteger(marriageLicenseDataReader, marriageParty2CollegeField, logsList, logTemplate))
                mpValidator.setEducation(GetDataFieldAsInteger(marriageLicenseDataReader, marriageParty2EducationField, logsList, logTemplate))
                mpValidator.setDOB(GetDataFieldAsDate(marriageLicenseDataReader, marriageParty2DOBField, logsList, logTemplate))
                mpValidator.setDateEnded(GetDataFieldAsDate(marriageLicenseDataReader, marriageParty2DateEndedField, logsList, logTemplate))
                mpValidator.setHasFelonyConviction(GetDataFieldAsBoolean(marriageLicenseDataReader, MarriageParty2HasFelonyConvictionField, logsList, logTemplate))
                mpValidator.setIsFirstMarriage(GetDataFieldAsBoolean(marriageLicenseDataReader, marriageParty2MarriageCountField, logsList, logTemplate), logsList, logTemplate)

            Catch ex As Exception
                logsList.Add(New ConversionStorage.Domain.ConversionLog With {.DocID = iDocID, .DocNumber = docNumToLog, .OriginalValue = String.Empty,
                    .NewValue = String.Empty, .Exception = ex.Message, .InnerException = String.Empty,
                    .Comment = "Exception occurred reading marriage groom/party two fields",
                    .ConversionSection = ConversionSections.MarriageParties.ToString, .Type = EventType.Exception.ToString})
            End Try

            Dim marriageParty As New ConversionStorage.Domain.MarriageParty
            ' Validate builds the party from the values set above, and its result replaces the New
            ' instance created on the line before.
            marriageParty = mpValidator.Validate()

            Dim newPartyID As Integer = 0
            ConversionStorage.DataController.MarriageParty.StoreMarriageParty(marriageParty)
            ' The new party's ID is read from the MarriageParties table after the store, so this
            ' call must stay after StoreMarriageParty; both parents are linked through it. If it
            ' throws, control goes to the outer handler and no parents are written.
            newPartyID = GetNewRecordID(sqlDestConnection, "MarriageParties")

            ' Parent errors are caught and logged here, so a failure with either parent does not
            ' reach the outer handler, and the party already stored stays in place.
            Try
                'Parent Father
                Dim fatherValidator As New MarriagePartyParentsValidator
                fatherValidator.setPartyID(newPartyID)
                fatherValidator.setType(MarriagePartyParentsValidator.Type.Father)

                fatherValidator.setFullName(GetDataField(marriageLicenseDataReader, marriageParty2FatherFullNameField), logsList, logTemplate)
                fatherValidator.setLocation(GetDataField(marriageLicenseDataReader, marriageParty2FatherPOBField), logsList, logTemplate)

                Dim father As New ConversionStorage.Domain.MarriagePartyParent
                father = fatherValidator.Validate()
                ' The father is only added to the list here; nothing is written until both parents
                ' have been validated.
                newMarriagePartyParentsList.Add(father)

                'Parent Mother
                Dim motherValidator As New MarriagePartyParentsValidator
                motherValidator.setPartyID(newPartyID)
                motherValidator.setType(MarriagePartyParentsValidator.Type.Mother)

                motherValidator.setFullName(GetDataField(marriageLicenseDataReader, marriageParty2MotherFullNameField), logsList, logTemplate)
                motherValidator.setLocation(GetDataField(marriageLicenseDataReader, marriageParty2MotherPOBField), logsList, logTemplate)

                Dim mother As New ConversionStorage.Domain.MarriagePartyParent
                mother = motherValidator.Validate()
                newMarriagePartyParentsList.Add(mother)

                ' Both parents go to storage in one call, so if the mother's validation throws,
                ' the father is not stored either.
                If newMarriagePartyParentsList.Any Then ConversionStorage.DataController.MarriagePartyParent.StoreMarriagePartyParents(newMarriagePartyParentsList)
            Catch ex As Exception
                logsList.Add(New ConversionStorage.Domain.ConversionLog With {.DocID = iDocID, .DocNumber = docNumToLog, .OriginalValue = String.Empty,
                    .NewValue = String.Empty, .Exception = ex.Message, .InnerException = String.Empty,
                    .Comment = "Exception occurred writing marriage groom/party two parents",
                    .ConversionSection = ConversionSections.MarriageParties.ToString, .Type = EventType.Exception.ToString})
            End Try
        Catch ex As Exception
            ' Reached for exceptions outside the inner blocks: proof setup, party validation,
            ' party storage or the ID lookup. A fresh log entry is built rather than copied from
            ' logTemplate, with the document ID and number filled in and empty original and new
            ' values.
            Dim msgLog As New ConversionStorage.Domain.ConversionLog
            msgLog.DocID = iDocID
            msgLog.DocNumber = docNumToLog
            msgLog.OriginalValue = String.Empty
            msgLog.NewValue = String.Empty
            msgLog.Exception = ex.Message
            msgLog.InnerException = String.Empty
            msgLog.Comment = "Exception occurred writing marriage groom/party two record"
            ' Section and type are stored as enum names through ToString.
            msgLog.ConversionSection = ConversionSections.MarriageParties.ToString
            msgLog.Type = EventType.Exception.ToString
            logsList.Add(msgLog)
        End Try
    End Sub

End Module
