' Declares the program's run-wide settings and shared state, and runs no logic of its own. It
' holds source-selection switches, department names and cutover dates. It also holds the table and
' column names that map each record kind (documents, parties, legals, images, marriages, births,
' deaths, brands) onto source columns, along with fixed folder and property ids, per-record
' working values and run counters. Public members are single shared copies that any code in the
' project reads and writes, while Private and Dim members are visible only inside modMain. Most
' settings are fields rather than constants, so a run can repoint a table or column by assigning
' it before use. All initializers run once, before the module is first accessed.
Imports ConversionStorage
Imports ConversionReview
Imports DocuProSecUtil
Imports PriraRel.GlobalMethods


Partial Module modMain

    ''' <summary>
    ''' Both source switches are Const, so they are fixed at compile time and cannot be changed by
    ''' assignment during a run. As set, they hold opposite values, so a test on either one selects
    ''' the same source.
    ''' </summary>
    Public Const USE_SOURCE_TEXT_FILE As Boolean = True
    Public Const USE_SOURCE_DATABASE As Boolean = False
    ''' <summary>
    ''' Unlike the constants around it, this flag is a mutable Public field. It starts False and
    ''' keeps whatever value was last assigned, because every caller shares the one copy.
    ''' </summary>
    Public bImageFileSplitFailed As Boolean = False

    ''' <summary>
    ''' Both format strings are compile-time constants, so using a different pattern needs a rebuild
    ''' rather than an assignment at run time.
    ''' </summary>
    Public Const DATE_FORMAT As String = ""
    Public Const DATE_FORMAT_TIME As String = ""
    ''' <summary>
    ''' Holds the 26 capital letters in alphabetical order, so a zero-based index maps to a letter
    ''' and back. For example, LETTERS(2) is "C" and LETTERS.IndexOf("C") returns 2, while a
    ''' lower-case letter or a non-letter passed to IndexOf returns -1.
    ''' </summary>
    Public Const LETTERS As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
#Region "Divisions/Dpts Constants"

    ''' <summary>
    ''' Five department constants hold the same text: DOCUMENT_DEFAULT_DEPT_NAME, DEATH_DEPT_NAME,
    ''' PLAT_DEPT_NAME, MILITARY_DISCH_DEPT_NAME and LAND_DEPT. A comparison on the department name
    ''' alone therefore cannot tell them apart, and editing one of them leaves the other four
    ''' unchanged.
    ''' </summary>
    Public Const DOCUMENT_DEFAULT_DEPT_NAME As String = "Real Estate"
    Public Const DEPOSIT_PLAT_DEPT_NAME As String = "Deposit Plats"
    Public Const DEATH_DEPT_NAME As String = "Real Estate"
    Public Const MARRIAGE_APP_DEPT_NAME As String = "Marriage App"
    Public Const MARRIAGE_LICENSE_DEPT_NAME As String = "Marriage Cert"
    Public Const PLAT_DEPT_NAME As String = "Real Estate"
    Public Const MILITARY_DISCH_DEPT_NAME As String = "Real Estate"
    Public Const MARRIAGE_DEPT_NAME As String = "Marriage"
    Public Const LAND_DEPT As String = "Real Estate"
    Public Const UCC_DEPT As String = "UCC"
    ''' <summary>
    ''' VITALS_DEPT, BIRTH_DEPT_NAME and BRAND_DEPT_NAME are upper case, while the other department
    ''' names are mixed case. Under Visual Basic's default binary comparison, a value of "Birth"
    ''' would not equal BIRTH_DEPT_NAME.
    ''' </summary>
    Public Const VITALS_DEPT As String = "VITALS"
    Public Const BIRTH_DEPT_NAME As String = "BIRTH"
    Public Const BRAND_DEPT_NAME As String = "BRANDS"

#End Region

#Region "Document Replacement Constants"

    ''' <summary>
    ''' DateValue parses its text with the current culture. This text reads the same whether the
    ''' culture puts month or day first, so the resulting day does not depend on the culture. A Date
    ''' built by a function call cannot be a Const, which is why this is a field.
    ''' </summary>
    Public DEFAULT_DATE As Date = DateValue("01/01/1800")
    ''' <summary>
    ''' DateValue keeps only the date and drops any time part. As a result, DEFAULT_DATE_TIME is
    ''' equal to DEFAULT_DATE at midnight despite its name.
    ''' </summary>
    Public DEFAULT_DATE_TIME As Date = DateValue("01/01/1800")
    ''' <summary>
    ''' Keys are full Date values, so two moments on the same day with different times are separate
    ''' keys. Calling Add with a key that already exists throws ArgumentException, while assigning
    ''' through the indexer overwrites the stored count.
    ''' </summary>
    Public recDateDictionary As New Dictionary(Of Date, Integer)
    ''' <summary>
    ''' Date literals read month first whatever the current culture. These are fields, not
    ''' constants, so any code may reassign them during the run.
    ''' </summary>
    Public ACCLAIM_GOLIVE_DATE As Date = #9/24/2012#
    ''' <summary>
    ''' LASERFICHE_LAST_REC_DATE and ACCLAIM_BULK_CUTOFF_DATE hold the same value, three days
    ''' earlier than ACCLAIM_GOLIVE_DATE. They are separate fields, so reassigning one does not move
    ''' the other.
    ''' </summary>
    Public LASERFICHE_LAST_REC_DATE As Date = #9/21/2012#
    Public ACCLAIM_BULK_CUTOFF_DATE As Date = #9/21/2012#

#End Region


    ''' <summary>
    ''' Table names are plain Public String fields rather than constants, so any code can repoint
    ''' them at run time. Their spelling and case vary (TBLDOCTYPE, tblTransactionItem,
    ''' BirthRecords) and are kept exactly as written here.
    ''' </summary>
    Public instrumentsTable As String = "TBLDOCTYPE"
    Public instrumentsMappingTable As String = ""
    Public subdivisionsTable As String = "TBLLOOKUPLISTITEM"
    Public customersTable As String = "TBLAGENT"
    Public documentsTable As String = "tblTransactionItem"
    Public grantorsTable As String = ""
    Public granteesTable As String = ""
    Public partiesTable As String = "tblName"
    Public legalsTable As String = "tblDocLegal"
    Public parcelsTable As String = ""
    Public relatedDocsTable As String = "tblDocLink"
    Public imagesTable As String = "tblPage"
    Public marriageImagesTable As String = ""
    Public marriageAppsImagesTable As String = ""
    Public birthImagesTable As String = ""
    Public deathImagesTable As String = ""
    Public marriageLicensesTable As String = "tblMarriageLicense"
    Public marriageBrideTable As String = ""
    Public marriageGroomTable As String = ""
    Public birthTable As String = "BirthRecords"
    Public deathTable As String = "DeathRecords"
    Public brandsTable As String = ""
    Public militaryDischargeTable As String = ""
    Public titlesTable As String = ""
    Public historicalIndexTable As String = ""


    ''' <summary>
    ''' instrumentCodeField and instrumentNameField are typed Object even though they hold strings.
    ''' Reading them yields a boxed String, which callers must convert or use through late binding.
    ''' docCustomerIdField and brandsFileDateField are declared the same way.
    ''' </summary>
    Public instrumentCodeField As Object = "Abbreviation"
    Public instrumentNameField As Object = "Description"
    Public subdivNameField As String = "Display"
    Public subdivCodeField As String = "LookupListItemId"
    Public subdivDescField As String = ""
    ''' <summary>
    ''' Holds as text the same day that DEFAULT_DATE holds as a Date. Both its day and its month are
    ''' 1, so parsing it gives that day under either a month-first or a day-first culture.
    ''' </summary>
    Public defaultRecordDate As String = "1/1/1800"
    Public sDocNumberField As String = "InstrumentNumber"
    Public sBackupDocNumberField As String = ""
    Public prevDocId As Integer = 0
    ''' <summary>
    ''' The column name TransactionItemId recurs in sTransactionItemIdField, sDocLinkKeyField,
    ''' sPartyDocKeyField, legalDocKeyField and sImageDocKeyField. Document, link, party, legal and
    ''' image rows are therefore all keyed by the same column name, and renaming that column means
    ''' updating all five fields.
    ''' </summary>
    Public sTransactionItemIdField As String = "TransactionItemId"
    Public sTransactionIdField As String = "TransactionId"
    Public sDocLinkKeyField As String = "TransactionItemId"
    Public recordDateField As String = "RecordDate"
    Public docInstNameField As String = ""
    Public docTypeIdField As String = "DocTypeId"
    Public docBookField As String = "Book"
    Public docPageField As String = "Page"
    Public docVolField As String = ""
    Public recordTimeField As String = ""
    Public recordTimeAorP As String = ""
    Public documentDateField As String = "DocumentDate"
    Public pagesField As String = "NumberOfPages"
    Public createByField As String = ""
    Public createDateTimeField As String = "CreateDate"
    Public modifiedDateTimeField As String = "ModifyDate"
    Public feeField As String = ""
    Public considerationField As String = "Consideration"
    Public mortgageAmountField As String = ""
    Public docCustomerIdField As Object = ""
    Public receiveFromField As String = ""
    ''' <summary>
    ''' Return-address settings use the MailbackAgent column names. The marriage mail-to settings
    ''' further down reuse the same address, city, state and zip column names, so one rename affects
    ''' both groups.
    ''' </summary>
    Public returnToField As String = "MailbackAgentName"
    Public returnAdd1Field As String = "MailbackAgentAddress1"
    Public returnAdd2Field As String = "MailbackAgentAddress2"
    Public returnAdd3Field As String = ""
    Public returnCityField As String = "MailbackAgentCity"
    Public returnStateField As String = "MailbackAgentState"
    Public returnZipField As String = "MailbackAgentZipCode"
    Public returnDateField As String = "ReMailedDate"
    ''' <summary>
    ''' Two note columns, Comments and Comments2, are mapped here. docNotesField and docNote1Field
    ''' are independent settings even though their column names differ only by the trailing digit.
    ''' </summary>
    Public docNotesField As String = "Comments"
    Public docNote1Field As String = "Comments2"
    Public docNote2Field As String = ""
    Public docNote3Field As String = ""
    Public uccDescField As String = ""
    Public fileNumberField As String = ""
    Public docTitleNumberField As String = ""
    Public releasedByField As String = "ReleaseBy"
    Public expirationDateField As String = ""
    Public validatedDateField As String = ""
    Public voidField As String = ""
    Public eRecordedField As String = ""
    ''' <summary>
    ''' The lfToc settings use lower-case column names (tocid, pset_id, pagecount), unlike the
    ''' mixed-case names above. lfTocVolId lacks the Field suffix of its neighbours but holds a
    ''' column name in the same way.
    ''' </summary>
    Public lfTocIdField As String = "tocid"
    Public lfTocCreateDateTimeField As String = "created"
    Public lfTocModifiedDateTimeField As String = "modified"
    Public lfTocNameField As String = "name"
    Public lfTocVolId As String = "vol_id"
    Public lfTocPsetIdField As String = "pset_id"
    Public lfTocPageCountField As String = "pagecount"
    Public sPartyDocKeyField As String = "TransactionItemId"
    Public sPartyTypeField As String = "PartyType"
    Public sPartyNameField As String = "FullName"
    Public sPartySortField As String = ""
    Public sGrantorType As String = ""
    Public sGrantorNameField As String = ""
    Public sGrantorAddress1Field As String = ""
    Public sGrantorAddress2Field As String = ""
    Public sGrantorAddress3Field As String = ""
    Public sGrantorCityField As String = ""
    Public sGrantorStateField As String = ""
    Public sGrantorZipField As String = ""
    Public sGranteeType As String = ""
    Public sGranteeNameField As String = ""
    Public sGranteeAddress1Field As String = ""
    Public sGranteeAddress2Field As String = ""
    Public sGranteeAddress3Field As String = ""
    Public sGranteeCityField As String = ""
    Public sGranteeStateField As String = ""
    Public sGranteeZipField As String = ""
    ''' <summary>
    ''' Legal-description column names. legalSortOrderField holds the Sequence column name, while
    ''' the other filled-in names in this group follow the property wording (Subdivision, Block,
    ''' Lot, Township, Range).
    ''' </summary>
    Public legalDocKeyField As String = "TransactionItemId"
    Public legalCityField As String = ""
    Public legalSubdivisionField As String = "Subdivision"
    Public legalUnitField As String = "Unit"
    Public legalBlockField As String = "Block"
    Public legalDistrictField As String = "District"
    Public legalLandLotField As String = "LandLot"
    Public legalLotField As String = "Lot"
    Public legalTwpField As String = "Township"
    Public legalRgeField As String = "Range"
    Public legalSecField As String = "PropertySection"
    Public legalDescField As String = "LegalDescription"
    Public legal1Field As String = ""
    Public legal2Field As String = ""
    Public legal3Field As String = ""
    Public legalPageField As String = ""
    Public legalAbstractNumberField As String = ""
    Public legalSurveyNameField As String = ""
    Public legalSortOrderField As String = "Sequence"
    Public relatedDocKeyField As String = ""
    Public relatedDocYearField As String = ""
    Public relatedDocNumField As String = ""
    Public relatedBook1Field As String = ""
    Public relatedPage1Field As String = ""
    Public relatedVolField As String = ""
    Public sImageDocKeyField As String = "TransactionItemId"
    Public sImageLocation As String = ""
    ''' <summary>
    ''' publicImageIdField holds ReleasableImageId and confidentialImageIdField holds BackupImageId,
    ''' so the two image-id columns are mapped separately. imageEnumField names the ImageTypeEnum
    ''' column between them.
    ''' </summary>
    Public publicImageIdField As String = "ReleasableImageId"
    Public imageEnumField As String = "ImageTypeEnum"
    Public confidentialImageIdField As String = "BackupImageId"
    Public sImageDocumentNumField As String = ""
    Public sImageBookField As String = ""
    Public sImagePageField As String = ""
    Public sImagelocation1Field As String = ""
    Public sImageFileField As String = "Location"
    Public sImagePageNumberField As String = ""

    'Birth image info
    Public birthSourceImageFolder As String = "Births Index"

    'Death image info
    Public deathSourceImageFolder As String = "Deaths Index"

    Public realPropertySourceImageFolder As String = "Real Property"
    Public brandsSourceImageFolder As String = "Brands"
    ''' <summary>
    ''' The trailing backslash lets a file name be appended by plain concatenation. For example,
    ''' "MB\" &amp; "x.tif" gives "MB\x.tif". Path.Combine sees that the separator is already
    ''' present and does not double it.
    ''' </summary>
    Public brandsDestFolder As String = "MB\"

    '################################################################################
    'Doctypes to import for marriages
    '################################################################################
    Public marriagesSourceImageFolder As String = "Marriages"
    ''' <summary>
    ''' Doc type lists are comma-separated with no spaces, so splitting on a comma gives clean
    ''' tokens. Every id in acclaimMarrAppDocTypesToConvert (132, 187, 192) also appears in
    ''' acclaimAllMarriageDocTypesToConvert, which adds 53, 184 and 191.
    ''' </summary>
    Public acclaimMarrAppDocTypesToConvert As String = "132,187,192"
    Public acclaimAllMarriageDocTypesToConvert As String = "53,132,184,187,191,192"
    Public marriageLicenseNumberField As String = "MarriageLicenseId"
    Public marriageAppDateField As String = ""
    Public marriageDateField As String = "MarriageDate"
    ''' <summary>
    ''' marriageStatusField and marriageTypeField point at generic text columns (text07 and Text05)
    ''' whose capitalisation differs. The proof settings below use text03, text04, text08 and text09
    ''' in the same way.
    ''' </summary>
    Public marriageStatusField As String = "text07"
    Public marriageCeremonyCityField As String = ""
    Public marriageCeremonyCountyField As String = ""
    Public marriageCeremonyStateField As String = ""
    Public marriageReturnedDateField As String = ""
    Public marriageReturnedByField As String = ""
    Public marriageReturnedByTitleField As String = ""
    Public marriageResidenceStreetField As String = ""
    Public marriageResidenceCityField As String = ""
    Public marriageResidenceStateField As String = ""
    Public marriageResidenceZipField As String = ""
    Public marriageEffectiveDateField As String = "EffectiveDate"
    Public marriageExpireDateField As String = "ExpireDate"
    Public marriageIssuedDateField As String = "IssueDate"
    Public marriageIssuedByField As String = ""
    Public marriageIssuedByCountyField As String = ""
    Public marriageIssuedByTitleField As String = ""
    Public marriageLocationField As String = ""
    Public marriageRecordedDateField As String = ""
    Public marriageRecordedByField As String = ""
    Public marriageRecordedByTitleField As String = ""
    Public marriageMailtoStreetField As String = "MailbackAgentAddress1"
    Public marriageMailToCityField As String = "MailbackAgentCity"
    Public marriageMailToStateField As String = "MailbackAgentState"
    Public marriageMailToZipField As String = "MailbackAgentZipCode"
    Public marriagePerformedByField As String = ""
    Public marriageTypeField As String = "Text05"
    Public marriageFiveDayWaiverField As String = ""
    Public marriageHadCounselingField As String = ""
    Public marriageAreApplicantsRelatedField As String = ""
    Public marriageHowRelatedField As String = ""
    Public marriageDocRecordDateField As String = ""
    Public marriageDocReturnToField As String = ""
    Public marriageDocReceivedFromField As String = ""
    Public marriageDocBookField As String = ""
    Public marriageDocPageField As String = ""
    Public marriageDocVolField As String = ""
    Public marriageDocPagesField As String = ""
    Public marriageDocNotesField As String = ""
    ''' <summary>
    ''' Party 1 columns carry an A prefix and party 2 columns carry the matching B prefix. Each
    ''' party 1 setting therefore has a twin in the party 2 block, for example AFirstName with
    ''' BFirstName and AMomName with BMomName. Editing one list without the other breaks that
    ''' pairing.
    ''' </summary>
    Public marriagePartyFirstNameField As String = "AFirstName"
    Public marriagePartyMiddleNameField As String = "AMiddleName"
    Public marriagePartyLastNameField As String = "ALastName"
    Public marriagePartySuffixNameField As String = "ASuffix"
    Public marriagePartyAltFirstNameField As String = ""
    Public marriagePartyAltMiddleNameField As String = ""
    Public marriagePartyAltLastNameField As String = ""
    Public marriagePartySSNField As String = "ASsn"
    Public marriagePartyProofTypeIDField As String = ""
    Public marriagePartyProofDescriptionField As String = ""
    Public marriagePartyRaceIDField As String = "ARace"
    Public marriagePartyDOBField As String = "ABirthDate"
    Public marriagePartyBirthNameField As String = "AEducation"
    Public marriagePartyMaidenNameField As String = "AMaidenName"
    Public marriagePartyPOBStateField As String = "ABirthState"
    Public marriagePartyBirthplaceCityField As String = "ABirthCty"
    Public marriagePartyMarriageCountField As String = "APrevMarriageCount"
    Public marriagePartyPrevMarriageLocationField As String = "APrevMarriageEndReason"
    Public marriagePartyDateEndedField As String = "APrevMarriageEndDate"
    Public marriagePartyApproximateEndDateField As String = ""
    Public marriagePartyMaritalStatusField As String = "AMaritalStatus"
    Public marriagePartyStreetField As String = "AResidence"
    Public marriagePartyCityField As String = "AResidenceCity"
    Public marriagePartyStateField As String = "AResidenceState"
    Public marriagePartyZipField As String = "AResidenceZip"
    Public marriagePartyResidenceCountyField As String = "AResidenceCounty"
    Public marriagePartyCollegeField As String = ""
    Public marriagePartyEducationField As String = ""
    Public marriagePartyHasFelonyConvictionField As String = ""
    Public marriagePartyFelonyLocationField As String = ""
    Public marriagePartyCourtTypeField As String = ""
    Public marriagePartyPreviousPartnerField As String = "APreviousSpouseOrPartnerName"
    Public marriagePartyClassificationField As String = ""
    Public marriagePartyGenderField As String = "ASex"
    ''' <summary>
    ''' The proof columns do not follow the A/B prefix pattern. Party 1 uses text08 and text03 here,
    ''' while party 2 uses text09 and text04.
    ''' </summary>
    Public marriagePartyProofAgeField As String = "text08"
    Public marriagePartyProofIDField As String = "text03"
    Public marriagePartyRelatedToApplicantField As String = ""
    Public marriagePartyDelinquentSupportField As String = ""
    Public marriagePartyDivorcedLast30Field As String = ""
    Public marriagePartyEmailAddressField As String = ""
    Public marriagePartyTelephoneField As String = ""
    Public marriagePartyBirthCountyField As String = ""
    Public marriagePartyBirthCityField As String = ""
    Public marriagePartyEitherMarriedField As String = ""
    Public marriagePartyVoluntaryContributionField As String = ""
    Public marriagePartyOtherMarriedField As String = ""
    Public marriagePartyIsFirstMarriageField As String = ""
    Public marriagePartyMotherFullNameField As String = "AMomName"
    Public marriagePartyMotherFirstNameField As String = ""
    Public marriagePartyMotherMiddleNameField As String = ""
    Public marriagePartyMotherLastNameField As String = ""
    Public marriagePartyMotherMaidenNameField As String = ""
    Public marriagePartyMotherPOBField As String = "AMomBirthState"
    Public marriagePartyMotherLocationField As String = "AMomResidence"
    Public marriagePartyMotherAddressField As String = ""
    Public marriagePartyMotherCityField As String = ""
    Public marriagePartyMotherStateField As String = ""
    Public marriagePartyMotherZipField As String = ""
    Public marriagePartyFatherFullNameField As String = "ADadName"
    Public marriagePartyFatherFirstNameField As String = ""
    Public marriagePartyFatherMiddleNameField As String = ""
    Public marriagePartyFatherLastNameField As String = ""
    Public marriagePartyFatherMaidenNameField As String = ""
    Public marriagePartyFatherPOBField As String = "ADadBirthState"
    Public marriagePartyFatherLocationField As String = "ADadResidence"
    Public marriagePartyFatherAddressField As String = ""
    Public marriagePartyFatherCityField As String = ""
    Public marriagePartyFatherStateField As String = ""
    Public marriagePartyFatherZipField As String = ""
    'Party 2
    Public marriageParty2FirstNameField As String = "BFirstName"
    Public marriageParty2MiddleNameField As String = "BMiddleName"
    Public marriageParty2LastNameField As String = "BLastName"
    Public marriageParty2SuffixNameField As String = "BSuffix"
    Public marriageParty2AltFirstNameField As String = ""
    Public marriageParty2AltMiddleNameField As String = ""
    Public marriageParty2AltLastNameField As String = ""
    Public marriageParty2SSNField As String = "BSsn"
    Public marriageParty2ProofTypeIDField As String = ""
    Public marriageParty2ProofDescriptionField As String = ""
    Public marriageParty2RaceIDField As String = "BRace"
    Public marriageParty2DOBField As String = "BBirthDate"
    Public marriageParty2BirthNameField As String = "BEducation"
    Public marriageParty2MaidenNameField As String = "BMaidenName"
    Public marriageParty2POBStateField As String = "BBirthState"
    Public marriageParty2BirthplaceCityField As String = "BBirthCty"
    Public marriageParty2MarriageCountField As String = "BPrevMarriageCount"
    Public marriageParty2PrevMarriageLocationField As String = "BPrevMarriageEndReason"
    Public marriageParty2DateEndedField As String = "BPrevMarriageEndDate"
    Public marriageParty2ApproximateEndDateField As String = ""
    Public marriageParty2MaritalStatusField As String = "BMaritalStatus"
    Public marriageParty2StreetField As String = "BResidence"
    Public marriageParty2CityField As String = "BResidenceCity"
    Public marriageParty2StateField As String = "BResidenceState"
    Public marriageParty2ZipField As String = "BResidenceZip"
    Public marriageParty2ResidenceCountyField As String = "BResidenceCounty"
    Public marriageParty2CollegeField As String = ""
    Public marriageParty2EducationField As String = ""
    ''' <summary>
    ''' These three names start with a capital M, unlike their neighbours. Visual Basic identifiers
    ''' are case-insensitive, so references spelled with a lower-case m still resolve to these
    ''' fields.
    ''' </summary>
    Public MarriageParty2HasFelonyConvictionField As String = ""
    Public MarriageParty2FelonyLocationField As String = ""
    Public MarriageParty2CourtTypeField As String = ""
    Public marriageParty2PreviousPartnerField As String = "BPreviousSpouseOrPartnerName"
    Public marriageParty2ClassificationField As String = ""
    Public marriageParty2GenderField As String = "BSex"
    Public marriageParty2ProofAgeField As String = "text09"
    Public marriageParty2ProofIDField As String = "text04"
    Public marriageParty2RelatedToApplicantField As String = ""
    Public marriageParty2DelinquentSupportField As String = ""
    Public marriageParty2DivorcedLast30Field As String = ""
    Public marriageParty2EmailAddressField As String = ""
    Public marriageParty2TelephoneField As String = ""
    Public marriageParty2BirthCountyField As String = ""
    Public marriageParty2BirthCityField As String = ""
    Public marriageParty2EitherMarriedField As String = ""
    Public marriageParty2VoluntaryContributionField As String = ""
    Public marriageParty2OtherMarriedField As String = ""
    Public marriageParty2IsFirstMarriageField As String = ""
    Public marriageParty2MotherFullNameField As String = "BMomName"
    Public marriageParty2MotherFirstNameField As String = ""
    Public marriageParty2MotherMiddleNameField As String = ""
    Public marriageParty2MotherLastNameField As String = ""
    Public marriageParty2MotherMaidenNameField As String = ""
    Public marriageParty2MotherPOBField As String = "BMomBirthState"
    Public marriageParty2MotherLocationField As String = "BMomResidence"
    Public marriageParty2MotherAddressField As String = ""
    Public marriageParty2MotherCityField As String = ""
    Public marriageParty2MotherStateField As String = ""
    Public marriageParty2MotherZipField As String = ""
    Public marriageParty2FatherFullNameField As String = "BDadName"
    Public marriageParty2FatherFirstNameField As String = ""
    Public marriageParty2FatherMiddleNameField As String = ""
    Public marriageParty2FatherLastNameField As String = ""
    Public marriageParty2FatherMaidenNameField As String = ""
    Public marriageParty2FatherPOBField As String = "BDadBirthState"
    Public marriageParty2FatherLocationField As String = "BDadResidence"
    Public marriageParty2FatherAddressField As String = ""
    Public marriageParty2FatherCityField As String = ""
    Public marriageParty2FatherStateField As String = ""
    Public marriageParty2FatherZipField As String = ""

    '>>-------------WITNESS1
    Public marriageWitness1NameField As String = ""
    Public marriageWitness1FirstNameField As String = ""
    Public marriageWitness1LastNameField As String = ""
    Public marriageWitness1AddressField As String = ""
    Public marriageWitness1CityField As String = ""
    Public marriageWitness1CountyField As String = ""
    Public marriageWitness1StateField As String = ""
    Public marriageWitness1ZipField As String = ""
    Public marriageWitness1PhoneField As String = ""
    '<<--------------------

    '>>-------------WITNESS2
    Public marriageWitness2NameField As String = ""
    Public marriageWitness2FirstNameField As String = ""
    Public marriageWitness2LastNameField As String = ""
    Public marriageWitness2AddressField As String = ""
    Public marriageWitness2CityField As String = ""
    Public marriageWitness2CountyField As String = ""
    Public marriageWitness2StateField As String = ""
    Public marriageWitness2ZipField As String = ""
    Public marriageWitness2PhoneField As String = ""
    '<<-------------------- 

    '>>--------------OFFICIENT
    Public marriageOfficientNameField As String = ""
    Public marriageOfficientFirstNameField As String = ""
    Public marriageOfficientLastNameField As String = ""
    Public marriageOfficientTitleField As String = ""
    Public marriageOfficientAddressField As String = ""
    Public marriageOfficientCityField As String = ""
    Public marriageOfficientCountyField As String = ""
    Public marriageOfficientStateField As String = ""
    Public marriageOfficientZipField As String = ""
    Public marriageOfficientCredentialsField As String = ""
    Public marriageOfficientPhoneField As String = ""

    '<<-------------------

    'Historical index constants
    Public sHIListingNameFromField As String = ""
    Public sHIListingNameToField As String = ""
    Public sHIImagePathField As String = ""
    Public sHIFileNameField As String = ""
    Public sHIPageNumberField As String = ""
    Public sHIParentField As String = ""

    'Birth cert constants
    Public birthKeyField As String = ""
    Public birthLastNameField As String = ""
    Public birthFirstNameField As String = ""
    Public birthMiddleNameField As String = ""
    Public birthDOBField As String = ""
    Public birthDODField As String = ""
    Public birthFatherNameField As String = ""
    Public birthMotherNameField As String = ""
    Public birthSexField As String = ""
    Public birthPrintCountField As String = ""
    Public birthStolenField As String = ""
    Public birthImageFlagField As String = ""
    Public birthCertNumField As String = ""
    Public birthCountyField As String = ""
    Public birthCityField As String = ""
    Public birthAlertField As String = ""
    Public birthAlertMsgField As String = ""
    Public birthRaceField As String = ""
    Public birthAmendmentField As String = ""
    Public birthImageKeyField As String = ""
    Public birthRecNumField As String = ""
    Public birthDateEnteredField As String = ""
    Public birthDocTypeField As String = ""
    Public birthDocBookField As String = ""
    Public birthDocPageField As String = ""
    Public birthDocVolCertField As String = ""
    Public birthDocFileNumberField As String = ""
    Public birthDocReturnDateField As String = ""
    Public birthDocReturnToField As String = ""
    Public birthDocReturnAddress1Field As String = ""
    Public birthDocReturnAddress2Field As String = ""
    Public birthDocReturnCityField As String = ""
    Public birthDocReturnStateField As String = ""
    Public birthDocReturnZipField As String = ""
    Public birthDocReceivedFromField As String = ""
    Public birthDocPagesField As String = ""
    Public birthDocCommentsField As String = ""

    'Death cert constants
    Public deathLastNameField As String = ""
    Public deathFirstNameField As String = ""
    Public deathMiddleNameField As String = ""
    Public deathSexField As String = ""
    Public deathRaceField As String = ""
    Public deathFatherNameField As String = ""
    Public deathMotherNameField As String = ""
    Public deathImageKeyField As String = ""
    Public deathAmendmentField As String = ""
    Public deathDODField As String = ""
    Public deathSSNField As String = ""
    Public deathDOBField As String = ""
    Public deathCertNumField As String = ""
    Public deathFullNameField As String = ""
    Public deathImageFlgField As String = ""
    Public deathDisinterDateField As String = ""
    Public deathImageFlg2Field As String = ""
    Public deathImageKey2Field As String = ""
    Public deathYearsField As String = ""
    Public deathMonthsField As String = ""
    Public deathHrsField As String = ""
    Public deathMinsField As String = ""
    Public deathCityField As String = ""
    Public deathPlaceField As String = ""
    Public deathCountyField As String = ""
    Public deathCemeteryField As String = ""
    Public deathPlotField As String = ""
    Public deathOccupationField As String = ""
    Public deathAddressField As String = ""
    Public deathInformantField As String = ""
    Public deathMaidenNameField As String = ""
    Public deathDocNumField As String = ""
    Public deathRecDateField As String = ""
    Public deathDocTypeField As String = ""
    Public deathDocBookField As String = ""
    Public deathDocPageField As String = ""
    Public deathDocVolCertField As String = ""
    Public deathDocFileNumberField As String = ""
    Public deathDocReturnDateField As String = ""
    Public deathDocReturnToField As String = ""
    Public deathDocReturnAddress1Field As String = ""
    Public deathDocReturnAddress2Field As String = ""
    Public deathDocReturnCityField As String = ""
    Public deathDocReturnStateField As String = ""
    Public deathDocReturnZipField As String = ""
    Public deathDocReceivedFromField As String = ""
    Public deathDocPagesField As String = ""
    Public deathCommentsField As String = ""
    'Brand constants
    Public brandsDocNumField As String = ""
    Public brandsIdField As String = ""
    Public brandsInstrumentTypeName As String = ""
    Public brandsSourceFolder As String = ""
    Public brandsFileDateField As Object = ""
    Public brandsBookField As String = ""
    Public brandsPageField As String = ""
    Public brandsVolCertField As String = ""
    Public brandsPagesField As String = ""
    Public brandsDocumentDateField As String = ""
    Public brandsValidationDateField As String = ""
    Public brandsOwnerNameField As String = ""
    Public brandsReturnToField As String = ""
    Public brandsReturnAdd1Field As String = ""
    Public brandsReturnAdd2Field As String = ""
    Public brandsReturnAdd3Field As String = ""
    Public brandsReturnCityField As String = ""
    Public brandsReturnStateField As String = ""
    Public brandsReturnZipField As String = ""
    Public brandsReturnDateField As String = ""
    Public brandsFeeField As String = ""
    Public brandsPhoneField As String = ""
    Public brandsEmailField As String = ""
    Public brandsAgentNameField As String = ""
    Public brandsCommentsField As String = ""

    'Brand custom fields
    Public brandsCustomFieldGroupName As String = ""
    Public brandsBrandNameField As String = ""
    Public brandsNameCustomFieldName As String = ""
    Public brandsLetterFieldName As String = ""
    Public brandsLetterCustomFieldName As String = ""
    Public brandsNumbersFieldName As String = ""
    Public brandsNumberCustomFieldName As String = ""
    Public brandsCharacterFieldName As String = ""
    Public brandsCharacterCustomFieldName As String = ""
    Public brandsRanchFieldName As String = ""
    Public brandsRanchCustomFieldName As String = ""
    Public brandsTransferredToFieldName As String = ""
    Public brandsTransferredToCustomFieldName As String = ""
    Public brandsTransferredFromFieldName As String = ""
    Public brandsTransferredFromCustomFieldName As String = ""
    Public brandsFileDateCustomFieldName As String = ""
    Public brandsTransferDateField As String = ""
    Public brandsTransferDateCustomField As String = ""
    Public brandsAnimalTypeField As String = ""
    Public brandsAnimalTypeCustomField As String = ""
    Public brandsAnimalSexField As String = ""
    Public brandsAnimalSexCustomField As String = ""
    Public brandsEarMarkField As String = ""
    Public brandsEarMarkCustomField As String = ""
    Public brandsSide1Field As String = ""
    Public brandsSide1CustomField As String = ""
    Public brandsSide2Field As String = ""
    Public brandsSide2CustomField As String = ""
    Public brandsLocation1FieldName As String = ""
    Public brandsLocation1CustomFieldName As String = ""
    Public brandsLocation2FieldName As String = ""
    Public brandsLocation2CustomFieldName As String = ""

    'variables
    Private filesProcessed As Integer = 0
    Private totalFileCount As Integer = 0
    Public sDestPath As String = ""
    ''' <summary>
    ''' Maps an integer key to a string. Reading a missing key through the indexer throws
    ''' KeyNotFoundException, so lookups that may miss need ContainsKey or TryGetValue.
    ''' </summary>
    Public volumeDictionary As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Has no initializer, so it holds the default value of CopyOrMoveImage until something assigns
    ''' it.
    ''' </summary>
    Public copyMoveType As CopyOrMoveImage
    Public intDailyNoDocType As Integer = 0
    Public intDailyNoDocNum As Integer = 0
    Public intNonClerkRecorderImagePath As Integer = 0
    ''' <summary>
    ''' Dim at module level makes these three Private to modMain. Because a field is not
    ''' type-inferred, leaving out an As clause types them as Object, so each holds a boxed empty
    ''' string at the start.
    ''' </summary>
    Dim sLastImageFile = ""
    Dim sLastDocNum = ""
    Dim sLastBusName = ""
    ''' <summary>
    ''' Skip and mismatch tallies are Public integers starting at zero. They are shared, so they
    ''' accumulate across everything processed in the run until some code assigns them again.
    ''' </summary>
    Public intDuplicateRecptNumsSkipped As Integer = 0
    Public intTotalAlreadyExistsRecptNumsSkipped As Integer = 0
    Public intGrantorMismatches As Integer = 0
    Public intGranteeMismatches As Integer = 0
    Public intDateMismatches As Integer = 0
    Public intDocTypeMismatches As Integer = 0
    ''' <summary>
    ''' Dim makes these Private to modMain as well. Unlike the three fields above, they carry As
    ''' Integer and so are typed Integer, starting at zero.
    ''' </summary>
    Dim iLastDocID As Integer = 0
    Dim docRecCount As Integer = 0
    ''' <summary>
    ''' Both dictionaries use the default string comparer, which is ordinal and case-sensitive, so
    ''' "DEED" and "Deed" are different keys. Add throws ArgumentException on a duplicate key, while
    ''' the indexer overwrites the existing entry.
    ''' </summary>
    Public docTranslationDictionary As New Dictionary(Of String, String)
    Public existingDocTypeDictionary As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Private list that starts empty. A List keeps duplicates, so the same id added twice appears
    ''' twice unless the caller checks Contains first.
    ''' </summary>
    Private parentTocIdList As New List(Of Integer)
    ''' <summary>
    ''' Public per-category counters starting at zero, kept as four separate fields so each category
    ''' is tallied on its own.
    ''' </summary>
    Public intDailyRecDeaths As Integer = 0
    Public intDailyRecMilitary As Integer = 0
    Public intDailyRecMarrLicense As Integer = 0
    Public intDailyRecOther As Integer = 0

    'laserfiche folders
    Private sLFDeathInstrumentName As String = "DEATH CERTIFICATE"
    Private sLFDeathInstCode As String = "DC"
    Private sLFDepositPlatInstrumentName As String = "DEPOSIT PLATS"
    Private sLFDepositPlatInstCode As String = "DP"
    Private sLFMarriageApplicationInstrumentName As String = "MARRIAGE LICENSE APPLICATION AND RELATED DOCS"
    Private sLFMarriageApplicationInstCode As String = "MLAPP DOCS"
    Private sLFMarriageLicenseInstrumentName As String = "MARRIAGE LICENSE-ML"
    Private sLFMarriageLicenseInstCode As String = "ML"
    Private sLFMilitaryInstrumentName As String = "MILITARY DISCHARGE"
    Private sLFMilitaryInstCode As String = "MDS"
    Private sLFPlatInstrumentName As String = "PLAT"
    Private sLFPlatInstCode As String = "PLT"
    ''' <summary>
    ''' Fixed integer ids, one for each folder named in its identifier. They are Private fields
    ''' rather than constants, their values are written here as literals, and none is derived from
    ''' another.
    ''' </summary>
    Private intDailyRecordingsId As Integer = 9903108
    Private intDeathCertsId As Integer = 4835318
    Private intDepositPlatsId As Integer = 4943561
    Private intGrantorGranteeIndexId As Integer = 4854982
    Private intMarriageApplicationsId As Integer = 4792936
    Private intMarriageLicensesId As Integer = 5651914
    Private intMilitaryDischargesId As Integer = 4835231
    Private intMiscellaneousIndexId As Integer = 4038970
    Private intOldMarriageLicensesIndexId As Integer = 4268853
    Private intOldMarriageLicensesId As Integer = 5653538
    Private intPlatsId As Integer = 4835715
    Private intReceptionBooksId As Integer = 4794040

    'document info laserfiche folder field id's
    Private intLFReceptNumPropId As Integer = 712
    Private intLFPlatNoPropId As Integer = 777
    Private intLFLicenseNoPropId As Integer = 759
    ''' <summary>
    ''' Several items have two ids here. Record date is intLFRecDatePropId and
    ''' intLFRecDateTxtPropId, book is intLFBookPropId and intLFBookNoPropId, page is
    ''' intLFPagePropId and intLFPageNoPropId, and the begin and end dates each have a second id
    ''' below.
    ''' </summary>
    Private intLFRecDatePropId As Integer = 14
    Private intLFRecDateTxtPropId As Integer = 815
    Private intLFDocTypePropId As Integer = 776
    Private intLFBookPropId As Integer = 50
    Private intLFPagePropId As Integer = 55
    Private intLFBookNoPropId As Integer = 718
    Private intLFPageNoPropId As Integer = 724
    Private intLFGrantorsPropId As Integer = 774
    Private intLFGranteesPropId As Integer = 775
    Private intLFPVSEQPropId As Integer = 707
    Private intLFCommentsPropId As Integer = 603
    Private intLFApplicationNumberPropId As Integer = 773
    Private intLFIdNumPropId As Integer = 755
    Private intLFGroomPropId As Integer = 756
    Private intLFBridePropId As Integer = 757

    ''' <summary>
    ''' Ids for the quarter section, section, township, range, subdivision, surveyor and company
    ''' items. Each one pairs with a same-named string holder in the plat block further down.
    ''' </summary>
    Private intLFQuarterSecPropId As Integer = 778
    Private intLFSectionPropId As Integer = 845
    Private intLFTownshipPropId As Integer = 846
    Private intLFRangePropId As Integer = 847
    Private intLFSubDivisionOtherPropId As Integer = 782
    Private intLFSurveyorPropId As Integer = 783
    Private intLFCompanyPropId As Integer = 784

    ''' <summary>
    ''' intLFGGTypePropId, intLFMiscTypePropId and intLFOMITypePropId are three separate type ids.
    ''' The year, alpha and index-name ids sit in the same group.
    ''' </summary>
    Private intLFSecUPropId As Integer = 785
    Private intLFGGTypePropId As Integer = 719
    Private intLFMiscTypePropId As Integer = 737
    Private intLFOMITypePropId As Integer = 725
    Private intLFYearPropId As Integer = 758
    Private intLFAlphaPropId As Integer = 717
    Private intLFIndexNamePropId As Integer = 723

    Private intLFBegDatePropId As Integer = 49
    Private intLFBegDate2PropId As Integer = 720
    Private intLFEndDatePropId As Integer = 51
    Private intLFEndDate2PropId As Integer = 721
    ''' <summary>
    ''' The begin and end ids come as a pair and match the sLFBegReceptNo and sLFEndReceptNo holders
    ''' below.
    ''' </summary>
    Private intLFBegReceptNoPropID As Integer = 801
    Private intLFEndReceptNoPropID As Integer = 802

    ''' <summary>
    ''' Working values that pair with the property ids above, for example sLFReceptNum with
    ''' intLFReceptNumPropId. Being module-level, each keeps its last value until reassigned, so a
    ''' value from one record is still present while the next record is being filled.
    ''' </summary>
    Private sLFReceptNum As String = ""
    ''' <summary>
    ''' Has no initializer, so it starts as Date.MinValue (midnight at the start of year 1) rather
    ''' than DEFAULT_DATE. It is the Date counterpart of the text held in sLFRecDateTxt.
    ''' </summary>
    Private dtLFRecDate As Date
    Private sLFRecDateTxt As String = ""
    Private sLFBook As String = ""
    Private sLFPage As String = ""
    Private sLFGrantors As String = ""
    Private sLFGrantees As String = ""
    Private sLFDocType As String = ""
    Private sLFPVSEQ As String = ""
    Private sLFComments As String = ""

    ''' <summary>
    ''' Plat and survey holders, one for each of the ids from intLFPlatNoPropId through
    ''' intLFSecUPropId. All are text, including section, township and range.
    ''' </summary>
    Private sLFPlatNo As String = ""
    Private sLFQuarterSec As String = ""
    Private sLFSection As String = ""
    Private sLFTownship As String = ""
    Private sLFRange As String = ""
    Private sLFSubDivisionOther As String = ""
    Private sLFSurveyor As String = ""
    Private sLFCompany As String = ""
    Private sLFSecU As String = ""

    ''' <summary>
    ''' Holders for the application-number and id-number items, matching
    ''' intLFApplicationNumberPropId and intLFIdNumPropId.
    ''' </summary>
    Private sLFApplicationNumber As String = ""
    Private sLFIdNum As String = ""

    ''' <summary>
    ''' sLFBegDate and sLFEndDate hold dates as strings, unlike dtLFRecDate, so any date comparison
    ''' on them needs parsing first.
    ''' </summary>
    Private sLFYear As String = ""
    Private sLFAlpha As String = ""
    Private sLFType As String = ""
    Private sLFBegDate As String = ""
    Private sLFEndDate As String = ""
    Private sLFIndexName As String = ""
    Private sLFBegReceptNo As String = ""
    Private sLFEndReceptNo As String = ""

End Module
