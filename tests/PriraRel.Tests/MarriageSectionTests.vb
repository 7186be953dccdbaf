Imports System.Data.SqlClient
Imports ConversionStorage.Domain

''' <summary>
''' The Acclaim marriage sections, driven row by row with the program's own
''' per-row routines against the stand-in destination.
''' </summary>
Public Class MarriageSectionTests

    ' Acclaim columns the routines read (modMain.vb field-name defaults); Fee1 is the fee column of the
    ' Acclaim mapping in frmMain.FieldMappings.vb. Columns a row does not set are NULL.
    Private Const ItemColumns As String = "TransactionItemId TransactionId DocTypeId DocType RecordDate CreateDate ModifyDate DocumentDate " &
        "MarriageDate MailbackAgentName MailbackAgentAddress1 MailbackAgentAddress2 MailbackAgentCity MailbackAgentState MailbackAgentZipCode " &
        "NumberOfPages Consideration Fee1 Book Page Comments Comments2 ReleaseBy Text05 text07 text03 text08 text04 text09"
    Private Const PartyColumns As String = "FirstName MiddleName LastName Suffix Education MaidenName BirthCty Residence ResidenceCity " &
        "ResidenceState ResidenceZip ResidenceCounty PrevMarriageEndReason MaritalStatus PreviousSpouseOrPartnerName BirthState Sex Race " &
        "BirthDate PrevMarriageEndDate DadName DadBirthState MomName MomBirthState"

    Private Shared ReadOnly LicenseColumns As String = "IssueDate EffectiveDate ExpireDate APrevMarriageCount BPrevMarriageCount " &
        String.Join(" ", {"A", "B"}.SelectMany(Function(p) PartyColumns.Split(" "c).Select(Function(c) p & c)))

    ''' <summary>
    ''' A reader on one row with the given columns, the named ones set to the values that follow them.
    ''' </summary>
    Private Shared Function Row(ByVal columns As String, ByVal nameValuePairs() As Object) As DataTableReader
        Dim table As New DataTable()
        For Each name In columns.Split(" "c)
            table.Columns.Add(name, GetType(Object))
        Next
        Dim newRow = table.NewRow()
        For i As Integer = 0 To nameValuePairs.Length - 1 Step 2
            newRow(CStr(nameValuePairs(i))) = nameValuePairs(i + 1)
        Next
        table.Rows.Add(newRow)
        Dim reader = table.CreateDataReader()
        reader.Read()
        Return reader
    End Function

    ''' <summary>
    ''' A tblTransactionItem row of a marriage record, with the given columns added or overridden.
    ''' </summary>
    Private Shared Function ItemRow(ByVal ParamArray nameValuePairs() As Object) As DataTableReader
        Return Row(ItemColumns, New Object() {"MailbackAgentAddress1", "12 Main St", "MailbackAgentCity", "Denver", "MailbackAgentState", "CO",
            "MailbackAgentZipCode", "80202", "Text05", "Civil", "text07", "Married", "text03", "Drivers License", "text04", "Passport",
            "text09", "Passport 123"}.Concat(nameValuePairs).ToArray())
    End Function

    ''' <summary>
    ''' A tblMarriageLicense row with both parties and their parents, plus the given columns.
    ''' </summary>
    Private Shared Function LicenseRow(ByVal ParamArray nameValuePairs() As Object) As DataTableReader
        Return Row(LicenseColumns, New Object() {"AFirstName", "John", "ALastName", "Doe", "AResidenceState", "CO", "ABirthState", "WY",
            "AMaritalStatus", "Divorced", "APrevMarriageCount", "1", "ABirthDate", #5/1/1980#, "ADadName", "Jim Doe", "ADadBirthState", "NE",
            "AMomName", "Joan Doe", "AMomBirthState", "KS", "BFirstName", "Mary", "BLastName", "Roe", "BResidenceState", "WY",
            "BDadName", "Bob Roe", "BDadBirthState", "UT", "BMomName", "Sue Roe", "BMomBirthState", "ID"}.Concat(nameValuePairs).ToArray())
    End Function

    ''' <summary>
    ''' Tracking tables, states CO (1) and WY (2), departments Real Estate (1), Marriage Cert (2), Marriage App (3).
    ''' </summary>
    Private Shared Function Seed(ByVal db As TestDatabase) As SqlConnection
        db.CreateTrackingTables()
        Dim con = db.Open()
        For Each value In {"States (Abbreviation) VALUES ('CO')", "States (Abbreviation) VALUES ('WY')", "Departments (DepartmentName) VALUES ('Real Estate')",
                           "Departments (DepartmentName) VALUES ('Marriage Cert')", "Departments (DepartmentName) VALUES ('Marriage App')"}
            TestDatabase.Execute(con, "INSERT INTO " & value)
        Next
        Return con
    End Function

    ''' <summary>
    ''' A document converted earlier: its Documents row and its ConversionKey.
    ''' </summary>
    Private Shared Sub ConvertedDocument(ByVal con As SqlConnection, ByVal sDocNumber As String, ByVal sTransactionItemId As String)
        Dim docID = TestDatabase.Scalar(con, "INSERT INTO Documents (DocNumber, DepartmentID) VALUES ('" & sDocNumber & "', 2); SELECT SCOPE_IDENTITY()")
        TestDatabase.Execute(con, "INSERT INTO ConversionKey (DocID, DocumentID, Department, AttachmentID) VALUES (" & CInt(docID) & ", '" & sTransactionItemId & "', '2', '')")
    End Sub

    Private Shared Function Rows(ByVal con As SqlConnection, ByVal sql As String) As List(Of Object())
        Dim result As New List(Of Object())
        Using cmd As New SqlCommand(sql, con), reader = cmd.ExecuteReader()
            While reader.Read()
                Dim values(reader.FieldCount - 1) As Object
                reader.GetValues(values)
                result.Add(values)
            End While
        End Using
        Return result
    End Function

    Private Shared Sub AssertRows(ByVal con As SqlConnection, ByVal sql As String, ByVal ParamArray expected()() As Object)
        Assert.Equal(expected, Rows(con, sql).ToArray())
    End Sub

    ''' <summary>
    ''' S24: nothing for an item whose document was not converted; otherwise the license on the converted
    ''' document, both parties and their four parents, and the record's logs stamped with its DocID.
    ''' </summary>
    <Fact>
    Public Sub MarriageLicenseStoresLicensePartiesAndParentsOfConvertedDocument()
        Using db As New TestDatabase(), con = Seed(db)
            ConvertedDocument(con, "2016-000123", "501")
            Dim logs As New List(Of ConversionLog)
            ProcessAcclaimMarriageLicense(LicenseRow(), ItemRow("TransactionItemId", 999), con, New Status(), logs)
            Assert.Equal(0, CInt(TestDatabase.Scalar(con, "SELECT COUNT(*) FROM MarriageLicenses")))

            ProcessAcclaimMarriageLicense(LicenseRow("EffectiveDate", #2/20/2016#, "ExpireDate", #5/20/2016#, "BBirthDate", "not a date",
                "BPrevMarriageCount", "1", "ARace", "White", "BRace", "Black"),
                ItemRow("TransactionItemId", 501, "RecordDate", #3/1/2016 9:15:00 AM#, "MarriageDate", #3/10/2016#), con, New Status(), logs)

            AssertRows(con, "SELECT LicenseID, DocID, RecordedDocID, LicenseNumber, RecordedDate, MarriageDate, ApplicationDate, MailToStreet, " &
                       "MailToCity, MailToState, MailToZip, MarriageType, MaritalStatus FROM MarriageLicenses",
                       {1, 0, 1, "2016-000123", #3/1/2016#, #3/10/2016#, #2/20/2016#, "12 Main St", "Denver", 1, "80202", "C", "Married"})
            ' First party (A) typed Bride and second (B) Groom, as the routines' names say; each has its own
            ' previous-marriage count, and neither a court type (the race columns are not one).
            AssertRows(con, "SELECT PartyID, LicenseID, Type, FirstName, LastName, ProofTypeID, State, POB, EndReasonID, DOB, MarriageCount, CourtType " &
                       "FROM MarriageParties ORDER BY PartyID",
                       {1, 1, 0, "John", "Doe", 1, 1, 2, 1, #5/1/1980#, 1, ""}, {2, 1, 1, "Mary", "Roe", 3, 2, 0, 0, DBNull.Value, 1, ""})
            ' Party 1 has no proof-of-age text, so its proof text is the description; party 2 keeps its
            ' proof-of-age text, as the license row has no proof description.
            AssertRows(con, "SELECT PartyID, ProofDescription FROM MarriageParties ORDER BY PartyID", {1, "Drivers License"}, {2, "Passport 123"})
            AssertRows(con, "SELECT PartyID, Type, FullName, Location FROM MarriagePartyParents ORDER BY ParentID",
                       {1, 0, "Jim Doe", "NE"}, {1, 1, "Joan Doe", "KS"}, {2, 0, "Bob Roe", "UT"}, {2, 1, "Sue Roe", "ID"})
            AssertRows(con, "SELECT DocID, DocNumber, ConversionSection, Type, OriginalValue FROM ConversionLog",
                       {1, "2016-000123", "AcclaimMarriageLic", "Invalid Date", "not a date"})
            Assert.Empty(logs)
        End Using
    End Sub

    ''' <summary>
    ''' S24: a party field or parent that cannot be read (here a license row without the Sex and MomName
    ''' columns) is logged with the record; the party keeps the fields read before it, no parent is stored.
    ''' </summary>
    <Fact>
    Public Sub PartyAndParentFailuresAreLoggedWithTheLicense()
        Using db As New TestDatabase(), con = Seed(db)
            ConvertedDocument(con, "2016-000123", "501")
            Dim columns = String.Join(" ", LicenseColumns.Split(" "c).Where(Function(c) Not {"ASex", "BSex", "AMomName", "BMomName"}.Contains(c)))
            ProcessAcclaimMarriageLicense(Row(columns, {"AFirstName", "John", "BFirstName", "Mary", "ADadName", "Jim Doe", "BDadName", "Bob Roe"}),
                ItemRow("TransactionItemId", 501, "RecordDate", #3/1/2016#, "MarriageDate", #3/10/2016#), con, New Status(), New List(Of ConversionLog))

            AssertRows(con, "SELECT Type, FirstName FROM MarriageParties ORDER BY PartyID", {0, "John"}, {1, "Mary"})
            Assert.Equal(0, CInt(TestDatabase.Scalar(con, "SELECT COUNT(*) FROM MarriagePartyParents")))
            AssertRows(con, "SELECT DocID, DocNumber, ConversionSection, Type, Comment FROM ConversionLog ORDER BY LogId",
                       {1, "2016-000123", "MarriageParties", "Exception", "Exception occurred reading marriage bride/party one fields"},
                       {1, "2016-000123", "MarriageParties", "Exception", "Exception occurred writing marriage bride/party one parents"},
                       {1, "2016-000123", "MarriageParties", "Exception", "Exception occurred reading marriage groom/party two fields"},
                       {1, "2016-000123", "MarriageParties", "Exception", "Exception occurred writing marriage groom/party two parents"})
            Dim exceptions = Rows(con, "SELECT Exception FROM ConversionLog ORDER BY LogId").Select(Function(r) CStr(r(0))).ToList()
            Assert.Contains("ASex", exceptions(0))
            Assert.Contains("AMomName", exceptions(1))
            Assert.Contains("BSex", exceptions(2))
            Assert.Contains("BMomName", exceptions(3))
        End Using
    End Sub

    ''' <summary>
    ''' S25: the application becomes a document in department 3 whatever its instrument's department, with its
    ''' ConversionKey, instrument link and event log; a paid one also gets a receipt and its fees.
    ''' </summary>
    <Fact>
    Public Sub MarriageApplicationStoresDocumentInDepartmentThreeWithReceiptWhenPaid()
        Using db As New TestDatabase(), con = Seed(db)
            TestDatabase.Execute(con, "INSERT INTO Instruments (InstrumentName, Code, DepartmentID) VALUES ('Marriage Application', 'MA', 1)")
            Dim instMap As New Dictionary(Of Integer, String) From {{132, "MA"}}
            Dim logs As New List(Of ConversionLog)
            feeField = "Fee1"
            Try
                Assert.Equal(1, ProcessAcclaimMarriageApplications(ItemRow("TransactionItemId", 601, "DocTypeId", 132, "RecordDate", #4/5/2016 9:30:00 AM#,
                    "Fee1", "30.00", "Book", "12", "Page", "34", "Comments", "first", "Comments2", "second", "MailbackAgentName", "Jane Clerk"),
                    "2016-000601", con, New Status(), logs, instMap))
                Assert.Equal(2, ProcessAcclaimMarriageApplications(ItemRow("TransactionItemId", 602, "DocTypeId", 132, "RecordDate", #4/6/2016#),
                    "ML-602", con, New Status(), logs, instMap))
            Finally
                feeField = ""
            End Try

            AssertRows(con, "SELECT DocID, DocNumber, DepartmentID, RecordDateTime, Book, Page, Notes, ReturnTo, Paid, ReceiptID FROM Documents ORDER BY DocID",
                       {1, "2016-000601", 3, #4/5/2016 9:30:00 AM#, "12", "34", "first" & vbCrLf & "second", "Jane Clerk", 30D, 1},
                       {2, "ML-602", 3, #4/6/2016#, DBNull.Value, DBNull.Value, DBNull.Value, "", 0D, 0})
            AssertRows(con, "SELECT DocID, DocumentID, Department FROM ConversionKey ORDER BY DocID", {1, "601", "3"}, {2, "602", "3"})
            AssertRows(con, "SELECT DocID, InstrumentId, Book, Page FROM DocumentInstruments ORDER BY DocID", {1, 1, "12", "34"}, {2, 1, DBNull.Value, DBNull.Value})
            AssertRows(con, "SELECT DocID, DocNumber, EventType FROM EventLogs ORDER BY DocID", {1, "2016-000601", 1}, {2, "ML-602", 1})
            AssertRows(con, "SELECT ReceiptID, ReceiptNumber, ReceiptDateTime, Amount FROM Receipts", {1, "CO000001", #4/5/2016 9:30:00 AM#, 30D})
            AssertRows(con, "SELECT ReceiptID, DocID, InstrumentID, DepartmentID, Amount FROM ReceiptItems", {1, 1, 1, 3, 30D})
            AssertRows(con, "SELECT ReceiptID, DocID, Amount FROM Transactions", {1, 1, 30D})
        End Using
    End Sub

    ''' <summary>
    ''' S28: a no-date item becomes a document recorded on its CreateDate ("MLTEST SSM" as ML; an instrument
    ''' without department falls back to Marriage Cert for doc type 53), then a license recorded on that
    ''' document, with both parties and their parents.
    ''' </summary>
    <Fact>
    Public Sub NoDateMarriageStoresDocumentLicenseAndParties()
        Using db As New TestDatabase(), con = Seed(db)
            TestDatabase.Execute(con, "INSERT INTO Instruments (InstrumentName, Code) VALUES ('Marriage License', 'ML')")
            Dim logs As New List(Of ConversionLog)
            ProcessAcclaimNoDateMarriages(ItemRow("TransactionItemId", 901, "TransactionId", 900, "DocTypeId", 53, "DocType", "ML",
                "CreateDate", #6/1/2015 10:00:00 AM#, "Text05", "Religious"), LicenseRow("EffectiveDate", #5/20/2015#), "ML-900",
                con, New Status(), logs, New Dictionary(Of Integer, String) From {{53, "MLTEST SSM"}})

            AssertRows(con, "SELECT DocID, DocNumber, DepartmentID, RecordDateTime FROM Documents", {1, "ML-900", 2, #6/1/2015 10:00:00 AM#})
            AssertRows(con, "SELECT DocID, InstrumentId FROM DocumentInstruments", {1, 1})
            AssertRows(con, "SELECT DocID, DocumentID, Department FROM ConversionKey", {1, "901", "2"})
            AssertRows(con, "SELECT LicenseID, DocID, RecordedDocID, LicenseNumber, RecordedDate, ApplicationDate, MailToStreet, MailToState, " &
                       "MarriageType, MaritalStatus FROM MarriageLicenses", {1, 0, 1, "ML-900", #6/1/2015#, #5/20/2015#, "12 Main St", 1, "R", "Married"})
            AssertRows(con, "SELECT LicenseID, Type, FirstName, LastName FROM MarriageParties ORDER BY PartyID", {1, 0, "John", "Doe"}, {1, 1, "Mary", "Roe"})
            AssertRows(con, "SELECT PartyID, FullName FROM MarriagePartyParents ORDER BY ParentID", {1, "Jim Doe"}, {1, "Joan Doe"}, {2, "Bob Roe"}, {2, "Sue Roe"})
            Assert.Equal(0, CInt(TestDatabase.Scalar(con, "SELECT COUNT(*) FROM ConversionLog")))
        End Using
    End Sub

    ''' <summary>
    ''' The application date is the license's EffectiveDate, else its ExpireDate, else the record date
    ''' (RecordDate in S24, CreateDate in S28, also when S28 has no license row and gets vbNull).
    ''' </summary>
    <Fact>
    Public Sub ApplicationDateFallsBackFromEffectiveToExpireToRecordDate()
        Using db As New TestDatabase(), con = Seed(db)
            Dim cases = {LicenseRow("EffectiveDate", #2/20/2016#, "ExpireDate", #5/20/2016#), LicenseRow("ExpireDate", #5/20/2016#), LicenseRow()}
            For i As Integer = 0 To 2
                ConvertedDocument(con, "2016-00070" & i, "70" & i)
                ProcessAcclaimMarriageLicense(cases(i), ItemRow("TransactionItemId", 700 + i, "RecordDate", #3/1/2016#), con, New Status(), New List(Of ConversionLog))
            Next
            TestDatabase.Execute(con, "INSERT INTO Instruments (InstrumentName, Code, DepartmentID) VALUES ('Marriage License', 'ML', 2)")
            Dim noDateCases As Object() = {LicenseRow("EffectiveDate", #5/2/2015#), LicenseRow("ExpireDate", #8/1/2015#), LicenseRow(), vbNull}
            For i As Integer = 0 To 3
                ProcessAcclaimNoDateMarriages(ItemRow("TransactionItemId", 800 + i, "DocTypeId", 53, "CreateDate", #6/1/2015#), noDateCases(i),
                    "ML-80" & i, con, New Status(), New List(Of ConversionLog), New Dictionary(Of Integer, String) From {{53, "ML"}})
            Next

            AssertRows(con, "SELECT LicenseNumber, ApplicationDate FROM MarriageLicenses ORDER BY LicenseID",
                       {"2016-000700", #2/20/2016#}, {"2016-000701", #5/20/2016#}, {"2016-000702", #3/1/2016#},
                       {"ML-800", #5/2/2015#}, {"ML-801", #8/1/2015#}, {"ML-802", #6/1/2015#}, {"ML-803", #6/1/2015#})
        End Using
    End Sub

    ''' <summary>
    ''' S28: a license number already in MarriageLicenses is linked, not created again: an application
    ''' (132, 187) sets its DocId, a recorded license (53) its RecordedDocId; no further parties are stored.
    ''' </summary>
    <Fact>
    Public Sub ExistingLicenseIsLinkedInsteadOfCreatedAgain()
        Using db As New TestDatabase(), con = Seed(db)
            TestDatabase.Execute(con, "INSERT INTO Instruments (InstrumentName, Code, DepartmentID) VALUES ('Marriage Application', 'MA', 3)")
            TestDatabase.Execute(con, "INSERT INTO Instruments (InstrumentName, Code, DepartmentID) VALUES ('Marriage License', 'ML', 2)")
            Dim instMap As New Dictionary(Of Integer, String) From {{132, "MA"}, {187, "MA"}, {53, "ML"}}
            For Each docType In {132, 53, 187}
                ProcessAcclaimNoDateMarriages(ItemRow("TransactionItemId", 1000 + docType, "DocTypeId", docType, "CreateDate", #6/1/2015#), LicenseRow(),
                    "2015-000800", con, New Status(), New List(Of ConversionLog), instMap)
            Next

            AssertRows(con, "SELECT DocID, DepartmentID FROM Documents ORDER BY DocID", {1, 3}, {2, 2}, {3, 3})
            AssertRows(con, "SELECT LicenseID, DocID, RecordedDocID, LicenseNumber FROM MarriageLicenses", {1, 3, 2, "2015-000800"})
            Assert.Equal(2, CInt(TestDatabase.Scalar(con, "SELECT COUNT(*) FROM MarriageParties")))
        End Using
    End Sub

    ''' <summary>
    ''' Both document builders log and skip an unmapped doc type and a book, page or both with leading
    ''' zeroes, the record's other entries stored with it; with no document, S28 stores no license either.
    ''' </summary>
    <Fact>
    Public Sub UnmappedDocTypeAndLeadingZeroesAreLoggedAndNotConverted()
        Using db As New TestDatabase(), con = Seed(db)
            TestDatabase.Execute(con, "INSERT INTO Instruments (InstrumentName, Code, DepartmentID) VALUES ('Marriage Application', 'MA', 3)")
            Dim instMap As New Dictionary(Of Integer, String) From {{132, "MA"}}
            Assert.Equal(0, ProcessAcclaimMarriageApplications(ItemRow("TransactionItemId", 1, "DocTypeId", 999), "ML-1", con, New Status(),
                New List(Of ConversionLog), instMap))
            Assert.Equal(0, ProcessAcclaimMarriageApplications(ItemRow("TransactionItemId", 2, "DocTypeId", 132, "Book", "012", "Page", "05"), "ML-2",
                con, New Status(), New List(Of ConversionLog), instMap))
            ProcessAcclaimNoDateMarriages(ItemRow("TransactionItemId", 3, "DocTypeId", 132, "CreateDate", #6/1/2015#, "Page", "07"), LicenseRow(),
                "ML-3", con, New Status(), New List(Of ConversionLog), instMap)
            ' A book alone is checked too.
            Assert.Equal(0, ProcessAcclaimMarriageApplications(ItemRow("TransactionItemId", 4, "DocTypeId", 132, "RecordDate", #4/5/2016#, "Book", "04"), "ML-4",
                con, New Status(), New List(Of ConversionLog), instMap))
            ProcessAcclaimNoDateMarriages(ItemRow("TransactionItemId", 5, "DocTypeId", 132, "CreateDate", #6/1/2015#, "Book", "05"), LicenseRow(),
                "ML-5", con, New Status(), New List(Of ConversionLog), instMap)

            Assert.Equal(0, CInt(TestDatabase.Scalar(con, "SELECT COUNT(*) FROM Documents")))
            Assert.Equal(0, CInt(TestDatabase.Scalar(con, "SELECT COUNT(*) FROM MarriageLicenses")))
            AssertRows(con, "SELECT DocNumber, ConversionSection, Type, Exception, Comment FROM ConversionLog ORDER BY LogId",
                       {"ML-1", "AcclaimDocuments", "Unexpected_DocType", "Unexpected Doc Type", "Unexpected Doc Type, Document Not Converted"},
                       {"ML-2", "AcclaimDocuments", "Exception", "Book,Page have(has) leading zeroes and Change Order is needed to correct this.",
                        "Exception occurred creating document record"},
                       {"ML-2", "AcclaimMarriageLic", "Invalid Date", "", "Recording date empty or before 01/01/1800, default date used"},
                       {"ML-3", "AcclaimDocuments", "Exception", "Page have(has) leading zeroes and Change Order is needed to correct this.",
                        "Exception occurred creating document record"},
                       {"ML-4", "AcclaimDocuments", "Exception", "Book have(has) leading zeroes and Change Order is needed to correct this.",
                        "Exception occurred creating document record"},
                       {"ML-5", "AcclaimDocuments", "Exception", "Book have(has) leading zeroes and Change Order is needed to correct this.",
                        "Exception occurred creating document record"})
        End Using
    End Sub

End Class
