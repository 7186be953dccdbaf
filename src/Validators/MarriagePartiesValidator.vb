' Builds one marriage party, the bride or the groom, for a license. Text setters pass each value
' to CutToLength with its column length, its label and the caller's logs. The two date setters go
' through CheckedDate without logs, and ids, counts and flags are stored as given. The state and
' place-of-birth setters take state ids, not abbreviations. Setters write separate properties in
' any order, and Validate then returns the party.
Imports System.Data.SqlClient
Imports ConversionStorage.Domain

''' <summary>
''' Builds a MarriageParty (the bride or groom of a license); text is cleaned and cut to its column.
''' </summary>
Public Class MarriagePartiesValidator

    ''' <summary>
    ''' Inside this class the name Type means this enum and hides System.Type, so code here that
    ''' needs System.Type must qualify it. Under the default numbering Bride is 0 and Groom 1, so
    ''' reordering the members changes their values.
    ''' </summary>
    Public Enum Type
        Bride
        Groom
    End Enum

    ''' <summary>
    ''' The party every setter fills. Nothing resets it, so a bride and a groom need two validators.
    ''' </summary>
    Private mParty As New MarriageParty()

    Public Sub setLicenseID(ByVal iLicenseID As Integer?)
        ' LicenseID is nullable, so Nothing can be passed and is stored as Nothing.
        mParty.LicenseID = iLicenseID
    End Sub

    Public Sub setType(ByVal ePartyType As Type)
        mParty.Type = ePartyType
    End Sub

    Public Sub setProofDescription(ByVal sProofDescription As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Proof description is free text up to 255 characters. The proof type and age are set
        ' separately as integers further down.
        mParty.ProofDescription = CutToLength(sProofDescription, 255, "Proof description", logs, logTemplate)
    End Sub

    Public Sub setFirstName(ByVal sFirstName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.FirstName = CutToLength(sFirstName, 100, "First name", logs, logTemplate)
    End Sub

    Public Sub setMiddleName(ByVal sMiddleName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.MiddleName = CutToLength(sMiddleName, 100, "Middle name", logs, logTemplate)
    End Sub

    Public Sub setLastName(ByVal sLastName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.LastName = CutToLength(sLastName, 100, "Last name", logs, logTemplate)
    End Sub

    Public Sub setSuffix(ByVal sSuffix As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Suffix, SSN, gender and zip share the 20 character width. Most name fields use 100.
        mParty.Suffix = CutToLength(sSuffix, 20, "Suffix", logs, logTemplate)
    End Sub

    Public Sub setAltFirstName(ByVal sAltFirstName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.AltFirstName = CutToLength(sAltFirstName, 100, "Alternate first name", logs, logTemplate)
    End Sub

    Public Sub setAltMiddleName(ByVal sAltMiddleName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.AltMiddleName = CutToLength(sAltMiddleName, 100, "Alternate middle name", logs, logTemplate)
    End Sub

    Public Sub setAltLastName(ByVal sAltLastName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.AltLastName = CutToLength(sAltLastName, 100, "Alternate last name", logs, logTemplate)
    End Sub

    Public Sub setBirthName(ByVal sBirthName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Birth name gets 255 characters, while maiden name and the alternate names get 100.
        mParty.BirthName = CutToLength(sBirthName, 255, "Birth name", logs, logTemplate)
    End Sub

    Public Sub setMaidenName(ByVal sMaidenName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.MaidenName = CutToLength(sMaidenName, 100, "Maiden name", logs, logTemplate)
    End Sub

    Public Sub setSSN(ByVal sSSN As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.SSN = CutToLength(sSSN, 20, "SSN", logs, logTemplate)
    End Sub

    Public Sub setBirthplace(ByVal sBirthplace As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Birthplace is free text up to 255 characters, separate from BirthCity, BirthCounty and
        ' the POB state id.
        mParty.Birthplace = CutToLength(sBirthplace, 255, "Birthplace", logs, logTemplate)
    End Sub

    Public Sub setBirthCity(ByVal sBirthCity As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.BirthCity = CutToLength(sBirthCity, 100, "Birth city", logs, logTemplate)
    End Sub

    Public Sub setBirthCounty(ByVal sBirthCounty As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.BirthCounty = CutToLength(sBirthCounty, 100, "Birth county", logs, logTemplate)
    End Sub

    Public Sub setStreet(ByVal sStreet As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.Street = CutToLength(sStreet, 255, "Street", logs, logTemplate)
    End Sub

    Public Sub setCity(ByVal sCity As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.City = CutToLength(sCity, 100, "City", logs, logTemplate)
    End Sub

    Public Sub setZip(ByVal sZip As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Street allows 255 characters, city and residence county 100, and zip 20.
        mParty.Zip = CutToLength(sZip, 20, "Zip", logs, logTemplate)
    End Sub

    Public Sub setResidenceCounty(ByVal sResidenceCounty As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.ResidenceCounty = CutToLength(sResidenceCounty, 100, "Residence county", logs, logTemplate)
    End Sub

    Public Sub setTelephoneNumber(ByVal sTelephoneNumber As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Telephone number allows 50 characters and email address 255.
        mParty.TelephoneNumber = CutToLength(sTelephoneNumber, 50, "Telephone number", logs, logTemplate)
    End Sub

    Public Sub setEmailAddress(ByVal sEmailAddress As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.EmailAddress = CutToLength(sEmailAddress, 255, "Email address", logs, logTemplate)
    End Sub

    Public Sub setGender(ByVal sGender As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.Gender = CutToLength(sGender, 20, "Gender", logs, logTemplate)
    End Sub

    Public Sub setPrevMarriageLocation(ByVal sPrevMarriageLocation As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Previous marriage location and previous partner are 255 character text fields.
        mParty.PrevMarriageLocation = CutToLength(sPrevMarriageLocation, 255, "Previous marriage location", logs, logTemplate)
    End Sub

    Public Sub setApproximateEndDate(ByVal sApproximateEndDate As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' The approximate end date stays text, cut to 50 characters and never parsed. DateEnded
        ' below is a checked Date.
        mParty.ApproximateEndDate = CutToLength(sApproximateEndDate, 50, "Approximate end date", logs, logTemplate)
    End Sub

    Public Sub setPreviousPartner(ByVal sPreviousPartner As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.PreviousPartner = CutToLength(sPreviousPartner, 255, "Previous partner", logs, logTemplate)
    End Sub

    Public Sub setFelonyLocation(ByVal sFelonyLocation As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.FelonyLocation = CutToLength(sFelonyLocation, 255, "Felony location", logs, logTemplate)
    End Sub

    Public Sub setCourtType(ByVal sCourtType As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.CourtType = CutToLength(sCourtType, 50, "Court type", logs, logTemplate)
    End Sub

    Public Sub setProofTypeID(ByVal iProofTypeID As Integer, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' ProofTypeID, ProofAge and Classification are stored as given; no lookup or range check
        ' happens here.
        mParty.ProofTypeID = iProofTypeID
    End Sub

    Public Sub setProofAge(ByVal iProofAge As Integer, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.ProofAge = iProofAge
    End Sub

    Public Sub setClassification(ByVal iClassification As Integer, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.Classification = iClassification
    End Sub

    ''' <summary>
    ''' A state id (callers look the abbreviation up).
    ''' </summary>
    Public Sub setState(ByVal iStateID As Integer, ByVal con As SqlConnection, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' The state id is stored as passed, with no lookup in this setter.
        mParty.State = iStateID
    End Sub

    ''' <summary>
    ''' The state id of the place of birth.
    ''' </summary>
    Public Sub setPOB(ByVal iStateID As Integer, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Place of birth is kept as a state id, alongside the free-text Birthplace and BirthCity.
        mParty.POB = iStateID
    End Sub

    Public Sub setEndReasonID(ByVal iEndReasonID As Integer, Optional ByVal logs As List(Of ConversionLog) = Nothing, Optional ByVal logTemplate As ConversionLog = Nothing)
        ' Logs and template default to Nothing, so the end reason can be set with only the id.
        mParty.EndReasonID = iEndReasonID
    End Sub

    Public Sub setRaceID(ByVal iRaceID As Integer)
        ' The race, marriage count, college and education setters take no logs and store the
        ' number as given, so 0 stays 0.
        mParty.RaceID = iRaceID
    End Sub

    Public Sub setMarriageCount(ByVal iMarriageCount As Integer)
        mParty.MarriageCount = iMarriageCount
    End Sub

    Public Sub setCollege(ByVal iCollege As Integer)
        mParty.College = iCollege
    End Sub

    Public Sub setEducation(ByVal iEducation As Integer)
        mParty.Education = iEducation
    End Sub

    Public Sub setDOB(ByVal dtDOB As Date)
        ' Both party dates go through CheckedDate with Nothing for logs and template, so no log
        ' list of the caller is passed.
        mParty.DOB = CheckedDate(dtDOB, "Date of birth", Nothing, Nothing)
    End Sub

    Public Sub setDateEnded(ByVal dtDateEnded As Date)
        mParty.DateEnded = CheckedDate(dtDateEnded, "Date ended", Nothing, Nothing)
    End Sub

    Public Sub setHasFelonyConviction(ByVal bValue As Boolean)
        ' HasFelonyConviction takes no logs, unlike the flag setters below. FelonyLocation and
        ' CourtType are set separately as text.
        mParty.HasFelonyConviction = bValue
    End Sub

    Public Sub setIsFirstMarriage(ByVal bValue As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.IsFirstMarriage = bValue
    End Sub

    Public Sub setOtherNotMarried(ByVal bValue As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.OtherNotMarried = bValue
    End Sub

    Public Sub setVoluntaryContribution(ByVal bValue As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.VoluntaryContribution = bValue
    End Sub

    Public Sub setEitherMarried(ByVal bValue As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.EitherMarried = bValue
    End Sub

    Public Sub setRelatedToApplicant(ByVal bValue As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.RelatedToApplicant = bValue
    End Sub

    Public Sub setDelinquentSupport(ByVal bValue As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.DelinquentSupport = bValue
    End Sub

    Public Sub setDivorcedLast30(ByVal bValue As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Each flag is stored as given. No flag is compared with another, such as IsFirstMarriage
        ' with a DateEnded that has been set.
        mParty.DivorcedLast30 = bValue
    End Sub

    Public Function Validate() As MarriageParty
        ' Returns the party as filled, with no required-field check, so unset properties keep
        ' their initial values.
        Return mParty
    End Function

End Class
