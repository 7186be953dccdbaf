' Checks that each GlobalMethods report writes the right counts into its text file. xUnit builds a
' new instance for every test, so each test gets its own empty report folder from the constructor,
' and Dispose removes it afterwards. Each test works in the same order: it opens a fresh
' TestDatabase, seeds rows through DataController (AddDoc for documents and their instrument
' link), runs one report into sLogPath, and then reads the report back. Section pulls out one
' headed block of that file so the test can compare its lines exactly.
Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports PriraRel

Public Class ReportTests
    Implements IDisposable

    ''' <summary>
    ''' The GUID in "N" format is 32 hex digits with no hyphens, so every instance gets its own
    ''' folder under the temp path and tests never read each other's report files.
    ''' </summary>
    Private ReadOnly sLogPath As String = Path.Combine(Path.GetTempPath(), "ReportTests" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(sLogPath)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes the report files the test wrote into the folder.
        Directory.Delete(sLogPath, True)
    End Sub

    ''' <summary>
    ''' Stores a Real Estate document with the instrument of this code (created when new); returns its DocID.
    ''' </summary>
    Private Function AddDoc(ByVal con As SqlConnection, ByVal sDocNumber As String, ByVal sInstrument As String) As Integer
        ' Every document stored through AddDoc goes into this one department, which is why the
        ' doc-count report in these tests shows only "Real Estate" rows.
        Dim iDeptID As Integer = GlobalMethods.GetDepartmentID(con, "Real Estate")
        ' A result of 0 means the instrument is not there yet, so it is stored once with its name
        ' and code both set to sInstrument. A second AddDoc with "DEED" reuses that row, so the
        ' report counts both documents under one instrument.
        If GlobalMethods.GetInstID(con, sInstrument) = 0 Then
            DataController.Instruments.StoreInstrument(New Instrument With {.InstrumentName = sInstrument, .Code = sInstrument})
        End If
        DataController.Documents.StoreDocument(New Document With {.DepartmentID = iDeptID, .DocNumber = sDocNumber, .RecordDateTime = Now})
        ' StoreDocument gives no ID here, so the new document is found again by number and
        ' department. Document numbers must therefore be unique within the department for each
        ' test.
        Dim iDocID As Integer = GlobalMethods.GetDocID(con, sDocNumber, iDeptID)
        ' The instrument ID is looked up again because an instrument stored on the line above only
        ' gets its ID from the database.
        DataController.DocumentInstruments.StoreDocumentInstrument(New DocumentInstrument With {.DocID = iDocID, .InstrumentId = GlobalMethods.GetInstID(con, sInstrument)})
        Return iDocID
    End Function

    ''' <summary>
    ''' The lines of the report file under the heading, up to the next blank line.
    ''' </summary>
    Private Function Section(ByVal sFileName As String, ByVal sHeading As String) As List(Of String)
        ' SkipWhile runs up to the exact heading line (tabs included), Skip(1) drops the heading
        ' itself, and TakeWhile stops at the first blank line. For example, "Total documents",
        ' "3", "" gives {"3"}. A heading that is missing gives an empty list.
        Return File.ReadAllLines(Path.Combine(sLogPath, sFileName)).SkipWhile(Function(l) l <> sHeading).Skip(1).TakeWhile(Function(l) l <> "").ToList()
    End Function

    <Fact>
    Public Sub DocCountReportCountsDocumentsPerDepartmentAndInstrument()
        Using db As New TestDatabase()
            Dim con As SqlConnection = db.Open()
            ' Two DEED documents and one MORTGAGE document give the expected rows DEED 2 and
            ' MORTGAGE 1, and a total of 3.
            AddDoc(con, "1", "DEED")
            AddDoc(con, "2", "DEED")
            AddDoc(con, "3", "MORTGAGE")
            GlobalMethods.DoDocCountsReport(con, sLogPath)
            Assert.Equal({"Real Estate" & vbTab & "DEED" & vbTab & "2", "Real Estate" & vbTab & "MORTGAGE" & vbTab & "1"},
                         Section("DocCountReport.txt", "Department" & vbTab & "Instrument" & vbTab & "Documents"))
            Assert.Equal({"3"}, Section("DocCountReport.txt", "Total documents"))
        End Using
    End Sub

    <Fact>
    Public Sub ConversionReportCountsLogRowsPerSectionAndType()
        Using db As New TestDatabase()
            Dim con As SqlConnection = db.Open()
            ' The conversion log rows are stored into the tracking tables, so these tables must
            ' exist before StoreConversionLogs runs.
            db.CreateTrackingTables()
            Dim logs As New List(Of ConversionLog)
            ' Each string splits at the space into section and type. The repeated
            ' "AcclaimDocuments Invalid_Date" entry is what gives that row its count of 2.
            For Each sSectionAndType As String In {"AcclaimDocuments Invalid_Date", "AcclaimDocuments Invalid_Date", "AcclaimImages File_Not_Found"}
                logs.Add(New ConversionLog With {.DocNumber = "1", .ConversionSection = sSectionAndType.Split(" "c)(0), .Type = sSectionAndType.Split(" "c)(1)})
            Next
            DataController.ConversionLogProvider.StoreConversionLogs(logs)
            GlobalMethods.DoConversionReport(con, sLogPath, New Status(0))
            Assert.Equal({"AcclaimDocuments" & vbTab & "Invalid_Date" & vbTab & "2", "AcclaimImages" & vbTab & "File_Not_Found" & vbTab & "1"},
                         Section("ConversionReport.txt", "Section" & vbTab & "Type" & vbTab & "Rows"))
        End Using
    End Sub

    <Fact>
    Public Sub MarriageLicenseReportBalancesLicensesAgainstDocuments()
        Using db As New TestDatabase()
            Dim con As SqlConnection = db.Open()
            ' L1 points at two existing documents, L2 has only a DocID, and L3 points at DocID
            ' 999, which no document has. This gives 3 licenses in all, 2 with their document (L1
            ' and L2), 1 with its recorded document (L1), and L3 listed as the one without a
            ' document.
            Dim iDoc1 As Integer = AddDoc(con, "1", "ML")
            Dim iDoc2 As Integer = AddDoc(con, "2", "ML")
            DataController.MarriageLicense.StoreLicense(New MarriageLicense With {.LicenseNumber = "L1", .DocID = iDoc1, .RecordedDocID = iDoc2})
            DataController.MarriageLicense.StoreLicense(New MarriageLicense With {.LicenseNumber = "L2", .DocID = iDoc2})
            DataController.MarriageLicense.StoreLicense(New MarriageLicense With {.LicenseNumber = "L3", .DocID = 999})
            GlobalMethods.DoMarriageLicenseBalanceReport(con, sLogPath)
            Assert.Equal({"3"}, Section("MarriageLicenseReport.txt", "Licenses"))
            Assert.Equal({"2"}, Section("MarriageLicenseReport.txt", "Licenses with their document"))
            Assert.Equal({"1"}, Section("MarriageLicenseReport.txt", "Licenses with their recorded document"))
            Assert.Equal({"L3" & vbTab & "999"}, Section("MarriageLicenseReport.txt", "Licenses without a document" & vbTab & "DocID"))
        End Using
    End Sub

    <Fact>
    Public Sub TitlesReportCountsDocumentsPartiesLegalsAndImagesPerInstrument()
        Using db As New TestDatabase()
            Dim con As SqlConnection = db.Open()
            Dim iDeed As Integer = AddDoc(con, "1", "DEED")
            Dim iMortgage As Integer = AddDoc(con, "2", "MORTGAGE")
            ' iDeed appears twice, so DEED gets 2 party rows and MORTGAGE gets 1. The legal and
            ' the image go only on the deed, so MORTGAGE has no line in those two sections.
            For Each iDocID As Integer In {iDeed, iDeed, iMortgage}
                DataController.Parties.StoreParty(New Party With {.DocID = iDocID, .PartyName = "SMITH", .PartyType = 1})
            Next
            DataController.legals.StoreLegal(New Legal With {.DocID = iDeed, .Lot = "1"})
            DataController.Images.StoreImage(New Image With {.DocID = iDeed, .PageNumber = 1})
            GlobalMethods.DoTitlesBalancingReport(con, sLogPath)
            Assert.Equal({"DEED" & vbTab & "1", "MORTGAGE" & vbTab & "1"}, Section("TitlesReport.txt", "Instrument" & vbTab & "Documents"))
            Assert.Equal({"DEED" & vbTab & "2", "MORTGAGE" & vbTab & "1"}, Section("TitlesReport.txt", "Instrument" & vbTab & "Parties"))
            Assert.Equal({"DEED" & vbTab & "1"}, Section("TitlesReport.txt", "Instrument" & vbTab & "Legals"))
            Assert.Equal({"DEED" & vbTab & "1"}, Section("TitlesReport.txt", "Instrument" & vbTab & "Images"))
        End Using
    End Sub

    <Fact>
    Public Sub FindDocumentsWithoutImagesLogsOnlyDocumentsWithoutImages()
        Using db As New TestDatabase()
            Dim con As SqlConnection = db.Open()
            db.CreateTrackingTables()
            Dim iWithImage As Integer = AddDoc(con, "1", "DEED")
            ' Both documents exist, but only the first gets an image below, so only the second
            ' should end up with a log row.
            Dim iWithoutImage As Integer = AddDoc(con, "2", "DEED")
            DataController.Images.StoreImage(New Image With {.DocID = iWithImage, .PageNumber = 1})
            GlobalMethods.FindDocumentsWithoutImages(con, New Status(0))
            ' Log rows are counted per DocID. The same command runs again after only its parameter
            ' value changes.
            Dim cmd As New SqlCommand("SELECT COUNT(*) FROM ConversionLog WHERE DocID = @docID", con)
            cmd.Parameters.AddWithValue("@docID", iWithoutImage)
            Assert.Equal(1, CInt(cmd.ExecuteScalar()))
            cmd.Parameters("@docID").Value = iWithImage
            Assert.Equal(0, CInt(cmd.ExecuteScalar()))
        End Using
    End Sub

End Class
