Imports Microsoft.Win32
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Windows.Forms.VisualStyles.VisualStyleElement


Partial Public Class frmMain
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Fills the conversion table and column names with one connection type's test values, then
	''' tells the user which set was applied. The message comes after the setter returns, so it
	''' appears only once every group has been assigned; an exception from any setter skips it.
	''' </summary>
	Public Sub SetTestVariableValues()
		If radDb.Checked Then
			'OLE
			SetOLEVariables()
			MessageBox.Show("Conversion Variables set with testing values for OLE Connection.")
		Else
			'ODBC
			SetODBCVariables()
			MessageBox.Show("Conversion Variables set with testing values for ODBC Connection.")
		End If

	End Sub


	''' <summary>
	''' Runs the eleven OLE group setters. None of them reads a value that another writes, so their
	''' order does not change the result, and calling this again simply writes the same values over
	''' themselves.
	''' </summary>
	Public Sub SetOLEVariables()
		' OLE
		SetOLELookupVariables()
		SetOLEDocumentVariables()
		SetOLEPartyVariables()
		SetOLELegalVariables()
		SetOLERelatedVariables()
		SetOLEImageVariables()
		SetOLEMarriageVariables()
		SetOLEBirthVariables()
		SetOLEDeathVariables()
		SetOLEBrandVariables()
		SetOLEOtherVariables()
	End Sub


	' OLE
	Public Sub SetOLELookupVariables()
		' The table name is in square brackets because it contains a hyphen, which SQL would
		' otherwise read as a minus sign. Instrument codes and their names come from its Code and
		' Description columns.
		instrumentsTable = "[Codes-Docs]"
		instrumentCodeField = "Code"
		instrumentNameField = "Description"

		' Subdivision and customer lookups stay empty in both the OLE and the ODBC test mappings.
		subdivisionsTable = ""
		subdivNameField = ""
		subdivCodeField = ""
		subdivDescField = ""

		customersTable = ""
	End Sub


	''' <summary>
	''' Maps the main document table General: type, book, page, document number, recording and
	''' signing dates, page count, last-modified date and return address.
	''' </summary>
	Public Sub SetOLEDocumentVariables()

		documentsTable = "General"

		docInstNameField = ""
		docTypeIdField = "Type"
		docBookField = "Book"
		docPageField = "Page"
		docVolField = ""

		' Key serves as the backup document number and the link key. Parties, Properties and
		' Referrals also use Key, so this one column ties each General row to its parties, legals
		' and references.
		sDocNumberField = "Doc#"
		sBackupDocNumberField = "Key"
		sDocLinkKeyField = "Key"
		recordDateField = "RecDate"
		' No separate recording-time column is mapped, so the AM/PM marker that goes with it is
		' left empty too.
		recordTimeField = ""
		recordTimeAorP = ""
		documentDateField = "SignDate"
		pagesField = "Pages"

		createByField = ""
		createDateTimeField = ""
		modifiedDateTimeField = "LastModDate"

		feeField = ""
		considerationField = ""
		mortgageAmountField = ""

		docCustomerIdField = ""

		' return info
		receiveFromField = ""
		returnToField = ""
		' The return address comes from the Address1 to Address3, City, State, Zip and ReturnDate
		' columns of General; the received-from and return-to name columns stay empty.
		returnAdd1Field = "Address1"
		returnAdd2Field = "Address2"
		returnAdd3Field = "Address3"
		returnCityField = "City"
		returnStateField = "State"
		returnZipField = "Zip"
		returnDateField = "ReturnDate"

		docNotesField = ""

		docNote1Field = ""
		docNote2Field = ""
		docNote3Field = ""

		uccDescField = ""

		fileNumberField = ""
		docTitleNumberField = ""

		releasedByField = ""
		expirationDateField = ""
		validatedDateField = ""

		voidField = ""
		eRecordedField = ""
	End Sub


	''' <summary>
	''' Grantors, grantees and parties all come from the one Parties table, so a row's role can only
	''' be told from its PT column.
	''' </summary>
	Public Sub SetOLEPartyVariables()

		grantorsTable = "Parties"
		granteesTable = "Parties"
		partiesTable = "Parties"

		' Key links each party row back to its General document.
		sPartyDocKeyField = "Key"
		sPartyTypeField = "PT"
		sPartyNameField = "Name"
		sPartySortField = ""

		' The grantor type is "1" and the grantee type is "2", paired with the PT column above.
		' Both roles read the same Name column, so this value is the only thing that separates
		' them.
		sGrantorType = "1"
		sGrantorNameField = "Name"
		sGrantorAddress1Field = ""
		sGrantorAddress2Field = ""
		sGrantorAddress3Field = ""
		sGrantorCityField = ""
		sGrantorStateField = ""
		sGrantorZipField = ""

		sGranteeType = "2"
		sGranteeNameField = "Name"
		sGranteeAddress1Field = ""
		sGranteeAddress2Field = ""
		sGranteeAddress3Field = ""
		sGranteeCityField = ""
		sGranteeStateField = ""
		sGranteeZipField = ""
	End Sub

	''' <summary>
	''' Legal descriptions come from Properties, linked by Key. Plat maps to the subdivision,
	''' GovUnit to the lot and Parcel to the abstract number, while Town, Range and Section give the
	''' survey location.
	''' </summary>
	Public Sub SetOLELegalVariables()
		' legal
		legalsTable = "Properties"
		parcelsTable = ""
		legalDocKeyField = "Key"
		legalCityField = ""
		legalSubdivisionField = "Plat"
		legalBlockField = "Block"
		legalLotField = "GovUnit"
		legalTwpField = "Town"
		legalRgeField = "Range"
		legalSecField = "Section"
		legalDescField = ""
		legal1Field = ""
		legal2Field = ""
		legal3Field = ""
		legalPageField = ""
		legalAbstractNumberField = "Parcel"
		legalSurveyNameField = ""
		legalSortOrderField = ""
	End Sub

	''' <summary>
	''' Referrals rows give the Book and Page of a related document and are keyed by Key to the
	''' document that refers to it. No document number or volume is mapped.
	''' </summary>
	Public Sub SetOLERelatedVariables()
		relatedDocsTable = "Referrals"
		relatedDocKeyField = "Key"
		relatedDocNumField = ""
		relatedBook1Field = "Book"
		relatedPage1Field = "Page"
		relatedVolField = ""
	End Sub


	''' <summary>
	''' For OLE no image index table or image columns are mapped; only the source folder names are
	''' set.
	''' </summary>
	Public Sub SetOLEImageVariables()
		imagesTable = ""
		sImageDocumentNumField = ""
		sImageBookField = ""
		sImagePageField = ""
		sImagelocation1Field = ""
		sImageFileField = ""
		sImagePageNumberField = ""

		' image folders
		realPropertySourceImageFolder = "Real Property"
		birthSourceImageFolder = "Births Index"
		brandsSourceImageFolder = "Brands"
		' Unlike the source folder names, brandsDestFolder ends in a backslash, so a file name
		' appended to it forms a path inside MB.
		brandsDestFolder = "MB\"
		deathSourceImageFolder = "Deaths Index"
		marriagesSourceImageFolder = "Marriages"
	End Sub

	''' <summary>
	''' MarriageRecords holds both applicants in one row, which is why the separate bride and groom
	''' table names are left empty.
	''' </summary>
	Public Sub SetOLEMarriageVariables()
		' marriage
		marriageLicensesTable = "MarriageRecords"
		marriageDocBookField = "Book"
		marriageDocPageField = "Page"
		marriageDocVolField = ""
		marriageLicenseNumberField = "LicenseNumber"
		marriageAppDateField = "ApplicationDate"
		marriageDateField = "CeremonyDate"

		marriageStatusField = ""
		marriageCeremonyCityField = "CeremonyCity"
		marriageCeremonyCountyField = "CeremonyCounty"
		marriageCeremonyStateField = ""
		marriageReturnedDateField = ""
		marriageReturnedByField = ""
		marriageReturnedByTitleField = ""

		marriageResidenceStreetField = ""
		marriageResidenceCityField = ""
		marriageResidenceStateField = ""
		marriageResidenceZipField = ""

		marriageIssuedDateField = ""
		marriageIssuedByField = ""
		marriageIssuedByCountyField = ""
		marriageIssuedByTitleField = ""
		marriageLocationField = ""

		' DateRecorded is kept apart from ApplicationDate and CeremonyDate above, so a record can
		' carry all three dates.
		marriageRecordedDateField = "DateRecorded"
		marriageRecordedByField = ""
		marriageRecordedByTitleField = ""

		marriageMailtoStreetField = ""
		marriageMailToCityField = ""
		marriageMailToStateField = ""
		marriageMailToZipField = ""

		' CeremonyPerformedBy is mapped both here and as the officiant name further down, so one
		' source column feeds two targets.
		marriagePerformedByField = "CeremonyPerformedBy"
		marriageTypeField = "CeremonyType"
		marriageFiveDayWaiverField = ""
		marriageHadCounselingField = ""
		marriageAreApplicantsRelatedField = ""
		marriageHowRelatedField = ""

		marriageDocReceivedFromField = ""
		marriageDocPagesField = ""
		marriageDocNotesField = ""


		' The groom's columns fill the first party's fields and the bride's columns fill party 2's
		' fields. The parent blocks below follow the same split.
		marriageBrideTable = ""
		marriageGroomTable = ""
		marriagePartyFirstNameField = ""
		marriagePartyMiddleNameField = ""
		' Each applicant has a single name column, mapped to the last-name field; the first and
		' middle name fields stay empty.
		marriagePartyLastNameField = "GroomName"
		marriagePartySuffixNameField = "GroomSuffix"
		marriagePartyAltFirstNameField = ""
		marriagePartyAltMiddleNameField = ""
		marriagePartyAltLastNameField = ""
		marriagePartySSNField = "GroomSSN"
		marriagePartyProofTypeIDField = ""
		marriagePartyProofDescriptionField = ""
		marriagePartyRaceIDField = "GroomRace"
		marriagePartyDOBField = "GroomDOB"
		marriagePartyBirthNameField = ""
		marriagePartyMaidenNameField = ""
		marriagePartyPOBStateField = ""
		marriagePartyBirthplaceCityField = "GroomBirthplace"
		marriagePartyMarriageCountField = "GroomMarriageCount"
		marriagePartyPrevMarriageLocationField = ""
		marriagePartyDateEndedField = "GroomMarriageEndDate"
		marriagePartyApproximateEndDateField = ""
		' The marital status field takes the reason the previous marriage ended, beside its end
		' date and the marriage count.
		marriagePartyMaritalStatusField = "GroomMarriageEndReason"
		marriagePartyStreetField = "GroomAddress"
		marriagePartyCityField = "GroomCity"
		marriagePartyStateField = "GroomState"
		marriagePartyZipField = ""
		marriagePartyResidenceCountyField = "GroomCounty"
		marriagePartyCollegeField = "GroomCollegeYears"
		marriagePartyEducationField = "GroomEduYears"
		marriagePartyHasFelonyConvictionField = ""
		marriagePartyFelonyLocationField = ""
		marriagePartyCourtTypeField = ""
		marriagePartyPreviousPartnerField = ""
		marriagePartyClassificationField = ""
		marriagePartyGenderField = ""
		marriagePartyProofAgeField = ""
		marriagePartyRelatedToApplicantField = ""
		marriagePartyDelinquentSupportField = ""
		marriagePartyDivorcedLast30Field = ""
		marriagePartyEmailAddressField = ""
		marriagePartyTelephoneField = ""
		marriagePartyBirthCountyField = ""
		marriagePartyBirthCityField = ""
		marriagePartyEitherMarriedField = ""
		marriagePartyVoluntaryContributionField = ""
		marriagePartyOtherMarriedField = ""
		marriagePartyIsFirstMarriageField = ""

		marriageParty2FirstNameField = ""
		marriageParty2MiddleNameField = ""
		marriageParty2LastNameField = "BrideName"
		marriageParty2SuffixNameField = ""
		marriageParty2AltFirstNameField = ""
		marriageParty2AltMiddleNameField = ""
		marriageParty2AltLastNameField = ""
		marriageParty2SSNField = "BrideSSN"
		marriageParty2ProofTypeIDField = ""
		marriageParty2ProofDescriptionField = ""
		marriageParty2RaceIDField = "BrideRace"
		marriageParty2DOBField = "BrideDOB"
		marriageParty2BirthNameField = ""
		' Only the bride has a maiden name column; the groom's maiden name field stays empty.
		marriageParty2MaidenNameField = "BrideMaidenName"
		marriageParty2POBStateField = ""
		marriageParty2BirthplaceCityField = "BrideBirthPlace"
		marriageParty2MarriageCountField = "BrideMarriageCount"
		marriageParty2PrevMarriageLocationField = ""
		' The bride's column names do not mirror the groom's: BrideMarriageDateEnded against
		' GroomMarriageEndDate, and BrideBirthPlace against GroomBirthplace. Check each side on
		' its own when editing.
		marriageParty2DateEndedField = "BrideMarriageDateEnded"
		marriageParty2ApproximateEndDateField = ""
		marriageParty2MaritalStatusField = "BrideMarriageEndReason"
		marriageParty2StreetField = "BrideAddress"
		marriageParty2CityField = "BrideCity"
		marriageParty2StateField = "BrideState"
		marriageParty2ZipField = ""
		marriageParty2ResidenceCountyField = "BrideCounty"
		marriageParty2CollegeField = "BrideCollegeYears"
		marriageParty2EducationField = "BrideEduYears"
		MarriageParty2HasFelonyConvictionField = ""
		MarriageParty2FelonyLocationField = ""
		MarriageParty2CourtTypeField = ""
		marriageParty2PreviousPartnerField = ""
		marriageParty2ClassificationField = ""
		marriageParty2GenderField = ""
		marriageParty2ProofAgeField = ""
		marriageParty2RelatedToApplicantField = ""
		marriageParty2DelinquentSupportField = ""
		marriageParty2DivorcedLast30Field = ""
		marriageParty2EmailAddressField = ""
		marriageParty2TelephoneField = ""
		marriageParty2BirthCountyField = ""
		marriageParty2BirthCityField = ""
		marriageParty2EitherMarriedField = ""
		marriageParty2VoluntaryContributionField = ""
		marriageParty2OtherMarriedField = ""
		marriageParty2IsFirstMarriageField = ""

		' Each parent gets one full-name column and one birthplace column; the split-name and
		' address fields stay empty.
		marriagePartyMotherFullNameField = "GroomMotherName"
		marriagePartyMotherFirstNameField = ""
		marriagePartyMotherMiddleNameField = ""
		marriagePartyMotherLastNameField = ""
		marriagePartyMotherMaidenNameField = ""
		marriagePartyMotherPOBField = "GroomMotherBirthplace"
		marriagePartyMotherLocationField = ""
		marriagePartyMotherAddressField = ""
		marriagePartyMotherCityField = ""
		marriagePartyMotherStateField = ""
		marriagePartyMotherZipField = ""

		marriagePartyFatherFullNameField = "GroomFatherName"
		marriagePartyFatherFirstNameField = ""
		marriagePartyFatherMiddleNameField = ""
		marriagePartyFatherLastNameField = ""
		marriagePartyFatherMaidenNameField = ""
		marriagePartyFatherPOBField = "GroomFatherBirthplace"
		marriagePartyFatherLocationField = ""
		marriagePartyFatherAddressField = ""
		marriagePartyFatherCityField = ""
		marriagePartyFatherStateField = ""
		marriagePartyFatherZipField = ""


		marriageParty2MotherFullNameField = "BrideMotherName"
		marriageParty2MotherFirstNameField = ""
		marriageParty2MotherMiddleNameField = ""
		marriageParty2MotherLastNameField = ""
		marriageParty2MotherMaidenNameField = ""
		marriageParty2MotherPOBField = "BrideMotherBirthplace"
		marriageParty2MotherLocationField = ""
		marriageParty2MotherAddressField = ""
		marriageParty2MotherCityField = ""
		marriageParty2MotherStateField = ""
		marriageParty2MotherZipField = ""

		marriageParty2FatherFullNameField = "BrideFatherName"
		marriageParty2FatherFirstNameField = ""
		marriageParty2FatherMiddleNameField = ""
		marriageParty2FatherLastNameField = ""
		marriageParty2FatherMaidenNameField = ""
		marriageParty2FatherPOBField = "BrideFatherBirthPlace"
		marriageParty2FatherLocationField = ""
		marriageParty2FatherAddressField = ""
		marriageParty2FatherCityField = ""
		marriageParty2FatherStateField = ""
		marriageParty2FatherZipField = ""

		' Each witness gives only a name, a city and a state.
		marriageWitness1NameField = "Witness1Name"
		marriageWitness1FirstNameField = ""
		marriageWitness1LastNameField = ""
		marriageWitness1AddressField = ""
		marriageWitness1CityField = "Witness1City"
		marriageWitness1CountyField = ""
		marriageWitness1StateField = "Witness1State"
		marriageWitness1ZipField = ""
		marriageWitness1PhoneField = ""

		marriageWitness2NameField = "Witness2Name"
		marriageWitness2FirstNameField = ""
		marriageWitness2LastNameField = ""
		marriageWitness2AddressField = ""
		marriageWitness2CityField = "Witness2City"
		marriageWitness2CountyField = ""
		marriageWitness2StateField = "Witness2State"
		marriageWitness2ZipField = ""
		marriageWitness2PhoneField = ""

		marriageOfficientNameField = "CeremonyPerformedBy"
		marriageOfficientFirstNameField = ""
		marriageOfficientFirstNameField = ""
		marriageOfficientLastNameField = ""
		' The officiant's title and full address come from the PerformedBy columns; the name
		' reuses CeremonyPerformedBy.
		marriageOfficientTitleField = "PerformedByTitle"
		marriageOfficientAddressField = "PerformedByAddress"
		marriageOfficientCityField = "PerformedByCity"
		marriageOfficientCountyField = ""
		marriageOfficientStateField = "PerformedByState"
		marriageOfficientZipField = "PerformedByZip"
		marriageOfficientCredentialsField = ""
		marriageOfficientPhoneField = ""

	End Sub

	''' <summary>
	''' Birth records come from BirthRecords. Key identifies the row and ImageKey points to its
	''' image. Book, Page and Volume give where it was recorded, and CertificateNo and RecordNo are
	''' two separate numbers.
	''' </summary>
	Public Sub SetOLEBirthVariables()
		birthTable = "BirthRecords"
		birthKeyField = "Key"
		birthLastNameField = "Surname"
		birthFirstNameField = "FirstName"
		birthMiddleNameField = "MiddleName"
		birthDOBField = "BirthDate"
		birthFatherNameField = "FatherName"
		birthMotherNameField = "MotherName"
		birthSexField = "Sex"
		birthRaceField = "Race"
		birthAmendmentField = "Amendment"
		birthImageKeyField = "ImageKey"
		birthDODField = "DeceasedDate"
		birthPrintCountField = ""
		' The Stolen flag and the DeceasedDate column are carried along with each birth row.
		birthStolenField = "Stolen"
		birthImageFlagField = ""
		birthCertNumField = "CertificateNo"
		birthCountyField = "BirthCounty"
		birthCityField = "BirthCity"
		birthAlertField = ""
		birthAlertMsgField = ""
		birthRecNumField = "RecordNo"
		birthDocTypeField = "Document"
		birthDateEnteredField = "DateEntered"
		birthDocBookField = "Book"
		birthDocPageField = "Page"
		birthDocVolCertField = "Volume"
		birthDocFileNumberField = ""
		birthDocReturnDateField = ""
		birthDocReturnToField = ""
		birthDocReturnAddress1Field = ""
		birthDocReturnAddress2Field = ""
		birthDocReturnCityField = ""
		birthDocReturnStateField = ""
		birthDocReturnZipField = ""
		birthDocReceivedFromField = ""
		birthDocCommentsField = "Comments"
	End Sub

	''' <summary>
	''' Death records come from DeathRecords. FullName is mapped as well as the separate last, first
	''' and middle name columns.
	''' </summary>
	Public Sub SetOLEDeathVariables()
		deathTable = "DeathRecords"
		deathLastNameField = "DeceasedLastName"
		deathFirstNameField = "FirstName"
		deathMiddleNameField = "MiddleName"
		deathRecDateField = "DateEntered"

		deathSexField = "Sex"
		deathRaceField = "Race"
		deathFatherNameField = "FatherName"
		deathMotherNameField = "MotherName"
		deathImageKeyField = "ImageKey"
		deathAmendmentField = "Amendment"
		deathDODField = "DateOfDeath"
		deathSSNField = "SocialSecurityNumber"
		deathDOBField = "DateOfBirth"
		deathCertNumField = "CertificateNo"
		deathFullNameField = "FullName"
		deathImageFlgField = ""
		deathDisinterDateField = "DisentermentDate"
		deathImageFlg2Field = ""
		deathImageKey2Field = ""
		' Age at death is split over four columns, Years, Month, Hours and Minutes, each mapped on
		' its own.
		deathYearsField = "Years"
		deathMonthsField = "Month"
		deathHrsField = "Hours"
		deathMinsField = "Minutes"
		deathCityField = "CityOfDeath"
		deathPlaceField = "PlaceOfDeath"
		deathCountyField = "CountyOfDeath"
		deathCemeteryField = "Cemetary"
		deathPlotField = "Plot"
		deathOccupationField = "Occupation"
		deathAddressField = "Address"
		deathInformantField = "Informant"
		deathMaidenNameField = "MaidenName"
		deathDocNumField = ""
		' Book, Page and Volume give where the death record was recorded, as they do for births.
		deathDocBookField = "Book"
		deathDocPageField = "Page"
		deathDocVolCertField = "Volume"
		deathDocTypeField = "Document"
		deathDocFileNumberField = ""
		deathDocReturnDateField = ""
		deathDocReturnToField = ""
		deathDocReturnAddress1Field = ""
		deathDocReturnAddress2Field = ""
		deathDocReturnCityField = ""
		deathDocReturnStateField = ""
		deathDocReturnZipField = ""
		deathDocPagesField = ""
		deathDocReceivedFromField = ""
		deathCommentsField = "Comments"
	End Sub

	''' <summary>
	''' For OLE every brand variable is empty. Most brand attributes come as a pair: a column name
	''' and a custom field name.
	''' </summary>
	Public Sub SetOLEBrandVariables()
		brandsTable = ""
		brandsDocNumField = ""
		brandsIdField = ""
		brandsInstrumentTypeName = ""
		brandsSourceFolder = ""
		brandsFileDateField = ""
		brandsBookField = ""
		brandsPageField = ""
		brandsVolCertField = ""
		brandsPagesField = ""
		brandsDocumentDateField = ""
		brandsValidationDateField = ""
		brandsOwnerNameField = ""

		brandsReturnToField = ""
		brandsReturnAdd1Field = ""
		brandsReturnAdd2Field = ""
		brandsReturnAdd3Field = ""
		brandsReturnCityField = ""
		brandsReturnStateField = ""
		brandsReturnZipField = ""
		brandsReturnDateField = ""
		brandsFeeField = ""
		brandsPhoneField = ""
		brandsEmailField = ""
		brandsAgentNameField = ""

		brandsCommentsField = ""
		brandsCustomFieldGroupName = ""
		brandsBrandNameField = ""

		brandsNameCustomFieldName = ""
		brandsLetterFieldName = ""
		brandsLetterCustomFieldName = ""
		brandsNumbersFieldName = ""
		brandsNumberCustomFieldName = ""
		brandsCharacterFieldName = ""
		brandsCharacterCustomFieldName = ""
		brandsRanchFieldName = ""
		brandsRanchCustomFieldName = ""
		brandsTransferredToFieldName = ""
		brandsTransferredToCustomFieldName = ""
		brandsTransferredFromFieldName = ""
		brandsTransferredFromCustomFieldName = ""
		brandsFileDateCustomFieldName = ""
		brandsTransferDateField = ""
		brandsTransferDateCustomField = ""
		brandsAnimalTypeField = ""
		brandsAnimalTypeCustomField = ""
		brandsAnimalSexField = ""
		brandsAnimalSexCustomField = ""
		brandsEarMarkField = ""
		brandsEarMarkCustomField = ""
		brandsSide1Field = ""
		brandsSide1CustomField = ""
		brandsSide2Field = ""
		brandsSide2CustomField = ""

		brandsLocation1FieldName = ""
		brandsLocation1CustomFieldName = ""
		brandsLocation2FieldName = ""
		brandsLocation2CustomFieldName = ""
	End Sub

	''' <summary>
	''' For OLE the military discharge, real property title and historical index tables, and the
	''' historical index listing columns, are all left empty.
	''' </summary>
	Public Sub SetOLEOtherVariables()
		' discharge variables
		militaryDischargeTable = ""

		' real property titles
		titlesTable = ""

		' historical indexes
		historicalIndexTable = ""

		sHIListingNameFromField = ""
		sHIListingNameToField = ""
		sHIImagePathField = ""
		sHIFileNameField = ""
		sHIPageNumberField = ""
		sHIParentField = ""
	End Sub


	' ODBC
	Public Sub SetODBCVariables()
		setODBCLookUpVariables()
		setODBCDocumentVariables()
		setODBCPartyVariables()
		setODBCLegalVariables()
		setODBCRelatedVariables()
		setODBCImageVariables()
		setODBCMarriageVariables()
		setODBCBirthVariables()
		setODBCDeathVariables()
		setODBCBrandVariables()
		setODBCOtherVariables()
	End Sub

	Public Sub setODBCLookUpVariables()
		' No instruments table is named here, but the Code and Description column names are the
		' same as on the OLE path.
		instrumentsTable = ""
		instrumentCodeField = "Code"
		instrumentNameField = "Description"

		subdivisionsTable = ""
		subdivNameField = ""
		subdivCodeField = ""
		subdivDescField = ""

		customersTable = ""

	End Sub


	''' <summary>
	''' Of the document columns, only Fee1 is mapped. defaultRecordDate is assigned here and nowhere
	''' in the OLE setters.
	''' </summary>
	Public Sub setODBCDocumentVariables()
		' document variables
		documentsTable = ""
		docInstNameField = ""
		docTypeIdField = ""
		docBookField = ""
		docPageField = ""
		docVolField = ""
		' "1/1/1800" reads the same whether it is parsed month-first or day-first, because day and
		' month are both 1.
		defaultRecordDate = "1/1/1800"

		' sDocLinkKeyField is not assigned here, so after an OLE run it still holds "Key".
		sDocNumberField = ""
		sBackupDocNumberField = ""
		recordDateField = ""
		docCustomerIdField = ""
		documentDateField = ""
		createDateTimeField = ""
		modifiedDateTimeField = ""
		recordTimeField = ""
		recordTimeAorP = ""

		receiveFromField = ""
		returnToField = ""
		returnAdd1Field = ""
		returnAdd2Field = ""
		returnAdd3Field = ""
		returnCityField = ""
		returnStateField = ""
		returnZipField = ""
		returnDateField = ""

		uccDescField = ""
		fileNumberField = ""
		docTitleNumberField = ""
		releasedByField = ""
		expirationDateField = ""
		mortgageAmountField = ""
		validatedDateField = ""
		createByField = ""
		considerationField = ""

		docNotesField = ""
		docNote1Field = ""
		docNote2Field = ""
		docNote3Field = ""
		pagesField = ""

		voidField = ""
		feeField = "Fee1"
		eRecordedField = ""
	End Sub

	''' <summary>
	''' Clears the party table and column names. It leaves sPartyDocKeyField, sGrantorType and
	''' sGranteeType alone, so "Key", "1" and "2" from an earlier OLE run stay in place.
	''' </summary>
	Public Sub setODBCPartyVariables()
		' party variables
		grantorsTable = ""
		granteesTable = ""
		partiesTable = ""

		sPartyTypeField = ""
		sPartyNameField = ""
		sPartySortField = ""

		sGrantorNameField = ""
		sGrantorAddress1Field = ""
		sGrantorAddress2Field = ""
		sGrantorAddress3Field = ""
		sGrantorCityField = ""
		sGrantorStateField = ""
		sGrantorZipField = ""

		sGranteeNameField = ""
		sGranteeAddress1Field = ""
		sGranteeAddress2Field = ""
		sGranteeAddress3Field = ""
		sGranteeCityField = ""
		sGranteeStateField = ""
		sGranteeZipField = ""
	End Sub


	''' <summary>
	''' Clears every legal name, including the Properties table set by the OLE path.
	''' </summary>
	Public Sub setODBCLegalVariables()
		legalsTable = ""
		parcelsTable = ""
		legalDocKeyField = ""
		legalCityField = ""
		legalSubdivisionField = ""
		legalBlockField = ""
		legalLotField = ""
		legalTwpField = ""
		legalRgeField = ""
		legalSecField = ""
		legalDescField = ""
		legal1Field = ""
		legal2Field = ""
		legal3Field = ""
		legalPageField = ""
		legalAbstractNumberField = ""
		legalSurveyNameField = ""
		legalSortOrderField = ""
	End Sub


	''' <summary>
	''' Clears the related-document table and its columns.
	''' </summary>
	Public Sub setODBCRelatedVariables()
		relatedDocsTable = ""
		relatedDocKeyField = ""
		relatedBook1Field = ""
		relatedDocNumField = ""
		relatedPage1Field = ""
		relatedVolField = ""
	End Sub

	''' <summary>
	''' deathImagesTable is assigned only here, not in the OLE image setter.
	''' </summary>
	Public Sub setODBCImageVariables()
		imagesTable = ""
		sImageDocumentNumField = ""
		sImageBookField = ""
		sImagePageField = ""
		sImagelocation1Field = ""
		sImageFileField = ""
		sImagePageNumberField = ""

		' image folders
		realPropertySourceImageFolder = "Real Property"
		birthSourceImageFolder = "Births"
		brandsSourceImageFolder = "Brands"
		brandsDestFolder = "MB\"
		' A text file name serves as the table here, as MarriageData.TXT does below; ODBC text
		' drivers expose each file as a table under its file name.
		deathImagesTable = "DeathData.TXT"
		deathSourceImageFolder = "Deaths"
		marriagesSourceImageFolder = "Marriages"
	End Sub


	''' <summary>
	''' Assigns only part of the marriage variables. The rest keep their earlier values, so after an
	''' OLE run columns such as GroomSSN or the witness columns stay mapped beside the Party1 and
	''' Party2 names.
	''' </summary>
	Public Sub setODBCMarriageVariables()
		' marriage
		marriageLicensesTable = "MarriageData.TXT"
		marriageDocBookField = ""
		marriageDocPageField = ""
		marriageDocVolField = ""
		marriageLicenseNumberField = "DocNumber"
		marriageAppDateField = ""
		marriageDateField = "MarriageDate"

		marriageStatusField = ""

		marriageRecordedDateField = "RecordDate"
		marriageRecordedByField = ""
		marriageRecordedByTitleField = ""

		' The mail-to address comes from the ReturnAddr1, ReturnCity, ReturnState and ReturnZip
		' columns.
		marriageMailtoStreetField = "ReturnAddr1"
		marriageMailToCityField = "ReturnCity"
		marriageMailToStateField = "ReturnState"
		marriageMailToZipField = "ReturnZip"

		marriagePerformedByField = ""
		marriageTypeField = "DocType"

		marriageDocReceivedFromField = ""
		marriageDocNotesField = ""

		' Here each applicant's name is split into first, middle and last columns: Party1 columns
		' for the first party and Party2 columns for the second.
		marriagePartyFirstNameField = "Party1First"
		marriagePartyMiddleNameField = "Party1Middle"
		marriagePartyLastNameField = "Party1Last"

		marriageParty2FirstNameField = "Party2First"
		marriageParty2MiddleNameField = "Party2Middle"
		marriageParty2LastNameField = "Party2Last"
	End Sub

End Class
