' Tests the validators, which take raw values through setter methods and then build a domain
' object in Validate. A setter that has to replace or reject a value adds a ConversionLog to the
' shared list, using the Template values for context. The tests check both the resulting object
' and exactly which log entries appeared. Only the instrument test needs a database, and it looks
' up codes and names against a fresh TestDatabase.
Imports ConversionStorage.Domain

Public Class ValidatorTests

    ''' <summary>
    ''' This value is both the earliest accepted recording date and the value that replaces any
    ''' earlier or missing date.
    ''' </summary>
    Private Shared ReadOnly DefaultDate As Date = #1/1/1800#

    Private Shared Function Template() As ConversionLog
        ' The test below checks that logs(0).DocNumber is "2014-9", the value set here.
        Return New ConversionLog With {.DocID = 3, .DocNumber = "2014-9", .ConversionSection = "AcclaimDocuments"}
    End Function

    <Fact>
    Public Sub DocumentRecordingDateBeforeDefaultOrEmptyGetsDefaultAndLog()
        Dim logs As New List(Of ConversionLog)
        Dim early As New DocumentsValidator(), empty As New DocumentsValidator(), good As New DocumentsValidator()
        ' 1799 is before DefaultDate, and Nothing is Date's default, also before it, so both are
        ' replaced and logged. The 2014 date is kept, giving exactly two "Invalid Date" entries.
        early.setRecordingDateTime(#5/6/1799#, DefaultDate, logs, Template())
        empty.setRecordingDateTime(Nothing, DefaultDate, logs, Template())
        good.setRecordingDateTime(#5/6/2014 9:15:00 AM#, DefaultDate, logs, Template())
        Assert.Equal(DefaultDate, early.Validate(logs).RecordDateTime)
        Assert.Equal(DefaultDate, empty.Validate(logs).RecordDateTime)
        Assert.Equal(#5/6/2014 9:15:00 AM#, good.Validate(logs).RecordDateTime)
        Assert.Equal({"Invalid Date", "Invalid Date"}, logs.Select(Function(l) l.Type))
        Assert.Equal("2014-9", logs(0).DocNumber)
        Assert.Equal(#5/6/1799#.ToString(), logs(0).OriginalValue)
    End Sub

    <Fact>
    Public Sub DocumentPaidComesFromFilingFeeAndInstrumentLinkCarriesBookPageVolume()
        Dim logs As New List(Of ConversionLog)
        Dim validator As New DocumentsValidator()
        validator.setFilingFee(25.5D, logs, Template())
        ' The padded " 12 " is expected back as "12", so the book value is trimmed.
        validator.setBook(" 12 ", logs, Template())
        validator.setPage("34", logs, Template())
        validator.setVolume("V1", logs, Template())
        ' The empty note is skipped, and the other two notes are joined with vbCrLf in the order
        ' they were set.
        validator.setNotes("First", logs, Template())
        validator.setNotes("", logs, Template())
        validator.setNotes("Second", logs, Template())
        Dim doc = validator.Validate(logs)
        Assert.Equal(25.5D, doc.Paid)
        Assert.Equal("First" & vbCrLf & "Second", doc.Notes)
        Dim docInstrument = validator.ValidateDocInstrument(9)
        Assert.Equal({"9", "12", "34", "V1"}, {docInstrument.DocID.ToString(), docInstrument.Book, docInstrument.Page, docInstrument.VolCert})
        ' All of these values are valid, so none of the setters adds a log entry.
        Assert.Empty(logs)
    End Sub

    <Fact>
    Public Sub DocumentInstrumentIsLookedUpAndUnknownCodeLogged()
        Using db As New TestDatabase()
            Using con = db.Open()
                ' Two instruments are inserted, so the WD lookup has to find the right row rather
                ' than just the first one. The test checks that lookup by code and lookup by name
                ' give the same ID.
                TestDatabase.Execute(con, "INSERT INTO Instruments (InstrumentName, Code) VALUES ('OTHER', 'OT'); INSERT INTO Instruments (InstrumentName, Code) VALUES ('WARRANTY DEED', 'WD')")
                Dim iInstrumentID As Integer = CInt(TestDatabase.Scalar(con, "SELECT InstrumentID FROM Instruments WHERE Code = 'WD'"))
                Dim logs As New List(Of ConversionLog)
                Dim byCode As New DocumentsValidator(), byName As New DocumentsValidator(), unknown As New DocumentsValidator()
                byCode.setInstrumentCode(con, "WD", logs, Template())
                byName.setInstrumentName(con, "WARRANTY DEED", logs, Template())
                Assert.Empty(logs)
                ' The unknown code "ZZ" leaves InstrumentId at 0 and adds exactly one log entry,
                ' which keeps the raw code as OriginalValue.
                unknown.setInstrumentCode(con, "ZZ", logs, Template())
                Assert.Equal(iInstrumentID, byCode.ValidateDocInstrument(1).InstrumentId)
                Assert.Equal(iInstrumentID, byName.ValidateDocInstrument(1).InstrumentId)
                Assert.Equal(0, unknown.ValidateDocInstrument(1).InstrumentId)
                Assert.Equal("ZZ", Assert.Single(logs).OriginalValue)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub PartyNameTooLongIsCutAndLoggedAndEmptyNameGivesNothing()
        Dim logs As New List(Of ConversionLog)
        Dim longName As New PartiesValidator(), noName As New PartiesValidator()
        ' The 300-character name is cut to 255, and the log with a NewValue keeps the full 300
        ' characters. The whitespace-only name adds the second log entry and makes Validate return
        ' Nothing.
        longName.setPartyName(New String("A"c, 300), logs, Template())
        noName.setPartyName("  ", logs, Template())
        Assert.Equal(255, longName.Validate().PartyName.Length)
        Assert.Equal(300, Assert.Single(logs.Where(Function(l) l.NewValue <> "")).OriginalValue.Length)
        Assert.Null(noName.Validate())
        Assert.Equal(2, logs.Count)
    End Sub

    <Fact>
    Public Sub ValidateGivesNothingWhenWitnessOrImageLacksRequiredValue()
        Dim witness As New MarriageWitnessesValidator()
        ' Nothing is passed for the logs and the template. A city alone is not enough for
        ' Validate, which needs the full name.
        witness.setCity("Denver", Nothing, Nothing)
        Assert.Null(witness.Validate())
        witness.setFullName("Ann Lee", Nothing, Nothing)
        Assert.Equal("Ann Lee", witness.Validate().Name)

        Dim image As New ImagesValidator()
        ' A DocID alone is not enough for Validate, which also needs the file name.
        image.setDocID(4)
        Assert.Null(image.Validate())
        image.setFileName("2014-9-0001.tif")
        Assert.Equal(4, image.Validate().DocID)
    End Sub

    <Fact>
    Public Sub CleanTextDropsNonPrintablesAndLogsOnlyRealChanges()
        Dim logs As New List(Of ConversionLog)
        ' Trimming the outer spaces alone does not count as a change, so nothing is logged.
        Assert.Equal("2014-9", cleanText("  2014-9 ", logs, Template()))
        Assert.Empty(logs)
        ' The tab becomes a space, the NUL and the zero-width space are removed, and the trailing
        ' CRLF is trimmed, giving "SMITH JOHN". This real change adds exactly one log entry.
        Assert.Equal("SMITH JOHN", cleanText("SMITH" & vbTab & "JO" & Chr(0) & "HN" & ChrW(&H200B) & vbCrLf, logs, Template()))
        Assert.Equal("SMITH JOHN", Assert.Single(logs).NewValue)
        ' A Nothing input returns an empty string.
        Assert.Equal("", cleanText(Nothing, logs, Template()))
    End Sub

End Class
