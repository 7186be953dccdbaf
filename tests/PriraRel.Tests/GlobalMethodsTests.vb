' Exercises the shared conversion helpers: typed readers over one data row, date and
' legal-description parsing, merging a loaded document with new values, and document and
' department lookups in a test database. The reader tests build input with RowReader, which turns
' alternating name and value arguments into a one-row table and leaves the reader positioned on
' that row. Parsing tests share one log list and pass a fresh Template entry on each call. The
' final assertions on that list check which inputs produced entries, in what order, and that the
' template's DocID, DocNumber and section are copied into them.
Imports ConversionStorage.Domain

Public Class GlobalMethodsTests

    ''' <summary>
    ''' A reader on one row holding the given column name, value pairs.
    ''' </summary>
    Private Shared Function RowReader(ByVal ParamArray nameValuePairs() As Object) As IDataReader
        Dim table As New DataTable()
        ' Arguments must come in pairs: i is always a column name and i + 1 its value, so stepping
        ' by 2 visits names only.
        For i As Integer = 0 To nameValuePairs.Length - 1 Step 2
            ' A DBNull value has no type to copy, so its column is typed String; any other column
            ' takes the runtime type of its value, e.g. the #3/5/2014 10:30# value makes a Date
            ' column, so the helpers see a real date rather than text.
            table.Columns.Add(CStr(nameValuePairs(i)), If(IsDBNull(nameValuePairs(i + 1)), GetType(String), nameValuePairs(i + 1).GetType()))
        Next
        ' Takes the odd positions in order: for six arguments, indices 1, 3 and 5 become the
        ' values of the single row.
        table.Rows.Add(Enumerable.Range(0, nameValuePairs.Length \ 2).Select(Function(i) nameValuePairs(2 * i + 1)).ToArray())
        Dim reader = table.CreateDataReader()
        ' Moves onto the only row; without this Read the helpers would be reading before the first
        ' record.
        reader.Read()
        Return reader
    End Function

    Private Shared Function Template() As ConversionLog
        ' These three values are what a logged entry is expected to carry over, checked at the end
        ' of the typed-reader test.
        Return New ConversionLog With {.DocID = 7, .DocNumber = "2014-1", .ConversionSection = "AcclaimDocuments"}
    End Function

    <Fact>
    Public Sub GetDataFieldGivesTextAndEmptyForNullOrNoName()
        ' Covers three cases that each give "": a DBNull column, an empty name and Nothing as the
        ' name.
        Dim reader = RowReader("Name", "Smith", "Blank", DBNull.Value)
        Assert.Equal("Smith", GetDataField(reader, "Name"))
        Assert.Equal("", GetDataField(reader, "Blank"))
        Assert.Equal("", GetDataField(reader, ""))
        Assert.Equal("", GetDataField(reader, Nothing))
    End Sub

    <Fact>
    Public Sub TypedReadersGiveDefaultsForEmptyAndLogBadValues()
        Dim reader = RowReader("Pages", "12.00", "Empty", DBNull.Value, "BadInt", "12a", "Fee", "15.50",
                               "Recorded", #3/5/2014 10:30:00 AM#, "BadDate", "13/45/2014", "Flag", "Y", "BadFlag", "maybe")
        Dim logs As New List(Of ConversionLog)
        ' Text "12.00" still reads as 12, and the final count of three log entries shows it adds
        ' none.
        Assert.Equal(12, GetDataFieldAsInteger(reader, "Pages", logs, Template()))
        Assert.Equal(0, GetDataFieldAsInteger(reader, "Empty", logs, Template()))
        ' Without a log list and template the bad value still gives 0 and logs nothing, so only
        ' the next call records "12a".
        Assert.Equal(0, GetDataFieldAsInteger(reader, "BadInt"))
        Assert.Equal(0, GetDataFieldAsInteger(reader, "BadInt", logs, Template()))
        Assert.Equal(15.5D, GetDataFieldAsDecimal(reader, "Fee", logs, Template()))
        Assert.Equal(#3/5/2014 10:30:00 AM#, GetDataFieldAsDateTime(reader, "Recorded", logs, Template(), ""))
        ' The date reader drops the 10:30 AM time that the DateTime reader above keeps.
        Assert.Equal(#3/5/2014#, GetDataFieldAsDate(reader, "Recorded", logs, Template()))
        ' Empty and unparsable dates both give Date.MinValue, but only "13/45/2014" adds an entry.
        Assert.Equal(Date.MinValue, GetDataFieldAsDate(reader, "Empty", logs, Template()))
        Assert.Equal(Date.MinValue, GetDataFieldAsDate(reader, "BadDate", logs, Template()))
        Assert.True(GetDataFieldAsBoolean(reader, "Flag", logs, Template()))
        ' "Y" reads as True; "maybe" gives False and is logged as an Invalid Entry.
        Assert.False(GetDataFieldAsBoolean(reader, "BadFlag", logs, Template()))

        ' Exactly three entries, in call order: the bad integer, the bad date and the bad flag.
        Assert.Equal({"Invalid Entry", "Invalid Date", "Invalid Entry"}, logs.Select(Function(l) l.Type))
        Assert.Equal({"12a", "13/45/2014", "maybe"}, logs.Select(Function(l) l.OriginalValue))
        Assert.Equal(7, logs(0).DocID)
        Assert.Equal("2014-1", logs(0).DocNumber)
        Assert.Equal("AcclaimDocuments", logs(0).ConversionSection)
        Assert.Contains("BadInt", logs(0).Comment)
    End Sub

    <Fact>
    Public Sub ParseDateUsesFormatAndGivesNothingForEmptyOrBadText()
        Dim logs As New List(Of ConversionLog)
        ' The format decides: "2014-03-05" parses under yyyy-MM-dd, while "05.03.2014" does not
        ' match it and gives Nothing.
        Assert.Equal(CType(#3/5/2014#, Date?), ParseDate("2014-03-05", "Date", logs, Template(), "yyyy-MM-dd"))
        ' Empty text gives Nothing without logging, so the single Invalid Date entry comes from
        ' the mismatched format.
        Assert.False(ParseDate("", "Date", logs, Template(), "").HasValue)
        Assert.False(ParseDate("05.03.2014", "Date", logs, Template(), "yyyy-MM-dd").HasValue)
        Assert.Equal("Invalid Date", logs.Single().Type)
    End Sub

    <Fact>
    Public Sub ParseLegalReadsKeywordsAndLogsKeywordWithoutValue()
        Dim logs As New List(Of ConversionLog)
        Dim lot = "", block = "", tract = "", unit = ""
        ' LOT and BLK each take the word after them; the remaining name words fill nothing.
        ParseLegal("LOT 5 BLK 3 SUNSET ACRES", lot, block, tract, unit, logs, Template())
        Assert.Equal({"5", "3", "", ""}, {lot, block, tract, unit})

        ' ParseLegal writes back through its arguments, so lot and block are reset between calls;
        ' tract and unit are still empty from the first call.
        lot = "" : block = ""
        ParseLegal("Tract A, Unit 12 Block 4", lot, block, tract, unit, logs, Template())
        ' Commas and mixed case are accepted, and "Block" fills block as "BLK" did.
        Assert.Equal({"", "4", "A", "12"}, {lot, block, tract, unit})
        Assert.Empty(logs)

        ' A keyword at the end with no value leaves lot empty and logs the whole text as
        ' OriginalValue.
        ParseLegal("SUNSET ACRES LOT", lot, block, tract, unit, logs, Template())
        Assert.Equal("", lot)
        Assert.Equal("SUNSET ACRES LOT", logs.Single().OriginalValue)
    End Sub

    <Fact>
    Public Sub UpdateExistingDocFieldsKeepsLoadedValuesTheNewDocLeavesUnset()
        Dim existing As New Document With {.DocID = 5, .Notes = "old", .Pages = 3, .DocumentDate = #1/2/2000#}
        ' The second document sets only Notes and Book; its other fields are at their defaults.
        Dim merged = GlobalMethods.UpdateExistingDocFields(existing, New Document With {.Notes = "new", .Book = "B1"})
        ' The loaded object is changed in place and returned, not copied.
        Assert.Same(existing, merged)
        Assert.Equal(5, merged.DocID)
        ' Pages and DocumentDate, unset on the new document, keep the loaded values 3 and
        ' 1/2/2000.
        Assert.Equal(3, merged.Pages)
        Assert.Equal(CType(#1/2/2000#, Date?), merged.DocumentDate)
        Assert.Equal("new", merged.Notes)
        Assert.Equal("B1", merged.Book)
    End Sub

    <Fact>
    Public Sub DocumentLookUpsFindStoredRowsAndGiveZeroWhenMissing()
        Using db As New TestDatabase()
            Using con = db.Open()
                ' Stored through the data controller, then read back through con; GetNewRecordID
                ' gives the id just stored.
                ConversionStorage.DataController.Documents.StoreDocument(New Document With {.DocNumber = "2014-1", .DepartmentID = 2, .RecordDateTime = #3/5/2014#})
                Dim iDocID = GetNewRecordID(con, "Documents")
                Assert.True(iDocID > 0)
                Assert.Equal(iDocID, GetDocID(con, "2014-1", 2))
                ' Department is part of the key: the same number in department 3, or another
                ' number in department 2, both give 0.
                Assert.Equal(0, GetDocID(con, "2014-1", 3))
                Assert.Equal(0, GetDocID(con, "2014-2", 2))
                Assert.Equal("2014-1", GetDocNumber(con, iDocID))
                Assert.Equal(#3/5/2014#, GetRecordDate(con, iDocID))

                ConversionStorage.DataController.Documents.StoreDocument(New Document With {.DocNumber = "2014-2", .DepartmentID = 2, .RecordDateTime = #3/5/2014#})
                ' The second store gets the next id, iDocID + 1.
                Assert.Equal(iDocID + 1, GetNewRecordID(con, "Documents"))
                Assert.Equal(iDocID + 1, GetDocID(con, "2014-2", 2))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub GetDepartmentIDFindsOrCreatesTheDepartment()
        Using db As New TestDatabase()
            Using con = db.Open()
                ' Each name not yet present is created on its first lookup.
                Dim iRealEstate = GetDepartmentID(con, "Real Estate")
                Dim iMarriage = GetDepartmentID(con, "Marriage Cert")
                Assert.True(iRealEstate > 0)
                Assert.NotEqual(iRealEstate, iMarriage)
                ' A repeat lookup returns the id already created instead of inserting again.
                Assert.Equal(iRealEstate, GetDepartmentID(con, "Real Estate"))
                Assert.Equal("Marriage Cert", GetDeptName(con, iMarriage))
            End Using
        End Using
    End Sub

End Class
