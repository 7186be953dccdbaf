' Builds one marriage license record from setter calls and returns it from Validate. Text setters
' cut each value through CutToLength, dates go through CheckedDate, and the marriage date goes
' through DefaultIfBefore with a default supplied by the caller. Only the ceremony state is
' converted here, by StateIDOf over the given connection. The residence and mail-to states and the
' recorded-by and returned-by values arrive as ids and are stored as given. Each setter writes its
' own property, so the calling order does not matter.
Imports System.Data.SqlClient
Imports ConversionStorage.Domain

''' <summary>
''' Builds a MarriageLicense; text is cleaned and cut to its column, dates are checked and state
''' abbreviations become state ids.
''' </summary>
Public Class MarriageLicensesValidator

    ''' <summary>
    ''' The license every setter fills. Nothing resets it, so one validator serves one license.
    ''' </summary>
    Private mLicense As New MarriageLicense()

    Public Sub setDocID(ByVal iDocID As Integer)
        mLicense.DocID = iDocID
    End Sub

    ''' <summary>
    ''' DocID and RecordedDocID are separate ids, and both are stored without checks.
    ''' </summary>
    Public Sub setRecordedDocID(ByVal iRecordedDocID As Integer)
        mLicense.RecordedDocID = iRecordedDocID
    End Sub

    Public Sub setLicenseNumber(ByVal sLicenseNumber As String)
        ' The license number is passed with Nothing for the log list and template. The other text
        ' setters receive the caller's logs.
        mLicense.LicenseNumber = CutToLength(sLicenseNumber, 50, "License number", Nothing, Nothing)
    End Sub

    Public Sub setRecordedDate(ByVal dtRecordedDate As Date, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLicense.RecordedDate = CheckedDate(dtRecordedDate, "Recorded date", logs, logTemplate)
    End Sub

    ''' <summary>
    ''' An empty marriage date, or one before dtDefault, becomes dtDefault.
    ''' </summary>
    Public Sub setMarriageDate(ByVal dtMarriageDate As Date, ByVal dtDefault As Date, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Only the marriage date gets a default. Recorded, application, issue and returned dates
        ' go through CheckedDate with no fallback value.
        mLicense.MarriageDate = DefaultIfBefore(dtMarriageDate, dtDefault, "Marriage date", logs, logTemplate)
    End Sub

    Public Sub setApplicationDate(ByVal dtApplicationDate As Date, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLicense.ApplicationDate = CheckedDate(dtApplicationDate, "Application date", logs, logTemplate)
    End Sub

    Public Sub setIssueDate(ByVal dtIssueDate As Date, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLicense.IssueDate = CheckedDate(dtIssueDate, "Issue date", logs, logTemplate)
    End Sub

    Public Sub setReturnedDate(ByVal dtReturnedDate As Date, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLicense.ReturnedDate = CheckedDate(dtReturnedDate, "Returned date", logs, logTemplate)
    End Sub

    Public Sub setRecordedBy(ByVal iRecordedBy As Integer, ByVal con As SqlConnection, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' The id is stored as given, with no lookup.
        mLicense.RecordedBy = iRecordedBy
    End Sub

    Public Sub setRecordedByTitle(ByVal sTitle As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' The recorded-by and returned-by titles use 100 character columns, separate from their
        ' ids.
        mLicense.RecordedByTitle = CutToLength(sTitle, 100, "Recorded by title", logs, logTemplate)
    End Sub

    Public Sub setReturnedBy(ByVal iReturnedBy As Integer, ByVal con As SqlConnection, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLicense.ReturnedBy = iReturnedBy
    End Sub

    Public Sub setReturnedByTitle(ByVal sTitle As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLicense.ReturnedByTitle = CutToLength(sTitle, 100, "Returned by title", logs, logTemplate)
    End Sub

    Public Sub setCeremonyPerformedBy(ByVal sName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLicense.CeremonyPerformedBy = CutToLength(sName, 255, "Ceremony performed by", logs, logTemplate)
    End Sub

    Public Sub setCeremonyCounty(ByVal sCounty As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLicense.CeremonyCounty = CutToLength(sCounty, 100, "Ceremony county", logs, logTemplate)
    End Sub

    Public Sub setCeremonyCity(ByVal sCity As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLicense.CeremonyCity = CutToLength(sCity, 100, "Ceremony city", logs, logTemplate)
    End Sub

    ''' <summary>
    ''' A state abbreviation, stored as its state id.
    ''' </summary>
    Public Sub setCeremonyState(ByVal sState As String, ByVal con As SqlConnection, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' StateIDOf receives the connection, the abbreviation, the label and the logs, and its
        ' result is what the license keeps.
        mLicense.CeremonyState = StateIDOf(con, sState, "Ceremony state", logs, logTemplate)
    End Sub

    Public Sub setMarriageType(ByVal sMarriageType As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLicense.MarriageType = CutToLength(sMarriageType, 50, "Marriage type", logs, logTemplate)
    End Sub

    Public Sub setMarriageLocation(ByVal sLocation As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLicense.MarriageLocation = CutToLength(sLocation, 255, "Marriage location", logs, logTemplate)
    End Sub

    Public Sub setIssuedByCounty(ByVal sCounty As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLicense.IssuedByCounty = CutToLength(sCounty, 100, "Issued by county", logs, logTemplate)
    End Sub

    Public Sub setIssuedByTitle(ByVal sTitle As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLicense.IssuedByTitle = CutToLength(sTitle, 100, "Issued by title", logs, logTemplate)
    End Sub

    Public Sub setResidenceStreet(ByVal sStreet As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLicense.ResidenceStreet = CutToLength(sStreet, 255, "Residence street", logs, logTemplate)
    End Sub

    Public Sub setResidenceCity(ByVal sCity As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLicense.ResidenceCity = CutToLength(sCity, 100, "Residence city", logs, logTemplate)
    End Sub

    ''' <summary>
    ''' A state id (callers look the abbreviation up).
    ''' </summary>
    Public Sub setResidenceState(ByVal iStateID As Integer, ByVal con As SqlConnection, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Unlike setCeremonyState, this setter and setMailToState take the id itself, so the
        ' lookup happens before the call.
        mLicense.ResidenceState = iStateID
    End Sub

    Public Sub setResidenceZip(ByVal sZip As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Zip columns here allow 20 characters, city and county columns 100, and streets and
        ' locations 255.
        mLicense.ResidenceZip = CutToLength(sZip, 20, "Residence zip", logs, logTemplate)
    End Sub

    Public Sub setMailToStreet(ByVal sStreet As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLicense.MailToStreet = CutToLength(sStreet, 255, "Mail to street", logs, logTemplate)
    End Sub

    Public Sub setMailToCity(ByVal sCity As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLicense.MailToCity = CutToLength(sCity, 100, "Mail to city", logs, logTemplate)
    End Sub

    ''' <summary>
    ''' A state id (callers look the abbreviation up).
    ''' </summary>
    Public Sub setMailToState(ByVal iStateID As Integer, ByVal con As SqlConnection, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLicense.MailToState = iStateID
    End Sub

    Public Sub setMailToZip(ByVal sZip As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLicense.MailToZip = CutToLength(sZip, 20, "Mail to zip", logs, logTemplate)
    End Sub

    Public Sub setMaritalStatus(ByVal sStatus As String, Optional ByVal logs As List(Of ConversionLog) = Nothing, Optional ByVal logTemplate As ConversionLog = Nothing)
        ' Logs and template default to Nothing, so a caller may set marital status without any log
        ' list.
        mLicense.MaritalStatus = CutToLength(sStatus, 50, "Marital status", logs, logTemplate)
    End Sub

    ''' <summary>
    ''' The two flag setters take no logs and store the value as given.
    ''' </summary>
    Public Sub setFiveDayWaiver(ByVal bFiveDayWaiver As Boolean)
        mLicense.FiveDayWaiver = bFiveDayWaiver
    End Sub

    Public Sub setHadCounseling(ByVal bHadCounseling As Boolean)
        mLicense.HadCounseling = bHadCounseling
    End Sub

    Public Sub setAreApplicantsRelated(ByVal bRelated As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLicense.AreApplicantsRelated = bRelated
    End Sub

    Public Sub setHowRelated(ByVal sHowRelated As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' How related is free text up to 255 characters. It is set independently of
        ' AreApplicantsRelated, and neither setter reads the other.
        mLicense.HowRelated = CutToLength(sHowRelated, 255, "How related", logs, logTemplate)
    End Sub

    Public Function Validate() As MarriageLicense
        ' Returns the license as filled, with no required-field check, so properties never set
        ' keep their initial values.
        Return mLicense
    End Function

End Class
