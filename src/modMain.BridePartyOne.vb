Imports System.Data.SqlClient
Imports ConversionStorage.DataController

Partial Module modMain

	''' <summary>
	''' Reads one party's fields from the two readers and passes them through
	''' MarriagePartiesValidator, then stores the resulting MarriageParty. It then builds a father
	''' record and a mother record linked to the new party ID and stores them. logsList is shared
	''' with the caller and receives entries from the setters as well as an exception entry from any
	''' of the handlers below. iDocID and docNumToLog are used only for those exception entries.
	''' </summary>
	Public Sub processBridePartyOneData(ByVal marriageLicenseDataReader As Object,
										ByVal transItemDataReader As Object,
										ByVal sqlDestConnection As SqlConnection,
										ByVal iDocID As Integer,
										ByVal docNumToLog As String,
										ByVal logTemplate As ConversionStorage.Domain.ConversionLog,
										ByVal logsList As List(Of ConversionStorage.Domain.ConversionLog),
										ByVal licenseId As Integer?)
		'ensure that exceptions during processing this record so that it doesn't stop the whole process, but rather creates a log item, and continues to process any remaining records
		Dim validatedParty As ConversionStorage.Domain.MarriageParty
		Dim marriagePartiesID As Integer
		Dim partyValidator As MarriagePartiesValidator
		Dim strMarriagePartyProofID As String
		Dim intMarriagePartyProofID As Integer
		Dim strMarriagePartyProofAge As String
		Dim intPartyState As Integer
		Dim marriagePartyState As String
		Dim strMarriageEndStatus As String
		Dim intMarriageEndStatus As Integer
		' Collects the father and mother records so that one StoreMarriagePartyParents call writes
		' both.
		Dim marriageParentsList As New List(Of ConversionStorage.Domain.MarriagePartyParent)
		Dim parent As ConversionStorage.Domain.MarriagePartyParent
		Dim parentValidator As MarriagePartyParentsValidator

		Try
			partyValidator = New MarriagePartiesValidator()
			' licenseId is nullable and is passed to the validator as is, with no check here.
			partyValidator.setLicenseID(licenseId)
			partyValidator.setType(MarriagePartiesValidator.Type.Bride)

			' The proof field comes from transItemDataReader, while every name, address and
			' history field below comes from marriageLicenseDataReader.
			strMarriagePartyProofID = GetDataField(transItemDataReader, marriagePartyProofIDField)
			intMarriagePartyProofID = GetProofID(strMarriagePartyProofID)
			partyValidator.setProofTypeID(intMarriagePartyProofID, logsList, logTemplate)

			strMarriagePartyProofAge = GetDataField(transItemDataReader, marriagePartyProofAgeField)
			' When the proof-of-age text is null or empty, the raw proof-ID string read above
			' becomes the description, so a description is set in both branches.
			If Not String.IsNullOrEmpty(strMarriagePartyProofAge) Then
				partyValidator.setProofDescription(strMarriagePartyProofAge, logsList, logTemplate)
			Else
				partyValidator.setProofDescription(strMarriagePartyProofID, logsList, logTemplate)
			End If

			' If any setter here throws, the exception is logged, every setter after it is skipped and
			' the validator keeps only the values set so far. Control then goes on to Validate and the
			' store below.
			Try
				partyValidator.setFirstName(GetDataField(
					marriageLicenseDataReader, marriagePartyFirstNameField), logsList, logTemplate)
				partyValidator.setMiddleName(GetDataField(
					marriageLicenseDataReader, marriagePartyMiddleNameField), logsList, logTemplate)
				partyValidator.setLastName(GetDataField(
					marriageLicenseDataReader, marriagePartyLastNameField), logsList, logTemplate)
				partyValidator.setSuffix(GetDataField(
					marriageLicenseDataReader, marriagePartySuffixNameField), logsList, logTemplate)
				partyValidator.setAltFirstName(GetDataField(
					marriageLicenseDataReader, marriagePartyAltFirstNameField), logsList, logTemplate)
				partyValidator.setAltMiddleName(GetDataField(
					marriageLicenseDataReader, marriagePartyAltMiddleNameField), logsList, logTemplate)
				partyValidator.setAltLastName(GetDataField(
					marriageLicenseDataReader, marriagePartyAltLastNameField), logsList, logTemplate)
				partyValidator.setBirthName(GetDataField(
					marriageLicenseDataReader, marriagePartyBirthNameField), logsList, logTemplate)
				partyValidator.setMaidenName(GetDataField(
					marriageLicenseDataReader, marriagePartyMaidenNameField), logsList, logTemplate)

				partyValidator.setBirthplace(GetDataField(
					marriageLicenseDataReader, marriagePartyBirthplaceCityField), logsList, logTemplate)


				partyValidator.setStreet(GetDataField(marriageLicenseDataReader, marriagePartyStreetField), logsList, logTemplate)
				partyValidator.setCity(GetDataField(marriageLicenseDataReader, marriagePartyCityField), logsList, logTemplate)
				partyValidator.setZip(GetDataField(marriageLicenseDataReader, marriagePartyZipField), logsList, logTemplate)
				partyValidator.setResidenceCounty(GetDataField(
					marriageLicenseDataReader, marriagePartyResidenceCountyField), logsList, logTemplate)
				partyValidator.setPrevMarriageLocation(GetDataField(
					marriageLicenseDataReader, marriagePartyPrevMarriageLocationField), logsList, logTemplate)
				partyValidator.setApproximateEndDate(GetDataField(
					marriageLicenseDataReader, marriagePartyApproximateEndDateField), logsList, logTemplate)
				partyValidator.setFelonyLocation(GetDataField(
					marriageLicenseDataReader, marriagePartyFelonyLocationField), logsList, logTemplate)

				' The state arrives as an abbreviation and is turned into a code by a lookup on
				' the destination connection before it reaches the validator.
				marriagePartyState = GetDataField(marriageLicenseDataReader, marriagePartyStateField)
				intPartyState = GetStateCodeFromAbbrev(sqlDestConnection, marriagePartyState)
				partyValidator.setState(intPartyState, sqlDestConnection, logsList, logTemplate)

				strMarriageEndStatus = GetDataField(marriageLicenseDataReader, marriagePartyMaritalStatusField)
				' setEndReasonID takes no log list, so GetMarriageEndID maps the marital status
				' text to an ID beforehand.
				intMarriageEndStatus = GetMarriageEndID(strMarriageEndStatus)
				partyValidator.setEndReasonID(intMarriageEndStatus)

				partyValidator.setPreviousPartner(GetDataField(
					marriageLicenseDataReader, marriagePartyPreviousPartnerField), logsList, logTemplate)

				' marriagePartyState and intPartyState are reused here for the place-of-birth
				' state, overwriting the residence values that were already passed to setState
				' above.
				marriagePartyState = GetDataField(marriageLicenseDataReader, marriagePartyPOBStateField)
				intPartyState = GetStateCodeFromAbbrev(sqlDestConnection, marriagePartyState)
				partyValidator.setPOB(intPartyState, logsList, logTemplate)

				partyValidator.setGender(GetDataField(
					marriageLicenseDataReader, marriagePartyGenderField), logsList, logTemplate)
				partyValidator.setCourtType(GetDataField(
					marriageLicenseDataReader, marriagePartyCourtTypeField), logsList, logTemplate)

				' Unlike GetDataField, these typed readers also take logsList and logTemplate, and
				' the setters receive the already converted value.
				partyValidator.setMarriageCount(GetDataFieldAsInteger(marriageLicenseDataReader, marriagePartyMarriageCountField, logsList, logTemplate))
				partyValidator.setCollege(GetDataFieldAsInteger(marriageLicenseDataReader, marriagePartyCollegeField, logsList, logTemplate))
				partyValidator.setEducation(GetDataFieldAsInteger(marriageLicenseDataReader, marriagePartyEducationField, logsList, logTemplate))

				' Both dates go through GetDataFieldAsDate, so setDOB and setDateEnded receive its
				' result rather than the raw field text.
				partyValidator.setDOB(GetDataFieldAsDate(marriageLicenseDataReader, marriagePartyDOBField, logsList, logTemplate))
				partyValidator.setDateEnded(GetDataFieldAsDate(marriageLicenseDataReader, marriagePartyDateEndedField, logsList, logTemplate))

				partyValidator.setHasFelonyConviction(GetDataFieldAsBoolean(marriageLicenseDataReader, marriagePartyHasFelonyConvictionField, logsList, logTemplate))
				partyValidator.setIsFirstMarriage(GetDataFieldAsBoolean(marriageLicenseDataReader, marriagePartyMarriageCountField, logsList, logTemplate), logsList, logTemplate)

			Catch ex As Exception
				logsList.Add(New ConversionStorage.Domain.ConversionLog With {.DocID = iDocID, .DocNumber = docNumToLog, .OriginalValue = String.Empty,
					.NewValue = String.Empty, .Exception = ex.Message, .InnerException = String.Empty,
					.Comment = "Exception occurred reading marriage bride/party one fields",
					.ConversionSection = ConversionSections.MarriageParties.ToString(), .Type = EventType.Exception.ToString()})
			End Try

			'validate all data from above was set into the properties correctly
			validatedParty = New ConversionStorage.Domain.MarriageParty()
			' The object that Validate returns is the one handed to StoreMarriageParty.
			validatedParty = partyValidator.Validate()

			marriagePartiesID = 0
			'write into the database
			MarriageParty.StoreMarriageParty(validatedParty)
			' The party ID is read back only after StoreMarriageParty has written the row, so this
			' call must follow the store, and both parent records depend on its value. If the
			' store throws, the outer handler logs the exception and no parents are written.
			marriagePartiesID = GetNewRecordID(sqlDestConnection, "MarriageParties") 'acquire the new marriage party parties ID

			Try
				'now... insert the bride's parents
				'bride's father
				'use the validator here as well
				parentValidator = New MarriagePartyParentsValidator()
				' Each parent gets a fresh validator tied to the same party ID, with its own
				' Father or Mother type, so values never carry over from one parent to the other.
				parentValidator.setPartyID(marriagePartiesID)
				parentValidator.setType(MarriagePartyParentsValidator.Type.Father)
				parentValidator.setFullName(GetDataField(marriageLicenseDataReader, marriagePartyFatherFullNameField), logsList, logTemplate)
				parentValidator.setLocation(GetDataField(marriageLicenseDataReader, marriagePartyFatherPOBField), logsList, logTemplate)
				parent = New ConversionStorage.Domain.MarriagePartyParent()
				parent = parentValidator.Validate()
				marriageParentsList.Add(parent)

				'bride's mother
				'use the validator here as well
				parentValidator = New MarriagePartyParentsValidator()
				parentValidator.setPartyID(marriagePartiesID)
				parentValidator.setType(MarriagePartyParentsValidator.Type.Mother)
				parentValidator.setFullName(GetDataField(marriageLicenseDataReader, marriagePartyMotherFullNameField), logsList, logTemplate)
				parentValidator.setLocation(GetDataField(marriageLicenseDataReader, marriagePartyMotherPOBField), logsList, logTemplate)
				parent = New ConversionStorage.Domain.MarriagePartyParent()
				parent = parentValidator.Validate()
				marriageParentsList.Add(parent)

				' If either parent's steps throw, the inner handler catches and logs the exception
				' before this line runs, so neither parent is written even when the father's record
				' was already built.
				If marriageParentsList.Any Then MarriagePartyParent.StoreMarriagePartyParents(marriageParentsList)
			Catch ex As Exception
				logsList.Add(New ConversionStorage.Domain.ConversionLog With {.DocID = iDocID, .DocNumber = docNumToLog, .OriginalValue = String.Empty,
					.NewValue = String.Empty, .Exception = ex.Message, .InnerException = String.Empty,
					.Comment = "Exception occurred writing marriage bride/party one parents",
					.ConversionSection = ConversionSections.MarriageParties.ToString(), .Type = EventType.Exception.ToString()})
			End Try

		Catch ex As Exception
			' Like the two inner handlers, this one adds an entry of its own. It copies the document
			' ID and number from the parameters and does not use logTemplate.
			Dim log As New ConversionStorage.Domain.ConversionLog
			log.DocID = iDocID
			log.DocNumber = docNumToLog
			log.OriginalValue = String.Empty
			log.NewValue = String.Empty
			' Only the top exception's message is kept. InnerException is set to empty even when
			' ex carries one.
			log.Exception = ex.Message
			log.InnerException = String.Empty
			log.Comment = "Exception occurred writing marriage bride/party one record"
			' The section and type are stored as the text of the enum names through ToString.
			log.ConversionSection = ConversionSections.MarriageParties.ToString()
			log.Type = EventType.Exception.ToString()

			logsList.Add(log)
		End Try

	End Sub

End Module
