' Assembles a Document and the DocumentInstrument that links it to an instrument. Text setters go
' through CutToLength or cleanText, and date setters go through CheckedDate or DefaultIfBefore,
' each passing on the caller's logs and logTemplate. The instrument id comes from a database
' lookup and is kept apart from the document in iInstrumentID. ValidateDocInstrument takes the
' document id as a parameter and reads Book, Page and Volume back from the document, so those
' setters and an instrument setter must run before it.
Imports System.Data.SqlClient
Imports ConversionStorage.Domain

''' <summary>
''' Builds a Document and its DocumentInstrument. Text is cleaned and cut to its column size, dates
''' are checked, the instrument is looked up; each change or rejection is logged.
''' </summary>
Public Class DocumentsValidator

    ''' <summary>
    ''' The document every setter writes into. Nothing resets it, so one validator serves one
    ''' document.
    ''' </summary>
    Private mDocument As New Document()
    ''' <summary>
    ''' Id from the last call to setInstrumentCode or setInstrumentName. It is 0 when neither was
    ''' called or a lookup gave 0, and ValidateDocInstrument passes on whatever it holds.
    ''' </summary>
    Private iInstrumentID As Integer

    Public Sub setDepartmentID(ByVal iDepartmentID As Integer)
        mDocument.DepartmentID = iDepartmentID
    End Sub

    ''' <summary>
    ''' The number as the caller cleaned it (callers reject a number with a space).
    ''' </summary>
    Public Sub setDocNumber(ByVal sDocNumber As String)
        ' Stored without CutToLength or cleanText, unlike the other text fields, so the caller's
        ' value reaches the document unchanged.
        mDocument.DocNumber = sDocNumber
    End Sub

    ''' <summary>
    ''' An empty recording date, or one before dtDefault, becomes dtDefault.
    ''' </summary>
    Public Sub setRecordingDateTime(ByVal dtRecordingDateTime As Date, ByVal dtDefault As Date, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.RecordDateTime = DefaultIfBefore(dtRecordingDateTime, dtDefault, "Recording date", logs, logTemplate)
    End Sub

    Public Sub setDocumentDate(ByVal dtDocumentDate As Date?, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Document date, date returned and validated date take a nullable Date, so Nothing can be
        ' passed in. The create and last-modified setters always need a date.
        mDocument.DocumentDate = CheckedDate(dtDocumentDate, "Document date", logs, logTemplate)
    End Sub

    Public Sub setCreateDateTime(ByVal dtCreateDateTime As Date, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.CreateDateTime = CheckedDate(dtCreateDateTime, "Create date", logs, logTemplate)
    End Sub

    Public Sub setLastModDateTime(ByVal dtLastModDateTime As Date, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.LastModDateTime = CheckedDate(dtLastModDateTime, "Last modified date", logs, logTemplate)
    End Sub

    Public Sub setDateReturned(ByVal dtDateReturned As Date?, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.DateReturned = CheckedDate(dtDateReturned, "Date returned", logs, logTemplate)
    End Sub

    Public Sub setValidatedDate(ByVal dtValidatedDate As Date?, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.ValidatedDate = CheckedDate(dtValidatedDate, "Validated date", logs, logTemplate)
    End Sub

    Public Sub setPages(ByVal iPages As Integer, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.Pages = iPages
    End Sub

    ''' <summary>
    ''' Looks the instrument code up in the destination Instruments table; an unknown code is logged.
    ''' </summary>
    Public Sub setInstrumentCode(ByVal con As SqlConnection, ByVal sCode As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' A later call to either instrument setter overwrites this id, so only the last lookup
        ' counts.
        iInstrumentID = GetInstID(con, sCode)
        ' A code that yields 0 is logged as Invalid_Entry, with the code as the old value and an
        ' empty new value. The id stays 0.
        If iInstrumentID = 0 Then LogChange(logs, logTemplate, "Unknown instrument code: " & sCode, sCode, String.Empty, EventType.Invalid_Entry)
    End Sub

    ''' <summary>
    ''' Looks the instrument name up in the destination Instruments table; an unknown name is logged.
    ''' </summary>
    Public Sub setInstrumentName(ByVal con As SqlConnection, ByVal sName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' MIN picks the lowest id when several instruments share the name. With no match it
        ' returns NULL rather than no row.
        Dim cmd As New SqlCommand("SELECT MIN(InstrumentID) FROM Instruments WHERE InstrumentName = @name", con)
        ' The name is sent as a parameter, so quotes in it need no escaping. con must already be
        ' open, since ExecuteScalar does not open it.
        cmd.Parameters.AddWithValue("@name", sName)
        ' Appending an empty string turns a DBNull or Nothing result into an empty string, and Val
        ' of an empty string is 0. For example, an unmatched name gives NULL, then "", then 0, and
        ' the next line logs it.
        iInstrumentID = Val(cmd.ExecuteScalar() & "")
        cmd.Dispose()
        If iInstrumentID = 0 Then LogChange(logs, logTemplate, "Unknown instrument name: " & sName, sName, String.Empty, EventType.Invalid_Entry)
    End Sub

    Public Sub setBook(ByVal sBook As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.Book = CutToLength(sBook, 50, "Book", logs, logTemplate)
    End Sub

    Public Sub setPage(ByVal sPage As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.Page = CutToLength(sPage, 50, "Page", logs, logTemplate)
    End Sub

    Public Sub setVolume(ByVal sVolume As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.Volume = CutToLength(sVolume, 50, "Volume", logs, logTemplate)
    End Sub

    ''' <summary>
    ''' Each call adds a line to the notes; empty text adds nothing.
    ''' </summary>
    Public Sub setNotes(ByVal sNotes As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        Dim sClean As String = cleanText(sNotes, logs, logTemplate)
        ' Text that cleans down to nothing is skipped, so it adds no blank line to notes already
        ' held.
        If sClean = String.Empty Then Return
        ' Lines are joined with CRLF: a call with "A" followed by one with "B" leaves "A" & vbCrLf
        ' & "B". Notes are never passed through CutToLength.
        mDocument.Notes = If(String.IsNullOrEmpty(mDocument.Notes), sClean, mDocument.Notes & vbCrLf & sClean)
    End Sub

    Public Sub setFileNumber(ByVal sFileNumber As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.FileNumber = CutToLength(sFileNumber, 50, "File number", logs, logTemplate)
    End Sub

    Public Sub setReturnTo(ByVal sReturnTo As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.ReturnTo = CutToLength(sReturnTo, 255, "Return to", logs, logTemplate)
    End Sub

    Public Sub setReturnAdd1(ByVal sReturnAdd1 As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.ReturnAdd1 = CutToLength(sReturnAdd1, 255, "Return address 1", logs, logTemplate)
    End Sub

    Public Sub setReturnAdd2(ByVal sReturnAdd2 As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.ReturnAdd2 = CutToLength(sReturnAdd2, 255, "Return address 2", logs, logTemplate)
    End Sub

    Public Sub setReturnCity(ByVal sReturnCity As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.ReturnCity = CutToLength(sReturnCity, 100, "Return city", logs, logTemplate)
    End Sub

    Public Sub setReturnState(ByVal sReturnState As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.ReturnState = CutToLength(sReturnState, 50, "Return state", logs, logTemplate)
    End Sub

    Public Sub setReturnZip(ByVal sReturnZip As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.ReturnZip = CutToLength(sReturnZip, 20, "Return zip", logs, logTemplate)
    End Sub

    Public Sub setReceivedFrom(ByVal sReceivedFrom As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.ReceivedFrom = CutToLength(sReceivedFrom, 255, "Received from", logs, logTemplate)
    End Sub

    Public Sub setReleasedBy(ByVal sReleasedBy As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.ReleasedBy = CutToLength(sReleasedBy, 255, "Released by", logs, logTemplate)
    End Sub

    Public Sub setFilingFee(ByVal dFilingFee As Decimal, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.FilingFee = dFilingFee
    End Sub

    Public Sub setConsideration(ByVal dConsideration As Decimal, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.Consideration = dConsideration
    End Sub

    Public Sub setExempt(ByVal bExempt As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.Exempt = bExempt
    End Sub

    Public Sub setCharged(ByVal bCharged As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mDocument.Charged = bCharged
    End Sub

    ''' <summary>
    ''' The document, with Paid set from the filing fee.
    ''' </summary>
    Public Function Validate(ByVal logs As List(Of ConversionLog)) As Document
        ' Paid is copied from FilingFee at this moment, so setFilingFee must run first. A later
        ' fee change reaches Paid only if Validate is called again.
        mDocument.Paid = mDocument.FilingFee
        Return mDocument
    End Function

    ''' <summary>
    ''' The instrument link of the stored document: the instrument found, with book, page and volume.
    ''' </summary>
    Public Function ValidateDocInstrument(ByVal iDocID As Integer) As DocumentInstrument
        ' Volume is carried into VolCert. Book, Page and Volume are read as they stand now, so
        ' their setters must already have run.
        Return New DocumentInstrument With {.DocID = iDocID, .InstrumentId = iInstrumentID, .Book = mDocument.Book, .Page = mDocument.Page, .VolCert = mDocument.Volume}
    End Function

End Class
