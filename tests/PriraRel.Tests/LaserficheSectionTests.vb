' Drives each per-leaf document routine of modMain on one in-memory TOC row and checks what lands
' in the Documents, Parties, Legals, EventLogs and ConversionLog tables. The routines take their
' field values from Private Shared fields of modMain, so each run first calls SetLF, which clears
' those fields and sets chosen ones by reflection; a routine run without that call would see
' values left from the previous test. TocRow supplies the row and maps its volume, and Run passes
' it with a fresh command, status and log list. Results are read back with Rows, which flattens
' each row to "|"-joined text compared against expected strings.
Imports System.Data.SqlClient
Imports System.Reflection
Imports ConversionStorage.Domain
Imports PriraRel

''' <summary>
''' The per-leaf Laserfiche routines, fed a TOC row and the sLF fields that ProcessLaserfichePropValRecords
''' fills from PROPVAL. Their image step reads the Laserfiche source over OLE DB, which Mono lacks: it
''' ends each document with an Exception row, after the document, parties and legals are stored.
''' </summary>
Public Class LaserficheSectionTests

    ''' <summary>
    ''' The shape of the per-leaf routines.
    ''' </summary>
    Private Delegate Sub Leaf(ByVal dataReader As Object, ByVal conSrc As Object, ByVal con As SqlConnection, ByVal cmd As SqlCommand, ByVal status As Status, ByVal logs As List(Of ConversionLog))

    ''' <summary>
    ''' Exception text expected for a number containing a space, asserted six times in the rejection
    ''' test.
    ''' </summary>
    Private Const SPACES_MESSAGE As String = "Document Number has spaces in it so we know we need to fix them"

    ''' <summary>
    ''' Clears the sLF fields as PropVal does, then sets the given name, value pairs (they are Private to modMain).
    ''' </summary>
    Private Shared Sub SetLF(ByVal ParamArray nameValuePairs() As Object)
        ' Clearing first stops values from an earlier test or loop pass leaking into the next run,
        ' since the fields are shared.
        modMain.clearLaserficheFields()
        For i As Integer = 0 To nameValuePairs.Length - 1 Step 2
            ' Looks each name up among modMain's non-public static fields; the value must fit the
            ' field's type, e.g. dtLFRecDate takes a Date literal, and a misspelt name makes
            ' GetField return Nothing so SetValue throws.
            GetType(modMain).GetField(CStr(nameValuePairs(i)), BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, nameValuePairs(i + 1))
        Next
    End Sub

    ''' <summary>
    ''' A reader on one TOC row (column names from modMain's lfToc* fields); its volume is mapped, as
    ''' the Laserfiche initializer would.
    ''' </summary>
    Private Shared Function TocRow(ByVal iTocID As Integer) As IDataReader
        ' Maps vol_id 7, used by the row below, in the shared dictionary before any routine reads
        ' it.
        modMain.volumeDictionary(7) = "VOL7"
        Dim table As New DataTable()
        table.Columns.Add("tocid", GetType(Integer))
        table.Columns.Add("pagecount", GetType(Integer))
        table.Columns.Add("created", GetType(Date))
        table.Columns.Add("modified", GetType(Date))
        table.Columns.Add("vol_id", GetType(Integer))
        ' Page count 2 is why every DOCS row stored from this row shows 2 in its Pages column.
        table.Rows.Add(iTocID, 2, #1/2/2014 9:00:00 AM#, #1/3/2014#, 7)
        Dim reader = table.CreateDataReader()
        reader.Read()
        Return reader
    End Function

    Private Shared Sub AddInstrument(ByVal con As SqlConnection, ByVal sCode As String, ByVal sDeptName As String)
        ' The code doubles as the instrument name, and the department is found or created by name,
        ' so tests need not seed Departments.
        Dim cmd As New SqlCommand("INSERT INTO Instruments (InstrumentName, Code, DepartmentID) VALUES (@code, @code, @deptID)", con)
        cmd.Parameters.AddWithValue("@code", sCode)
        cmd.Parameters.AddWithValue("@deptID", GlobalMethods.GetDepartmentID(con, sDeptName))
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' The rows of a query, each as its values joined by "|" (dates as yyyy-MM-dd, NULL as "").
    ''' </summary>
    Private Shared Function Rows(ByVal con As SqlConnection, ByVal sql As String) As String()
        Dim result As New List(Of String)
        Using reader = New SqlCommand(sql, con).ExecuteReader()
            While reader.Read()
                ' Dates are cut to yyyy-MM-dd so expectations do not depend on time or culture; a
                ' NULL value turns into "" between the bars.
                result.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(
                    Function(i) If(TypeOf reader(i) Is Date, CDate(reader(i)).ToString("yyyy-MM-dd"), reader(i).ToString()))))
            End While
        End Using
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' DocumentInstruments is inner-joined, so a document without an instrument link is not listed;
    ''' Instruments is left-joined, so a link with no matching instrument shows an empty Code.
    ''' </summary>
    Private Const DOCS As String = "SELECT d.DocNumber, p.DepartmentName, i.Code, d.RecordDateTime, d.Pages, d.Book, d.Page, d.FileNumber FROM Documents d " &
        "JOIN Departments p ON p.DepartmentID = d.DepartmentID JOIN DocumentInstruments di ON di.DocID = d.DocID " &
        "LEFT JOIN Instruments i ON i.InstrumentID = di.InstrumentId ORDER BY d.DocID"
    ''' <summary>
    ''' PartyType 0 and 1 separate the grantor and grantee lists, and SortOrder numbers each list
    ''' from 1.
    ''' </summary>
    Private Const PARTIES As String = "SELECT d.DocNumber, PartyName, PartyType, SortOrder FROM Parties JOIN Documents d ON d.DocID = Parties.DocID ORDER BY PartyID"
    Private Const LOGS As String = "SELECT ConversionSection, Type, DocNumber FROM ConversionLog ORDER BY LogId"

    ''' <summary>
    ''' Runs a leaf routine on the TOC row with a fresh command, status and log list.
    ''' </summary>
    Private Shared Sub Run(ByVal routine As Leaf, ByVal con As SqlConnection)
        ' TOC id 4001 with Nothing for the source connection; fresh status and log list keep runs
        ' independent.
        routine(TocRow(4001), Nothing, con, New SqlCommand(), New Status(), New List(Of ConversionLog))
    End Sub

    <Fact>
    Public Sub DepositPlatTakesThePlatNumberAndStoresPartiesAndLegals()
        Using db As New TestDatabase()
            ' Provides the EventLogs and ConversionLog tables the routines write to and the
            ' assertions read.
            db.CreateTrackingTables()
            Dim con = db.Open()
            AddInstrument(con, "DP", "Deposit Plats")
            SetLF("sLFPlatNo", "123", "sLFReceptNum", "555", "dtLFRecDate", #3/5/1990#, "sLFBook", "12", "sLFPage", "34", "sLFGrantors", "SMITH,DOE",
                  "sLFSurveyor", "JONES", "sLFCompany", "ACME", "sLFSection", "4", "sLFTownship", "5S", "sLFRange", "68W")
            Run(AddressOf modMain.ProcessLaserficheDepositPlatDocuments, con)
            ' The plat number 123, not the reception number 555, becomes DocNumber; FileNumber
            ' stays empty.
            Assert.Equal({"123|Deposit Plats|DP|1990-03-05|2|12|34|"}, Rows(con, DOCS))
            ' Grantors split at the comma into SortOrder 1 and 2, the surveyor is appended to that
            ' list as 3, and the company starts the grantee list at 1.
            Assert.Equal({"123|SMITH|0|1", "123|DOE|0|2", "123|JONES|0|3", "123|ACME|1|1"}, Rows(con, PARTIES))
            ' Section, township and range of the single position make one legal with LegalSort 1.
            Assert.Equal({"4|5S|68W|1"}, Rows(con, "SELECT Section, Twp, [Range], LegalSort FROM Legals"))
            Assert.Equal({"123|1"}, Rows(con, "SELECT DocNumber, EventType FROM EventLogs"))
            ' The only log row is the image step's Exception, filed under section LFDepositPlats.
            Assert.Equal({"LFDepositPlats|Exception|123"}, Rows(con, LOGS))
        End Using
    End Sub

    <Fact>
    Public Sub PlatWithoutNumberTakesPvseqAndKeepsAnUnexpectedDocType()
        Using db As New TestDatabase()
            db.CreateTrackingTables()
            Dim con = db.Open()
            AddInstrument(con, "SUB", "Real Estate")
            ' With no reception number, sLFPVSEQ 77 yields the number PVSEQ-77; quarter section NE
            ' is the only legal field.
            SetLF("sLFPVSEQ", "77", "sLFDocType", "SUB", "dtLFRecDate", #6/1/1975#, "sLFGrantors", "CITY OF LOVELAND", "sLFQuarterSec", "NE")
            Run(AddressOf modMain.ProcessLaserfichePlatDocuments, con)
            ' The document is still stored with instrument SUB despite the unexpected type.
            Assert.Equal({"PVSEQ-77|Real Estate|SUB|1975-06-01|2|||"}, Rows(con, DOCS))
            Assert.Equal({"PVSEQ-77|CITY OF LOVELAND|0|1"}, Rows(con, PARTIES))
            ' Quarter section NE is stored with its marker as NE4.
            Assert.Equal({"NE4"}, Rows(con, "SELECT Legal FROM Legals"))
            ' The unexpected type is logged with PLT as OriginalValue and SUB as NewValue, before
            ' the image step's Exception.
            Assert.Equal({"LFPlats|Unexpected DocType|PLT|SUB", "LFPlats|Exception|PLAT|SUB"},
                         Rows(con, "SELECT ConversionSection, Type, OriginalValue, NewValue FROM ConversionLog ORDER BY LogId"))
        End Using
    End Sub

    <Fact>
    Public Sub DeathIsAlwaysStoredAsDeathCertificate()
        Using db As New TestDatabase()
            db.CreateTrackingTables()
            Dim con = db.Open()
            AddInstrument(con, "DC", "Real Estate")
            ' The type OBITUARY is overridden: the document gets instrument DC and no Unexpected
            ' DocType row is logged.
            SetLF("sLFReceptNum", "2001", "sLFDocType", "OBITUARY", "dtLFRecDate", #2/3/1961#, "sLFGrantors", "DOE JOHN", "sLFSection", "12")
            Run(AddressOf modMain.ProcessLaserficheDeathDocuments, con)
            Assert.Equal({"2001|Real Estate|DC|1961-02-03|2|||"}, Rows(con, DOCS))
            Assert.Equal({"2001|DOE JOHN|0|1"}, Rows(con, PARTIES))
            Assert.Equal({"12"}, Rows(con, "SELECT Section FROM Legals"))
            Assert.Equal({"LFDeaths|Exception|2001"}, Rows(con, LOGS))
        End Using
    End Sub

    <Fact>
    Public Sub MilitaryDischargeStoresPartiesButNoLegals()
        Using db As New TestDatabase()
            db.CreateTrackingTables()
            Dim con = db.Open()
            AddInstrument(con, "MDS", "Real Estate")
            ' Book 5 is kept, but Section 9 produces no legal for this leaf, and DD214 is logged
            ' as unexpected.
            SetLF("sLFReceptNum", "3001", "sLFDocType", "DD214", "dtLFRecDate", #8/9/1946#, "sLFBook", "5", "sLFGrantors", "ROE RICHARD", "sLFSection", "9")
            Run(AddressOf modMain.ProcessLaserficheMilitaryDischargeDocuments, con)
            Assert.Equal({"3001|Real Estate|MDS|1946-08-09|2|5||"}, Rows(con, DOCS))
            Assert.Equal({"3001|ROE RICHARD|0|1"}, Rows(con, PARTIES))
            Assert.Empty(Rows(con, "SELECT * FROM Legals"))
            Assert.Equal({"LFMilitary|Unexpected DocType|3001", "LFMilitary|Exception|3001"}, Rows(con, LOGS))
        End Using
    End Sub

    <Fact>
    Public Sub MarriageLicenseGoesToMarriageCertWithItsApplicationNumber()
        Using db As New TestDatabase()
            db.CreateTrackingTables()
            Dim con = db.Open()
            AddInstrument(con, "ML", "Marriage Cert")
            SetLF("sLFReceptNum", "4001", "sLFApplicationNumber", "A-77", "dtLFRecDate", #5/6/1999#, "sLFGrantors", "GROOM GARY", "sLFGrantees", "BRIDE BETTY")
            Run(AddressOf modMain.ProcessLaserficheMarriageLicenseDocuments, con)
            ' The application number A-77 lands in FileNumber, the last DOCS column.
            Assert.Equal({"4001|Marriage Cert|ML|1999-05-06|2|||A-77"}, Rows(con, DOCS))
            ' The single grantor and grantee each open their own list at SortOrder 1.
            Assert.Equal({"4001|GROOM GARY|0|1", "4001|BRIDE BETTY|1|1"}, Rows(con, PARTIES))
            Assert.Equal({"LFMarriageLics|Exception|4001"}, Rows(con, LOGS))
        End Using
    End Sub

    ''' <summary>
    ''' One number and three grantor slots give 500A, 500B and 500C, each with its own date and names.
    ''' Each run ends at the image step after one insert, so the row is run once per slot: the slots
    ''' already stored are then duplicates, logged and skipped.
    ''' </summary>
    <Fact>
    Public Sub OldMarriageLicenseSplitsItsListsIntoLetteredDocuments()
        Using db As New TestDatabase()
            db.CreateTrackingTables()
            Dim con = db.Open()
            AddInstrument(con, "ML", "Marriage Cert")
            ' Three identical runs: the first stores 500A; the second logs 500A as a duplicate and
            ' stores 500B; the third logs 500A and 500B and stores 500C, giving the duplicate list
            ' below.
            For i As Integer = 1 To 3
                ' Slot 1 takes the first grantor, grantee and date; slot 3 has no grantee and an
                ' empty date, so 500C falls back to dtLFRecDate 6/7/1952.
                SetLF("sLFReceptNum", "500", "sLFGrantors", "ADAMS A,BAKER B,COOK C", "sLFGrantees", "DAVIS D,EVANS E", "sLFRecDateTxt", "01/02/1950,03/04/1951,",
                      "dtLFRecDate", #6/7/1952#, "sLFApplicationNumber", "OLD-1")
                Run(AddressOf modMain.ProcessLaserficheOldMarriageLicenseDocuments, con)
            Next
            Assert.Equal({"500A|Marriage Cert|ML|1950-01-02|2|||OLD-1", "500B|Marriage Cert|ML|1951-03-04|2|||OLD-1", "500C|Marriage Cert|ML|1952-06-07|2|||OLD-1"},
                         Rows(con, DOCS))
            Assert.Equal({"500A|ADAMS A|0|1", "500A|DAVIS D|1|1", "500B|BAKER B|0|1", "500B|EVANS E|1|1", "500C|COOK C|0|1"}, Rows(con, PARTIES))
            Assert.Equal({"500A", "500A", "500B"}, Rows(con, "SELECT DocNumber FROM ConversionLog WHERE Type = 'Duplicate Doc Numbers'"))
            ' Three grantors against two grantees give one name-mismatch entry per run.
            Assert.Equal({"3"}, Rows(con, "SELECT COUNT(*) FROM ConversionLog WHERE Type = 'Old Marriage License Name Mismatch'"))
        End Using
    End Sub

    <Fact>
    Public Sub DailyRecordingSubstitutesTheCodeAndOnlyCountsExistingNumbers()
        Dim sLogFile As String = Path.GetTempFileName()
        ' The routine writes pre-existing numbers to this shared writer, so it is opened first and
        ' closed in Finally even when an assertion fails; the file is read only after closing,
        ' once the text is flushed.
        GlobalMethods.mDailyRecExistingLogFileFileStream = New FileStream(sLogFile, FileMode.Create)
        GlobalMethods.mDailyRecExistingLogFileStreamWriter = New StreamWriter(GlobalMethods.mDailyRecExistingLogFileFileStream)
        Try
            Using db As New TestDatabase()
                db.CreateTrackingTables()
                Dim con = db.Open()
                AddInstrument(con, "RJG", "Recording")
                ' The counter is shared across tests, so the check compares with its value before
                ' the runs, not with zero.
                Dim iSkipped As Integer = modMain.intTotalAlreadyExistsRecptNumsSkipped
                ' Cleared so the SJ count reflects only this test.
                modMain.existingDocTypeDictionary.Clear()
                ' The same number twice: the first run stores it, the second finds it, counts SJ,
                ' bumps the counter and writes the log line.
                For i As Integer = 1 To 2
                    SetLF("sLFReceptNum", "2010-1234", "sLFDocType", "SJ", "dtLFRecDate", #7/8/2010#, "sLFBook", "1500", "sLFPage", "20",
                          "sLFGrantors", "BANK", "sLFGrantees", "OWNER", "sLFRange", "68W")
                    Run(AddressOf modMain.ProcessLaserficheDailyRecordingsDocuments, con)
                Next
                ' Type ZZZ matches no instrument, yet the document is stored with an empty Code.
                SetLF("sLFReceptNum", "NI-5", "sLFDocType", "ZZZ", "dtLFRecDate", #7/9/2010#)
                Run(AddressOf modMain.ProcessLaserficheDailyRecordingsDocuments, con)

                ' SJ is replaced by code RJG; FileNumber takes 2010 from 2010-1234, while NI-5
                ' keeps its whole number.
                Assert.Equal({"2010-1234|Recording|RJG|2010-07-08|2|1500|20|2010", "NI-5|Recording||2010-07-09|2|||NI-5"}, Rows(con, DOCS))
                ' Both documents share the one Recording department that AddInstrument created.
                Assert.Equal({"1|1"}, Rows(con, "SELECT MIN(DepartmentID), COUNT(*) FROM Departments"))
                Assert.Equal({"2010-1234|BANK|0|1", "2010-1234|OWNER|1|1"}, Rows(con, PARTIES))
                Assert.Equal({"68W"}, Rows(con, "SELECT [Range] FROM Legals"))
                Assert.Equal({"2010-1234|1", "NI-5|1"}, Rows(con, "SELECT DocNumber, EventType FROM EventLogs ORDER BY EventLogID"))
                Assert.Equal(iSkipped + 1, modMain.intTotalAlreadyExistsRecptNumsSkipped)
                Assert.Equal(1, modMain.existingDocTypeDictionary("SJ"))
            End Using
        Finally
            GlobalMethods.mDailyRecExistingLogFileStreamWriter.Close()
            GlobalMethods.mDailyRecExistingLogFileStreamWriter = Nothing
            GlobalMethods.mDailyRecExistingLogFileFileStream = Nothing
        End Try
        ' The log line carries number, book/page and original type in this layout.
        Assert.Contains("Pre-existing Reception #: 2010-1234 Book: 1500/20 DocType: SJ", File.ReadAllText(sLogFile))
        File.Delete(sLogFile)
    End Sub

    ''' <summary>
    ''' Legals from the comma lists: ParseLegal or the ";" tokens give lot/block/unit/tract, quarter
    ''' sections get their markers (W1/2 SW1/4 is W2), range text and VOID go to the notes of their
    ''' own position only.
    ''' </summary>
    <Fact>
    Public Sub LegalSplitsTheListsParsesTheSubdivisionAndMarksQuarterSections()
        Using db As New TestDatabase()
            db.CreateTrackingTables()
            Dim con = db.Open()
            Dim legals As String = "SELECT DocID, Section, Twp, [Range], Legal, Lot, Block, Custom1, Custom2, LegalSort FROM Legals ORDER BY LegalID"
            ' Two positions in the comma lists; the township has one entry, so only position 1
            ' gets 5S, and sLFSecU Y adds "-SOUTH OF UTE LINE" to the notes.
            SetLF("sLFReceptNum", "9001", "sLFSubDivisionOther", "LOT 5 BLK 3 SUNSET ACRES", "sLFSecU", "Y", "sLFSection", "1,2", "sLFTownship", "5S",
                  "sLFRange", "68W (LOT 2),69W", "sLFQuarterSec", "W1/2 SW1/4,NESW")
            ' Called directly with DocID 42, so that value, not a stored document's id, appears in
            ' the Legals rows.
            modMain.ProcessLaserficheLegal(42, TocRow(4001), con, New SqlCommand(), New Status(), New List(Of ConversionLog))
            ' The ";" tokens give lot 7 (its EXCEPT text stays in notes), block 2, unit 4A and
            ' tract B; VOID in the quarter list goes to notes only.
            SetLF("sLFReceptNum", "9002", "sLFSubDivisionOther", "LOT 7 EXCEPT N 10 FT; BLK 2; UNIT 4A; TRACT B", "sLFQuarterSec", "VOID")
            modMain.ProcessLaserficheLegal(43, TocRow(4002), con, New SqlCommand(), New Status(), New List(Of ConversionLog))
            SetLF("sLFReceptNum", "9003")
            ' No legal fields set, so DocID 44 stores no row.
            modMain.ProcessLaserficheLegal(44, TocRow(4003), con, New SqlCommand(), New Status(), New List(Of ConversionLog))
            ' Text after the range 70W goes to position 1's notes; position 2 has only its
            ' section.
            SetLF("sLFReceptNum", "9004", "sLFSection", "3,4", "sLFRange", "70W EXTRA")
            modMain.ProcessLaserficheLegal(45, TocRow(4004), con, New SqlCommand(), New Status(), New List(Of ConversionLog))

            ' W1/2 SW1/4 becomes W2 and NESW becomes NE4SW4; the parsed lot and block repeat on
            ' both positions of 42, tract goes to Custom1 and unit to Custom2.
            Assert.Equal({"42|1|5S|68W|W2|5|3|||1", "42|2||69W|NE4SW4|5|3|||2", "43|||||7|2|B|4A|1", "45|3||70W||||||1", "45|4||||||||2"}, Rows(con, legals))
            ' "(LOT 2)" from the first range is added only to the first position's notes.
            Assert.Equal({"LOT 5 BLK 3 SUNSET ACRES-SOUTH OF UTE LINE,(LOT 2)", "LOT 5 BLK 3 SUNSET ACRES-SOUTH OF UTE LINE",
                          "LOT 7 EXCEPT N 10 FT; BLK 2; UNIT 4A; TRACT B,VOID", "EXTRA", ""},
                         Rows(con, "SELECT Notes FROM Legals ORDER BY LegalID"))
            ' None of these inputs logs anything.
            Assert.Empty(Rows(con, LOGS))
        End Using
    End Sub

    <Fact>
    Public Sub WO29891RowBecomesAnLFDocumentWithItsParties()
        Using db As New TestDatabase()
            db.CreateTrackingTables()
            Dim con = db.Open()
            AddInstrument(con, "LF", "Real Estate")
            Dim table As New DataTable()
            ' Column names are those the routine reads, including "Page Count" with its space and
            ' a "Date" column typed Date.
            For Each sColumn As String In {"Name", "ReceptionNo", "BookNo", "PageNo", "Grantors", "Grantees"}
                table.Columns.Add(sColumn, GetType(String))
            Next
            table.Columns.Add("Date", GetType(Date))
            table.Columns.Add("Page Count", GetType(Integer))
            table.Rows.Add("LF-88001", "88001", "200", "15", "ALPHA,BETA", "GAMMA", #4/5/1988#, 3)
            ' The second row has only a grantee: its Name becomes the number, and the missing date
            ' shows as 1900-01-01.
            table.Rows.Add("NAME-9", DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, "DELTA", DBNull.Value, 1)
            Dim reader = table.CreateDataReader()
            While reader.Read()
                modMain.ProcessLaserficheWO29891Data(Nothing, reader, con, New SqlCommand(), New Status(), New List(Of ConversionLog))
            End While
            ' ReceptionNo, not Name, is the number when present; book, page and page count come
            ' from their columns.
            Assert.Equal({"88001|Real Estate|LF|1988-04-05|3|200|15|", "NAME-9|Real Estate|LF|1900-01-01|1|||"}, Rows(con, DOCS))
            Assert.Equal({"88001|ALPHA|0|1", "88001|BETA|0|2", "88001|GAMMA|1|1", "NAME-9|DELTA|1|1"}, Rows(con, PARTIES))
            Assert.Equal({"LFWO29891|Exception|88001", "LFWO29891|Exception|NAME-9"}, Rows(con, LOGS))
        End Using
    End Sub

    ''' <summary>
    ''' Entries gathered before a document fails (no date and no instrument, then a book with a
    ''' leading zero; a marriage application's unexpected type, then its image step) are stored
    ''' under that document and cleared, not left in the shared list for the next document.
    ''' </summary>
    <Fact>
    Public Sub EntriesOfAFailedDocumentAreStoredUnderItAndCleared()
        Using db As New TestDatabase()
            db.CreateTrackingTables()
            Dim con = db.Open()
            Dim logs As New List(Of ConversionLog)
            ' Each routine meets number 6001 with no date, no instrument and book 012, which fails
            ' the document after logging Invalid Date and Invalid Entry.
            Dim routines As Leaf() = {AddressOf modMain.ProcessLaserfichePlatDocuments, AddressOf modMain.ProcessLaserficheDeathDocuments,
                                      AddressOf modMain.ProcessLaserficheMilitaryDischargeDocuments}
            For Each routine As Leaf In routines
                SetLF("sLFReceptNum", "6001", "sLFBook", "012")
                routine(TocRow(4001), Nothing, con, New SqlCommand(), New Status(), logs)
                ' The shared list must be emptied by each routine once its entries are stored.
                Assert.Empty(logs)
            Next
            ' A Marriage Cert document 6002 already exists, so the application routine's
            ' Unexpected DocType entry carries that DocID.
            ConversionStorage.DataController.Documents.StoreDocument(New Document With {.DocNumber = "6002", .RecordDateTime = Now, .DepartmentID = GlobalMethods.GetDepartmentID(con, "Marriage Cert")})
            Dim iLicenseID As Integer = GlobalMethods.GetNewRecordID(con, "Documents")
            SetLF("sLFReceptNum", "6002", "sLFDocType", "MX")
            modMain.ProcessLaserficheMarriageApplicationDocuments(TocRow(4002), Nothing, con, New SqlCommand(), New Status(), logs)
            Assert.Empty(logs)

            ' Entries of the failed Laserfiche documents carry DocID 0, since nothing was stored
            ' for them.
            Assert.Equal({"LFPlats|Invalid Date|6001|0", "LFPlats|Invalid Entry|6001|0", "LFDeaths|Invalid Date|6001|0", "LFDeaths|Invalid Entry|6001|0",
                          "LFMilitary|Invalid Date|6001|0", "LFMilitary|Invalid Entry|6001|0", "LFMarriageApps|Unexpected DocType|6002|" & iLicenseID},
                         Rows(con, "SELECT ConversionSection, Type, DocNumber, DocID FROM ConversionLog WHERE Type <> 'Exception' ORDER BY LogId"))
        End Using
    End Sub

    ''' <summary>
    ''' A number already in the department is logged as a duplicate with the existing DocID and not
    ''' stored again, in every leaf routine.
    ''' </summary>
    <Fact>
    Public Sub DuplicateReceptionNumberIsLoggedAndSkipped()
        Using db As New TestDatabase()
            db.CreateTrackingTables()
            Dim con = db.Open()
            Dim iDocIDs As New List(Of Integer)
            ' Number 7777 is stored once in each of three departments, recording each new DocID.
            For Each sDept As String In {"Deposit Plats", "Real Estate", "Marriage Cert"}
                ConversionStorage.DataController.Documents.StoreDocument(New Document With {.DocNumber = "7777", .RecordDateTime = Now, .DepartmentID = GlobalMethods.GetDepartmentID(con, sDept)})
                iDocIDs.Add(GlobalMethods.GetNewRecordID(con, "Documents"))
            Next
            Dim routines As Leaf() = {AddressOf modMain.ProcessLaserficheDepositPlatDocuments, AddressOf modMain.ProcessLaserfichePlatDocuments,
                AddressOf modMain.ProcessLaserficheDeathDocuments, AddressOf modMain.ProcessLaserficheMilitaryDischargeDocuments,
                AddressOf modMain.ProcessLaserficheMarriageLicenseDocuments, AddressOf modMain.ProcessLaserficheOldMarriageLicenseDocuments}
            For Each routine As Leaf In routines
                SetLF("sLFReceptNum", "7777", "sLFGrantors", "X")
                Run(routine, con)
            Next
            Assert.Equal({"3"}, Rows(con, "SELECT COUNT(*) FROM Documents"))
            ' Maps each routine to its department's document: deposit plats to 0, plats, deaths
            ' and military to Real Estate, and both marriage routines to Marriage Cert.
            Assert.Equal({0, 1, 1, 1, 2, 2}.Select(Function(i) iDocIDs(i) & "|7777"),
                         Rows(con, "SELECT DocID, DocNumber FROM ConversionLog WHERE Type = 'Duplicate Doc Numbers' ORDER BY LogId"))
            ' Skipped duplicates store no parties either.
            Assert.Empty(Rows(con, "SELECT * FROM Parties"))
        End Using
    End Sub

    ''' <summary>
    ''' A number with a space, or a book or page with a leading zero, is logged as an Exception and
    ''' not stored; old marriage licenses instead log the space and store the number with "_".
    ''' </summary>
    <Fact>
    Public Sub NumberWithSpaceOrZeroBookIsRejected()
        Using db As New TestDatabase()
            db.CreateTrackingTables()
            Dim con = db.Open()
            Dim routines As Leaf() = {AddressOf modMain.ProcessLaserficheDepositPlatDocuments, AddressOf modMain.ProcessLaserfichePlatDocuments,
                     AddressOf modMain.ProcessLaserficheDeathDocuments, AddressOf modMain.ProcessLaserficheMilitaryDischargeDocuments,
                     AddressOf modMain.ProcessLaserficheMarriageLicenseDocuments, AddressOf modMain.ProcessLaserficheDailyRecordingsDocuments}
            For Each routine As Leaf In routines
                ' Each of the six routines rejects "12 34" with the spaces message and stores
                ' nothing.
                SetLF("sLFReceptNum", "12 34", "sLFGrantors", "X")
                Run(routine, con)
            Next
            ' Book 012 has a leading zero; page 3 does not, so only the book is reported.
            SetLF("sLFReceptNum", "5678", "sLFBook", "012", "sLFPage", "3")
            Run(AddressOf modMain.ProcessLaserficheDeathDocuments, con)
            SetLF("sLFReceptNum", "56 78", "sLFGrantors", "X")
            ' The old marriage license routine replaces the space with "_" and stores 56_78
            ' instead of rejecting it.
            Run(AddressOf modMain.ProcessLaserficheOldMarriageLicenseDocuments, con)

            Assert.Equal({"56_78"}, Rows(con, "SELECT DocNumber FROM Documents"))
            ' Rows of the stored 56_78 are left out, leaving six spaces messages then the book
            ' message.
            Assert.Equal(Enumerable.Repeat("12 34|" & SPACES_MESSAGE, 6).Concat({"5678|Book have(has) leading zeroes and Change Order is needed to correct this."}),
                         Rows(con, "SELECT DocNumber, Exception FROM ConversionLog WHERE Type = 'Exception' AND DocNumber <> '56_78' ORDER BY LogId"))
            Assert.Equal({"56 78|56_78"}, Rows(con, "SELECT OriginalValue, NewValue FROM ConversionLog WHERE Type = 'Doc Numbers With Spaces'"))
        End Using
    End Sub

End Class
