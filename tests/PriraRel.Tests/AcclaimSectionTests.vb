' Runs the per-row conversion routines in modMain against in-memory source rows and checks what
' they write to a fresh destination database. Each test works inside WithDestination: Table or
' TransactionItems build the source rows, the Add helpers seed the destination, Drive feeds the
' rows through a DataTableReader one at a time, and Rows, Count or TestDatabase.Scalar read the
' results back for comparison. Some tests change shared state that the routines read, namely
' modMain.feeField and the department combo on frmMain, and set it back afterwards so later tests
' start from the usual values.
Imports System.Data.SqlClient
Imports System.Globalization
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports PriraRel

''' <summary>
''' The Acclaim sections: their per-row routines driven with rows shaped as
''' the Acclaim tables, writing to the stand-in. ProcessAcclaimParties takes a typed
''' OleDbDataReader, which Mono cannot make, so it is not driven here.
''' </summary>
Public Class AcclaimSectionTests

    ''' <summary>
    ''' Serves as the default record, create and receipt date, and as the record date in AddDoc; the
    ''' date assertions compare against it exactly.
    ''' </summary>
    Private Shared ReadOnly dtRecorded As Date = #3/5/2014 10:30:00 AM#

    ''' <summary>
    ''' A table of the named columns (comma separated) holding the given rows.
    ''' </summary>
    Private Shared Function Table(ByVal sColumns As String, ByVal ParamArray rows() As IEnumerable) As DataTable
        ' Every column is typed Object, so a row can mix integers, strings and DBNull.Value
        ' exactly as the test writes them; names are trimmed because the list is written as ", "
        ' separated.
        Dim dt As New DataTable()
        For Each sName As String In sColumns.Split(","c)
            dt.Columns.Add(sName.Trim(), GetType(Object))
        Next
        ' Values fill columns by position; a row with fewer values than columns leaves the rest at
        ' their default, which is DBNull here, as the shorter Laserfiche legal rows rely on.
        For Each values As IEnumerable In rows
            dt.Rows.Add(values.Cast(Of Object)().ToArray())
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Hands each row to the routine, as the Convert loops do.
    ''' </summary>
    Private Shared Sub Drive(ByVal dt As DataTable, ByVal process As Action(Of Object))
        ' Each process call sees the reader on one row, in table order; the next Read moves it on,
        ' so a routine can only use the current row during its call.
        Using reader As DataTableReader = dt.CreateDataReader()
            While reader.Read()
                process(reader)
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Runs the test on a fresh destination that has the tracking tables.
    ''' </summary>
    Friend Shared Sub WithDestination(ByVal test As Action(Of SqlConnection))
        ' Tracking tables are created before the test body runs; with two resources in one Using,
        ' the connection is disposed before the database.
        Using db As New TestDatabase(), con As SqlConnection = db.Open()
            db.CreateTrackingTables()
            test(con)
        End Using
    End Sub

    ''' <summary>
    ''' The table name is concatenated into the query, so only a plain table name works; CInt
    ''' accepts whatever numeric type the provider returns for COUNT(*).
    ''' </summary>
    Private Shared Function Count(ByVal con As SqlConnection, ByVal sTable As String) As Integer
        Return CInt(TestDatabase.Scalar(con, "SELECT COUNT(*) FROM " & sTable))
    End Function

    ''' <summary>
    ''' The rows of a query, each as its values joined by "|" (NULL as "NULL").
    ''' </summary>
    Friend Shared Function Rows(ByVal con As SqlConnection, ByVal sSql As String) As List(Of String)
        ' Assertions compare these strings, so the format is the contract: "|" between columns,
        ' one entry per row in reader order.
        Dim result As New List(Of String)
        Using cmd As New SqlCommand(sSql, con), reader As SqlDataReader = cmd.ExecuteReader()
            While reader.Read()
                ' DBNull becomes "NULL" while an empty string stays empty, so tests can tell a
                ' stored "" from a NULL (for example "12|" versus "NULL|NULL"); invariant culture
                ' keeps decimals as "25.5000".
                result.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(
                    Function(i) If(reader.IsDBNull(i), "NULL", Convert.ToString(reader.GetValue(i), CultureInfo.InvariantCulture)))))
            End While
        End Using
        Return result
    End Function

    ''' <summary>
    ''' tblTransactionItem rows (key, number, doc type, book, page, fee); other columns get fixed values.
    ''' </summary>
    Private Shared Function TransactionItems(ByVal ParamArray rows() As IEnumerable) As DataTable
        ' The six key columns come first so a test row's positional values fill them; the columns
        ' added below come after, so short rows leave them at their defaults.
        Dim dt As DataTable = Table("TransactionItemId, InstrumentNumber, DocTypeId, Book, Page, Fee1")
        ' Name/value pairs, read two at a time below.
        Dim defaults As Object() = {"RecordDate", dtRecorded, "DocumentDate", #3/1/2014#, "CreateDate", dtRecorded, "ModifyDate", #3/6/2014#,
            "MailbackAgentName", "TITLE CO", "MailbackAgentAddress1", "1 MAIN ST", "MailbackAgentAddress2", "SUITE 2", "MailbackAgentCity", "SPRINGFIELD",
            "MailbackAgentState", "IL", "MailbackAgentZipCode", "62701", "NumberOfPages", 3, "Consideration", 150000,
            "Comments", "FIRST NOTE", "Comments2", "SECOND NOTE", "ReleaseBy", "CLERK"}
        For i As Integer = 0 To defaults.Length - 1 Step 2
            ' DefaultValue is what a column gets when Rows.Add receives fewer values, so every
            ' test row carries these agent, comment and date values unless a test overwrites a
            ' cell, as the note/address test does.
            dt.Columns.Add(CStr(defaults(i)), GetType(Object)).DefaultValue = defaults(i + 1)
        Next
        For Each values As IEnumerable In rows
            dt.Rows.Add(values.Cast(Of Object)().ToArray())
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Runs ProcessAcclaimDocumentRecords on each row with one shared log list, as section 17 does.
    ''' </summary>
    Private Shared Sub ConvertDocuments(ByVal con As SqlConnection, ByVal instMap As Dictionary(Of Integer, String), ByVal dt As DataTable)
        ' The list is made once per ConvertDocuments call, so two calls in one test (as in the
        ' department test) do not share it; each row gets its own SqlCommand and Status(0).
        Dim logs As New List(Of ConversionLog)
        Drive(dt, Sub(r) modMain.ProcessAcclaimDocumentRecords(r, con, New SqlCommand(), New Status(0), logs, instMap))
    End Sub

    ''' <summary>
    ''' Adds an instrument with this code, in the department when one is given; returns its id.
    ''' </summary>
    Private Shared Function AddInstrument(ByVal con As SqlConnection, ByVal sCode As String, ByVal iDeptID As Integer) As Integer
        ' The code is pasted into the SQL unquoted-escaped, so only codes without apostrophes
        ' work; a department of 0 is stored as NULL, which the department test uses to make an
        ' instrument with no department.
        TestDatabase.Execute(con, "INSERT INTO Instruments (InstrumentName, Code, DepartmentID) VALUES ('" & sCode & "', '" & sCode & "', " &
                             If(iDeptID = 0, "NULL", iDeptID.ToString()) & ")")
        ' The id is read back by code rather than from the insert itself.
        Return GlobalMethods.GetInstID(con, sCode)
    End Function

    ''' <summary>
    ''' Adds a document with this number in this department; returns its DocID.
    ''' </summary>
    Private Shared Function AddDoc(ByVal con As SqlConnection, ByVal sDocNumber As String, ByVal iDeptID As Integer) As Integer
        ' Book "5", Notes "OLD NOTE" and ReturnTo "OLD NAME" are the before-values the
        ' note/address test expects to survive on documents the routine does not touch.
        DataController.Documents.StoreDocument(New Document With {.DocNumber = sDocNumber, .DepartmentID = iDeptID,
            .RecordDateTime = dtRecorded, .Book = "5", .Notes = "OLD NOTE", .ReturnTo = "OLD NAME"})
        ' Looked up by number and department together, since tests create the same number in two
        ' departments (B-100 in 1 and 2).
        Return GlobalMethods.GetDocID(con, sDocNumber, iDeptID)
    End Function

    Private Shared Sub AddKey(ByVal iDocID As Integer, ByVal sTransactionItemId As String)
        ' The key's DocumentID holds the source TransactionItemId as text; the legal and
        ' related-document routines find the destination DocID through it.
        DataController.ConversionKeyProvider.StoreConversionKey(New ConversionKey With {.DocID = iDocID, .DocumentID = sTransactionItemId, .Department = "1", .AttachmentID = ""})
    End Sub

    <Fact>
    Public Sub CustomersAreCleanedAndStoredWithTheirChangesLogged()
        WithDestination(Sub(con)
            Dim logs As New List(Of ConversionLog)
            ' The name holds a tab and a trailing space; Address2 is DBNull.
            Drive(Table("Name, Address1, Address2, City, State, ZipCode, Telephone, FaxNumber, EmailAddress, Attention, AgentKey",
                        {"ACME" & vbTab & "TITLE ", "1 MAIN ST", DBNull.Value, "SPRINGFIELD", "IL", "62701", "555-1234", "555-4321", "a@acme.test", "JANE", 17}),
                  Sub(r) modMain.ProcessCustomers(r, con, New Status(0), logs))
            ' The name comes back as "ACME TITLE" (tab to space, trimmed), the DBNull Address2
            ' reads back as an empty string, Attention lands in Contact and AgentKey in
            ' ExternalID.
            Assert.Equal({"ACME TITLE|1 MAIN ST||SPRINGFIELD|IL|62701|555-1234|555-4321|a@acme.test|JANE|17"},
                         Rows(con, "SELECT Name, Address1, Address2, City, State, Zip, Phone, Fax, EMail, Contact, ExternalID FROM Customers"))
            ' The cleaning is logged with the raw name as DocNumber and the cleaned one as
            ' NewValue.
            Assert.Equal({"ACME" & vbTab & "TITLE |Customers|Invalid Entry|ACME TITLE"},
                         Rows(con, "SELECT DocNumber, ConversionSection, Type, NewValue FROM ConversionLog"))
            ' The in-memory list stays empty, so this routine's log goes to the ConversionLog
            ' table only.
            Assert.Empty(logs)
        End Sub)
    End Sub

    <Fact>
    Public Sub SubdivisionsAreStoredByDisplayAndItemIdAndAnEmptyNameIsLogged()
        WithDestination(Sub(con)
            Drive(Table("Display, LookupListItemId", {"SUNSET ACRES", 601}, {DBNull.Value, 602}),
                  Sub(r) modMain.ProcessSubdivisions(r, con, New Status(0)))
            ' The row with no Display is still stored, with an empty name, besides being logged.
            Assert.Equal({"SUNSET ACRES|601", "|602"}, Rows(con, "SELECT SubdivisionName, SubdivisionCode FROM Subdivisions ORDER BY SubdivisionID"))
            Assert.Equal({"Subdivisions|Invalid Entry|Subdivision name is empty"}, Rows(con, "SELECT ConversionSection, Type, Comment FROM ConversionLog"))
        End Sub)
    End Sub

    ''' <summary>
    ''' The number is cleaned (trimmed) for the document; the event log gets the raw number (modMain.AcclaimDocuments.vb:182).
    ''' </summary>
    <Fact>
    Public Sub DocumentLandsWithConversionKeyInstrumentAndEventLog()
        WithDestination(Sub(con)
            Dim iDeptID As Integer = GlobalMethods.GetDepartmentID(con, "Land Records")
            Dim iInstID As Integer = AddInstrument(con, "WD", iDeptID)
            ' DocTypeId 5 maps to "WD" through instMap; the instrument number has a leading space
            ' and Fee1 is 0.
            ConvertDocuments(con, New Dictionary(Of Integer, String) From {{5, "WD"}}, TransactionItems({1001, " 2014-000123", 5, "12", "34", 0}))

            ' The document is found by the trimmed number.
            Dim iDocID As Integer = GlobalMethods.GetDocID(con, "2014-000123", iDeptID)
            ' Notes joins Comments and Comments2 with a CRLF, Pages comes from NumberOfPages,
            ' Volume stays NULL and ReceiptID is 0 because no receipt is made.
            Assert.Equal({"12|34|NULL|3|FIRST NOTE" & vbCrLf & "SECOND NOTE|TITLE CO|1 MAIN ST|SUITE 2|SPRINGFIELD|IL|62701|CLERK|0"},
                         Rows(con, "SELECT Book, Page, Volume, Pages, Notes, ReturnTo, ReturnAdd1, ReturnAdd2, ReturnCity, ReturnState, ReturnZip, ReleasedBy, ReceiptID FROM Documents"))
            Assert.Equal(dtRecorded, CDate(TestDatabase.Scalar(con, "SELECT RecordDateTime FROM Documents")))
            Assert.Equal(#3/1/2014#, CDate(TestDatabase.Scalar(con, "SELECT DocumentDate FROM Documents")))
            Assert.Equal(150000D, CDec(TestDatabase.Scalar(con, "SELECT Consideration FROM Documents")))
            ' The key stores the source TransactionItemId 1001, the department id and an empty
            ' AttachmentID.
            Assert.Equal({iDocID & "|1001|" & iDeptID & "|"}, Rows(con, "SELECT DocID, DocumentID, Department, AttachmentID FROM ConversionKey"))
            Assert.Equal({iDocID & "|" & iInstID & "|12|34|NULL"}, Rows(con, "SELECT DocID, InstrumentId, Book, Page, VolCert FROM DocumentInstruments"))
            ' The event log row keeps the leading space of the source number, with event type 1
            ' and user 0.
            Assert.Equal({iDocID & "| 2014-000123|1|0"}, Rows(con, "SELECT DocID, DocNumber, EventType, UserID FROM EventLogs"))
            Assert.Equal(0, Count(con, "Receipts"))
            Assert.Equal(0, Count(con, "ConversionLog"))
        End Sub)
    End Sub

    ''' <summary>
    ''' feeField is empty in the effective mapping; only the uncalled setters name a fee column ("Fee1").
    ''' </summary>
    <Fact>
    Public Sub PaidDocumentsGetNumberedReceiptsAndFees()
        ' feeField is module-level state read by the routine; the Finally puts the saved value
        ' back even if an assertion fails, so other tests keep the usual mapping.
        Dim sFeeField As String = modMain.feeField
        modMain.feeField = "Fee1"
        Try
            WithDestination(Sub(con)
                Dim iDeptID As Integer = GlobalMethods.GetDepartmentID(con, "Land Records")
                Dim iInstID As Integer = AddInstrument(con, "WD", iDeptID)
                ' Fee1 is given as the text "25.50", as DBNull and as the integer 10, so both text
                ' and numeric fees are parsed.
                ConvertDocuments(con, New Dictionary(Of Integer, String) From {{5, "WD"}},
                                 TransactionItems({1, "P-1", 5, "1", "1", "25.50"}, {2, "P-2", 5, "1", "2", DBNull.Value}, {3, "P-3", 5, "1", "3", 10}))

                Dim iDoc1 As Integer = GlobalMethods.GetDocID(con, "P-1", iDeptID)
                Dim iDoc3 As Integer = GlobalMethods.GetDocID(con, "P-3", iDeptID)
                ' Receipts are numbered in order of the paid rows only: P-1 gets 1 and CO000001,
                ' P-3 gets 2 and CO000002, and the unpaid P-2 uses up no number.
                Assert.Equal({"1|CO000001|25.5000", "2|CO000002|10.0000"}, Rows(con, "SELECT ReceiptID, ReceiptNumber, Amount FROM Receipts ORDER BY ReceiptID"))
                Assert.Equal(dtRecorded, CDate(TestDatabase.Scalar(con, "SELECT ReceiptDateTime FROM Receipts WHERE ReceiptID = 1")))
                ' P-2 has ReceiptID 0 and zero amounts rather than NULLs; FilingFee and Paid equal
                ' the fee for paid rows.
                Assert.Equal({"P-1|1|25.5000|25.5000", "P-2|0|0.0000|0.0000", "P-3|2|10.0000|10.0000"}, Rows(con, "SELECT DocNumber, ReceiptID, FilingFee, Paid FROM Documents ORDER BY DocID"))
                ' Each receipt gets exactly one item and one transaction, tied to the document,
                ' its instrument and its department.
                Assert.Equal({"1|" & iDoc1 & "|" & iInstID & "|" & iDeptID & "|25.5000", "2|" & iDoc3 & "|" & iInstID & "|" & iDeptID & "|10.0000"},
                             Rows(con, "SELECT ReceiptID, DocID, InstrumentID, DepartmentID, Amount FROM ReceiptItems ORDER BY ReceiptID"))
                Assert.Equal({"1|" & iDoc1 & "|25.5000", "2|" & iDoc3 & "|10.0000"}, Rows(con, "SELECT ReceiptID, DocID, Amount FROM Transactions ORDER BY ReceiptID"))
            End Sub)
        Finally
            modMain.feeField = sFeeField
        End Try
    End Sub

    <Fact>
    Public Sub DepartmentComesFromTheInstrumentElseTheChosenDepartmentElseRealEstate()
        ' The routine is driven with the default frmMain instance, whose department combo text the
        ' test sets between runs.
        Dim form = PriraRel.My.MyProject.Forms.frmMain
        WithDestination(Sub(con)
            Dim iLandID As Integer = GlobalMethods.GetDepartmentID(con, "Land Records")
            AddInstrument(con, "WD", iLandID)
            AddInstrument(con, "ML", 0)
            Dim instMap As New Dictionary(Of Integer, String) From {{5, "WD"}, {53, "ML"}}
            form.cboDepartments.Text = ""
            ' D-1's instrument WD has Land Records; D-2's instrument ML has none and the combo is
            ' empty, so D-2 falls to Real Estate.
            ConvertDocuments(con, instMap, TransactionItems({1, "D-1", 5, "1", "1", 0}, {2, "D-2", 53, "1", "2", 0}))
            form.cboDepartments.Text = "Marriage Cert"
            ' With a department chosen, D-3's department-less ML instrument takes the chosen one.
            ConvertDocuments(con, instMap, TransactionItems({3, "D-3", 53, "1", "3", 0}))
            ' Cleared so later tests see an empty combo.
            form.cboDepartments.Text = ""

            Assert.Equal({"D-1|Land Records", "D-2|Real Estate", "D-3|Marriage Cert"},
                         Rows(con, "SELECT DocNumber, DepartmentName FROM Documents JOIN Departments ON Documents.DepartmentID = Departments.DepartmentID ORDER BY DocID"))
        End Sub)
    End Sub

    ''' <summary>
    ''' A number with a space, a book or page with a leading zero and an unmapped DocTypeId each
    ''' leave one ConversionLog row and nothing else; the next good row is still converted.
    ''' </summary>
    <Fact>
    Public Sub RejectedDocumentRowsAreLoggedAndNotConverted()
        WithDestination(Sub(con)
            AddInstrument(con, "WD", 0)
            ' Rows 1 to 5 each break one rule (space in number, book with leading zero, page with
            ' leading zero, both, unmapped DocTypeId 99); row 6 is valid and follows them.
            ConvertDocuments(con, New Dictionary(Of Integer, String) From {{5, "WD"}},
                             TransactionItems({1, "2014 77", 5, "12", "34", 0}, {2, "2014-78", 5, "012", "34", 0}, {3, "2014-79", 5, "12", "034", 0},
                                              {4, "2014-80", 5, "012", "034", 0}, {5, "2014-81", 99, "12", "34", 0}, {6, "2014-82", 5, "12", "34", 0}))

            ' Only the valid row becomes a document and only it gets a conversion key, so a
            ' rejected row leaves nothing half-written.
            Assert.Equal({"2014-82"}, Rows(con, "SELECT DocNumber FROM Documents"))
            Assert.Equal({"6"}, Rows(con, "SELECT DocumentID FROM ConversionKey"))
            ' Book and page rejections share this suffix; when both have zeroes the field names
            ' are joined as "Book,Page".
            Dim sZeroes As String = " have(has) leading zeroes and Change Order is needed to correct this.|Exception occurred creating document record"
            ' All rejected rows log DocID 0 because no document exists for them.
            Assert.Equal({"0|2014 77|Exception|Document Number has spaces in it so we know we need to fix them|Exception occurred creating document record",
                          "0|2014-78|Exception|Book" & sZeroes, "0|2014-79|Exception|Page" & sZeroes, "0|2014-80|Exception|Book,Page" & sZeroes,
                          "0|2014-81|Unexpected_DocType|Unexpected Doc Type|Unexpected Doc Type, Document Not Converted"},
                         Rows(con, "SELECT DocID, DocNumber, Type, Exception, Comment FROM ConversionLog ORDER BY LogId"))
            ' The unmapped doc type is logged with its source DocTypeId as NewValue.
            Assert.Equal("99", TestDatabase.Scalar(con, "SELECT NewValue FROM ConversionLog WHERE DocNumber = '2014-81'"))
        End Sub)
    End Sub

    ''' <summary>
    ''' The guard at modMain.AcclaimDocuments.vb:108 (mended: it tested the volume twice) lets a book alone, or a
    ''' page alone, reach the document and its instrument link.
    ''' </summary>
    <Fact>
    Public Sub BookOrPageAloneIsKeptAndNeitherLeavesThemEmpty()
        WithDestination(Sub(con)
            AddInstrument(con, "WD", 0)
            ConvertDocuments(con, New Dictionary(Of Integer, String) From {{5, "WD"}},
                             TransactionItems({1, "B-1", 5, "12", DBNull.Value, 0}, {2, "B-2", 5, DBNull.Value, "7", 0}, {3, "B-3", 5, DBNull.Value, DBNull.Value, 0}))
            ' A missing book or page beside a present one is stored as an empty string, while a
            ' row with neither keeps both NULL.
            Assert.Equal({"B-1|12|", "B-2||7", "B-3|NULL|NULL"}, Rows(con, "SELECT DocNumber, Book, Page FROM Documents ORDER BY DocID"))
            ' The instrument link follows the same rule as the document.
            Assert.Equal({"12|", "|7", "NULL|NULL"}, Rows(con, "SELECT Book, Page FROM DocumentInstruments ORDER BY DocID"))
        End Sub)
    End Sub

    <Fact>
    Public Sub LegalsLandOnTheKeyedDocumentAndUnknownSubdivisionIsLogged()
        WithDestination(Sub(con)
            Dim iDocID As Integer = AddDoc(con, "2014-1", 1)
            AddKey(iDocID, "1001")
            ' The subdivision's code "601" is what the first legal row names in its Subdivision
            ' column.
            DataController.Subdivisions.StoreSubdivision(New Subdivision With {.SubdivisionName = "SUNSET ACRES", .SubdivisionCode = "601"})
            Dim iSubID As Integer = GlobalMethods.GetSubIDByCode(con, "601")
            ' Two rows carry key 1001, which AddKey tied to the document; the 2002 row has no key.
            Drive(Table("TransactionItemId, Subdivision, Block, Lot, Township, Range, PropertySection, District, Unit, LegalDescription, Sequence",
                        {1001, "601", "3", "5", "12N", "5W", "14", "D1", "U2", "LOT 5 BLK 3", 1},
                        {1001, "999", "4", "6", "", "", "", "", "", "", 2}, {2002, "601", "9", "9", "", "", "", "", "", "", 1}),
                  Sub(r) modMain.ProcessAcclaimLegalRecords(r, con, New Status(0)))

            ' The known code resolves to its SubdivisionID, the unknown "999" gives 0 but the
            ' legal is still stored; District lands in Custom1, Unit in Custom2, the description
            ' in Notes and Sequence in LegalSort, with Page 0.
            Assert.Equal({iDocID & "|" & iSubID & "|3|5|12N|5W|14|D1|U2|LOT 5 BLK 3|0|1", iDocID & "|0|4|6|||||||0|2"},
                         Rows(con, "SELECT DocID, SubdivisionID, Block, Lot, Twp, Range, Section, Custom1, Custom2, Notes, Page, LegalSort FROM Legals ORDER BY LegalSort"))
            ' The 2002 row leaves neither a legal nor a log entry.
            Assert.Equal({iDocID & "|2014-1|AcclaimLegals|Invalid Subdivision|999"},
                         Rows(con, "SELECT DocID, DocNumber, ConversionSection, Type, OriginalValue FROM ConversionLog"))
        End Sub)
    End Sub

    ''' <summary>
    ''' Legals for documents converted from Laserfiche: found by number in department 1, or 2 for
    ''' DP; township and range cut before "("; an unknown name logged only for SUBDIV or CONDO.
    ''' </summary>
    <Fact>
    Public Sub LaserficheLegalUpdatesFindTheDocumentByNumberAndDepartment()
        WithDestination(Sub(con)
            Dim iDocID As Integer = AddDoc(con, "B-100", 1)
            ' Same number in department 2, the one the DP doc type selects.
            Dim iPlatID As Integer = AddDoc(con, "B-100", 2)
            ' Rows with fewer values leave Township, Range and the later columns DBNull; B-999 has
            ' no document.
            Drive(Table("InstrumentNumber, DocType, LegalDescription, Subdivision, Lot, Block, Township, Range, PropertySection, Unit, District",
                        {"B-100", "WD", "FIRST", "SUNSET SUBDIV", "1", "A", "12N (NORTH)", "5W (WEST)"},
                        {"B-100", "WD", "SECOND", "RIVER FARM", "2", "B"},
                        {"B-100", "DP", "PLAT", "LAKE CONDO", "3", "C"},
                        {"B-999", "WD", "NONE", "", "4", "D"}),
                  Sub(r) modMain.ProcessAcclaimLaserficheLegalUpdates(r, con, New Status(0)))

            ' Township and range lose the " (...)" part; LegalSort counts per document, so the
            ' plat's legal is 1 again.
            Assert.Equal({iDocID & "|1|A|12N|5W|FIRST|1", iDocID & "|2|B|||SECOND|2", iPlatID & "|3|C|||PLAT|1"},
                         Rows(con, "SELECT DocID, Lot, Block, Twp, Range, Notes, LegalSort FROM Legals ORDER BY DocID, LegalSort"))
            ' RIVER FARM, also unknown, is not logged; B-999 leaves no trace.
            Assert.Equal({iDocID & "|Invalid Subdivision|SUNSET SUBDIV", iPlatID & "|Invalid Subdivision|LAKE CONDO"},
                         Rows(con, "SELECT DocID, Type, OriginalValue FROM ConversionLog ORDER BY LogId"))
        End Sub)
    End Sub

    <Fact>
    Public Sub NoteAndAddressUpdatesRewriteOnlyReturnFieldsAndNotes()
        WithDestination(Sub(con)
            AddDoc(con, "B-100", 1)
            AddDoc(con, "B-100", 2)
            AddDoc(con, "B-200", 1)
            ' "B-100 " has a trailing space and still finds the department 1 document; B-300 has
            ' no document.
            Dim dt As DataTable = TransactionItems({1, "B-100 "}, {2, "B-100"}, {3, "B-300"})
            ' Added after the rows exist, so rows 0 and 2 get DBNull DocType and only row 1 is DP.
            dt.Columns.Add("DocType", GetType(Object))
            dt.Rows(1)("DocType") = "DP"
            dt.Rows(1)("Comments") = "PLAT NOTE"
            ' With Comments2 empty, Notes is just "PLAT NOTE" with no CRLF.
            dt.Rows(1)("Comments2") = DBNull.Value
            Drive(dt, Sub(r) modMain.ProcessAcclaimLaserficheNoteAddressUpdates(r, con, New Status(0)))

            ' Book stays 5 on every row, and B-200, which no source row names, keeps its old notes
            ' and return fields.
            Assert.Equal({"B-100|1|5|FIRST NOTE" & vbCrLf & "SECOND NOTE|TITLE CO|1 MAIN ST|SUITE 2|SPRINGFIELD|IL|62701",
                          "B-100|2|5|PLAT NOTE|TITLE CO|1 MAIN ST|SUITE 2|SPRINGFIELD|IL|62701",
                          "B-200|1|5|OLD NOTE|OLD NAME|NULL|NULL|NULL|NULL|NULL"},
                         Rows(con, "SELECT DocNumber, DepartmentID, Book, Notes, ReturnTo, ReturnAdd1, ReturnAdd2, ReturnCity, ReturnState, ReturnZip FROM Documents ORDER BY DocID"))
            Assert.Equal(0, Count(con, "ConversionLog"))
        End Sub)
    End Sub

    ''' <summary>
    ''' The related document is found by its key, else by number in the from-document's department,
    ''' else kept as a bare number; a from-item without a key is skipped.
    ''' </summary>
    <Fact>
    Public Sub RelatedDocsLinkByKeyThenByNumberThenKeepTheNumber()
        WithDestination(Sub(con)
            Dim iFromID As Integer = AddDoc(con, "A-1", 1)
            Dim iKeyedID As Integer = AddDoc(con, "A-2", 1)
            Dim iByNumberID As Integer = AddDoc(con, "A-3", 1)
            AddDoc(con, "A-4", 2)
            ' Only A-1 and A-2 get keys; A-3 and A-4 must be found another way or not at all.
            AddKey(iFromID, "1001")
            AddKey(iKeyedID, "1002")
            ' Rows: a keyed target, a target found by number in department 1, a target only in
            ' department 2, and a from-item 5005 with no key.
            Drive(Table("transItemId1, FromInstNum, transItemId2, ToInstNum, FromTransactionItemId, ToTransactionItemId",
                        {1001, "A-1", 1002, "A-2", 1001, 1002},
                        {1001, "A-1", 3003, "A-3", 1001, 3003},
                        {1001, "A-1", 4004, "A-4", 1001, 4004},
                        {5005, "X-1", 1002, "A-2", 5005, 1002}),
                  Sub(r) modMain.ProcessAcclaimRelatedDocs(r, con, New Status(0)))

            ' Linked rows store empty number, book and page, while the unlinked A-4 keeps its
            ' number with RelatedDocID 0 and NULL book and page; the 5005 row adds nothing.
            Assert.Equal({iFromID & "|" & iKeyedID & "|||", iFromID & "|" & iByNumberID & "|||", iFromID & "|0|A-4|NULL|NULL"},
                         Rows(con, "SELECT DocID, RelatedDocID, RelatedDocNumber, RelatedBook, RelatedPage FROM RelatedDocuments ORDER BY RelatedDocumentID"))
            ' Neither the unresolved target nor the skipped from-item is logged.
            Assert.Equal(0, Count(con, "ConversionLog"))
        End Sub)
    End Sub

End Class
