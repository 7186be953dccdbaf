Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Drawing.Imaging
Imports ConversionStorage
Imports PriraRel
Imports PriraRel.ElteRix

Public Class ImageTests
    Implements IDisposable

    Private ReadOnly sRoot As String = Path.Combine(Path.GetTempPath(), "ImageTests" & Guid.NewGuid().ToString("N"))
    Private ReadOnly form As frmMain = PriraRel.My.MyProject.Forms.frmMain

    ''' <summary>
    ''' Opens ConversionLog.txt in the temp folder as Convert does, for WriteLogEntry.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(sRoot)
        GlobalMethods.mLogFileFileStream = New FileStream(Path.Combine(sRoot, "ConversionLog.txt"), FileMode.Create)
        GlobalMethods.mLogFileStreamWriter = New StreamWriter(GlobalMethods.mLogFileFileStream)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        GlobalMethods.mLogFileStreamWriter.Close()
        GlobalMethods.mLogFileStreamWriter = Nothing
        Directory.Delete(sRoot, True)
    End Sub

    Private Function LogText() As String
        GlobalMethods.mLogFileStreamWriter.Flush()
        Using r As New StreamReader(New FileStream(Path.Combine(sRoot, "ConversionLog.txt"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return r.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Writes an 8x8 bilevel TIFF whose first page is white and second black. Built by hand:
    ''' libgdiplus has no multi-frame save (Image.SaveAdd throws NotImplementedException).
    ''' </summary>
    Private Shared Sub WriteTwoPageTiff(ByVal sFile As String)
        Using w As New BinaryWriter(File.Create(sFile))
            w.Write(New Byte() {73, 73, 42, 0}) : w.Write(24)
            w.Write(New Byte(7) {}) : w.Write(Enumerable.Repeat(CByte(255), 8).ToArray())
            For iPage As Integer = 0 To 1
                ' Width, length, bits per sample, no compression, white is zero, strip offset, samples, rows, strip bytes.
                Dim tags As Integer()() = {({256, 3, 8}), ({257, 3, 8}), ({258, 3, 1}), ({259, 3, 1}), ({262, 3, 0}),
                                           ({273, 4, 8 + 8 * iPage}), ({277, 3, 1}), ({278, 3, 8}), ({279, 4, 8})}
                w.Write(CShort(tags.Length))
                For Each tag As Integer() In tags
                    w.Write(CShort(tag(0))) : w.Write(CShort(tag(1))) : w.Write(1) : w.Write(tag(2))
                Next
                w.Write(If(iPage = 0, 138, 0))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The .tif files under sRoot, relative to it, with "\" between folder and file. Under Mono that
    ''' "\" is part of the name GDI+ wrote; the names read the same either way.
    ''' </summary>
    Private Function TifFiles() As String()
        Return Directory.GetFiles(sRoot, "*.tif", SearchOption.AllDirectories).
            Select(Function(f) f.Substring(sRoot.Length + 1).Replace(Path.DirectorySeparatorChar, "\"c)).OrderBy(Function(f) f).ToArray()
    End Function

    ''' <summary>
    ''' Writes {docNumber}_{startPage:0000}.tif… into the destination, one file per page, and keeps the
    ''' source, so a second split of the same document numbered on from startPage keeps the first
    ''' one's pages; a file that is no image writes nothing and is logged.
    ''' </summary>
    <Fact>
    Public Sub SplitMultiPageTiffWritesAFilePerPage()
        WriteTwoPageTiff(Path.Combine(sRoot, "multi.tif"))
        Directory.CreateDirectory(Path.Combine(sRoot, "out"))
        Call New TIFFUtility().SplitMultiPageTiff(Path.Combine(sRoot, "multi.tif"), "200112-34", 1, Path.Combine(sRoot, "out"))
        Call New TIFFUtility().SplitMultiPageTiff(Path.Combine(sRoot, "multi.tif"), "200112-34", 3, Path.Combine(sRoot, "out"))
        File.WriteAllText(Path.Combine(sRoot, "text.tif"), "no image")
        Call New TIFFUtility().SplitMultiPageTiff(Path.Combine(sRoot, "text.tif"), "T1", 1, Path.Combine(sRoot, "out"))
        Assert.Equal({"multi.tif", "out\200112-34_0001.tif", "out\200112-34_0002.tif", "out\200112-34_0003.tif",
                      "out\200112-34_0004.tif", "text.tif"}, TifFiles())
        Assert.Contains("T1> could not open file " & Path.Combine(sRoot, "text.tif") & ". Unable to convert image.", LogText())
    End Sub

    ''' <summary>
    ''' The per-file rule of Split Images: Move and CopySkip keep an existing target and log it,
    ''' CopyOverwrite replaces it.
    ''' </summary>
    <Fact>
    Public Sub CopySplitImagesFollowsTheCopyOrMoveOption()
        Dim sSource As String = Path.Combine(sRoot, "a.tif"), sTarget As String = Path.Combine(sRoot, "b.tif")
        File.WriteAllText(sSource, "new")
        File.WriteAllText(sTarget, "old")
        modMain.copySplitImages(sSource, sTarget, GlobalMethods.CopyOrMoveImage.CopySkip)
        modMain.copySplitImages(sSource, sTarget, GlobalMethods.CopyOrMoveImage.Move)
        Assert.Equal("old", File.ReadAllText(sTarget))
        Assert.Equal(2, LogText().Split({sTarget & " image file already exists"}, StringSplitOptions.None).Length - 1)
        modMain.copySplitImages(sSource, sTarget, GlobalMethods.CopyOrMoveImage.CopyOverwrite)
        Assert.Equal("new", File.ReadAllText(sTarget))
        modMain.copySplitImages(sSource, Path.Combine(sRoot, "c.tif"), GlobalMethods.CopyOrMoveImage.Move)
        Assert.False(File.Exists(sSource))
        Assert.Equal("new", File.ReadAllText(Path.Combine(sRoot, "c.tif")))
    End Sub

    ''' <summary>
    ''' Split Images logs and skips a file in the source folder that is no image, and goes on.
    ''' </summary>
    <Fact>
    Public Sub SplitImagesSkipsAFileThatIsNoImage()
        Directory.CreateDirectory(Path.Combine(sRoot, "split"))
        File.WriteAllText(Path.Combine(sRoot, "split", "notes.txt"), "no image")
        form.txtAcclaimSrcImages.Text = Path.Combine(sRoot, "split")
        form.txtDestImages.Text = Path.Combine(sRoot, "out")
        modMain.SplitImages()
        Assert.Empty(TifFiles())
        Assert.Contains("notes.txt. Unable to split image.", LogText())
    End Sub

    Private Shared Function Rows(ByVal con As SqlConnection, ByVal sql As String) As List(Of String)
        Dim list As New List(Of String)
        Using r As SqlDataReader = New SqlCommand(sql, con).ExecuteReader()
            While r.Read()
                list.Add(String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) r(i))))
            End While
        End Using
        Return list
    End Function

    ''' <summary>
    ''' A Real Estate document recorded 5 March 2020; returns its DocID.
    ''' </summary>
    Private Shared Function AddDoc(ByVal con As SqlConnection) As Integer
        Dim iDeptID As Integer = GlobalMethods.GetDepartmentID(con, "Real Estate")
        DataController.Documents.StoreDocument(New Domain.Document With {.DepartmentID = iDeptID, .DocNumber = "D100", .RecordDateTime = New Date(2020, 3, 5)})
        Return GlobalMethods.GetDocID(con, "D100", iDeptID)
    End Function

    ''' <summary>
    ''' The Acclaim page routines as ProcessAcclaimTblPagesTable calls them: a page without a tblImage
    ''' row ({src}\Public\yyyy\MM\dd\{ImageId}.tif) and a tblImage Location (first 23 characters
    ''' dropped). Each is copied to {dest}\Images\{dept}\yyyy\MMM\dd\{DocNumber}-{n:0000}.tif and stored.
    ''' </summary>
    <Fact>
    Public Sub AcclaimPagesAreCopiedByDepartmentAndDateAndStored()
        Using db As New TestDatabase()
            Dim con As SqlConnection = db.Open()
            Dim iDocID As Integer = AddDoc(con)
            Dim sSrc As String = Path.Combine(sRoot, "acclaim"), sDest As String = Path.Combine(sRoot, "dest")
            For Each sFolder As String In {"Public", "Private"}
                Directory.CreateDirectory(Path.Combine(sSrc, sFolder, "2020", "03", "05"))
            Next
            File.WriteAllText(Path.Combine(sSrc, "Public", "2020", "03", "05", "1234.tif"), "public page")
            File.WriteAllText(Path.Combine(sSrc, "Private", "2020", "03", "05", "777.tif"), "private page")
            Dim cmd As New SqlCommand With {.Connection = con}
            Dim logTemplate As New Domain.ConversionLog With {.DocID = iDocID, .DocNumber = "D100"}
            modMain.ProcessAcclaimNewImageRecords("1234.tif", True, Nothing, con, cmd, sSrc & "\Public\", sDest & "\Images\",
                                                  GlobalMethods.CopyOrMoveImage.CopyOverwrite, New List(Of Domain.ConversionLog), logTemplate)
            modMain.ProcessAcclaimTblImageRecords("\\acclaim01\AcclaimImg\Private\2020\03\05\777.tif", False, Nothing, con, cmd, sSrc & "\",
                                                  sDest & "\Images\", GlobalMethods.CopyOrMoveImage.CopyOverwrite, New List(Of Domain.ConversionLog), logTemplate)
            Dim sRelative As String = "Real Estate\2020\" & New Date(2020, 3, 5).ToString("MMM") & "\05"
            Assert.Equal("public page", File.ReadAllText(sDest & "\Images\" & sRelative & "\D100-0001.tif"))
            Assert.Equal("private page", File.ReadAllText(sDest & "\Images\" & sRelative & "\D100-0002.tif"))
            Assert.True(File.Exists(Path.Combine(sSrc, "Public", "2020", "03", "05", "1234.tif")))
            Assert.Equal({"1|D100-0001.tif|" & sRelative & "|1", "2|D100-0002.tif|" & sRelative & "|2"},
                         Rows(con, "SELECT PageNumber, FileName, RelativePath, ImageType FROM Images ORDER BY PageNumber"))
        End Using
    End Sub

    ''' <summary>
    ''' A page that cannot be copied stores nothing and is logged as an exception: a tblImage Location
    ''' too short to hold the server part, and a page without a tblImage row whose department folder
    ''' cannot be made.
    ''' </summary>
    <Fact>
    Public Sub AcclaimPageThatFailsIsLogged()
        Using db As New TestDatabase()
            db.CreateTrackingTables()
            Dim con As SqlConnection = db.Open()
            Dim iDocID As Integer = AddDoc(con)
            Dim sSrc As String = Path.Combine(sRoot, "acclaim"), sDest As String = Path.Combine(sRoot, "dest")
            Directory.CreateDirectory(Path.Combine(sSrc, "Public", "2020", "03", "05"))
            File.WriteAllText(Path.Combine(sSrc, "Public", "2020", "03", "05", "1234.tif"), "public page")
            Directory.CreateDirectory(Path.Combine(sDest, "Images"))
            File.WriteAllText(Path.Combine(sDest, "Images", "Real Estate"), "not a folder")
            Dim cmd As New SqlCommand With {.Connection = con}
            Dim logTemplate As New Domain.ConversionLog With {.DocID = iDocID, .DocNumber = "D100"}
            modMain.ProcessAcclaimTblImageRecords("Private\777.tif", False, Nothing, con, cmd, sSrc & "\", sDest & "\Images\",
                                                  GlobalMethods.CopyOrMoveImage.CopyOverwrite, New List(Of Domain.ConversionLog), logTemplate)
            modMain.ProcessAcclaimNewImageRecords("1234.tif", True, Nothing, con, cmd, sSrc & "\Public\", sDest & "\Images\",
                                                  GlobalMethods.CopyOrMoveImage.CopyOverwrite, New List(Of Domain.ConversionLog), logTemplate)
            Assert.Equal(0, CInt(TestDatabase.Scalar(con, "SELECT COUNT(*) FROM Images")))
            Assert.Equal({iDocID & "|D100|Exception|Private\777.tif", iDocID & "|D100|Exception|1234.tif"},
                         Rows(con, "SELECT DocID, DocNumber, Type, OriginalValue FROM ConversionLog ORDER BY LogId"))
        End Using
    End Sub

    ''' <summary>
    ''' A page whose file is missing stores nothing; it is logged as File_Not_Found only when
    ''' chkLogMissingImages is checked.
    ''' </summary>
    <Fact>
    Public Sub MissingAcclaimPageIsLoggedWhenChosen()
        Using db As New TestDatabase()
            db.CreateTrackingTables()
            Dim con As SqlConnection = db.Open()
            Dim iDocID As Integer = AddDoc(con)
            Dim sSrc As String = Path.Combine(sRoot, "acclaim")
            Dim cmd As New SqlCommand With {.Connection = con}
            Dim logTemplate As New Domain.ConversionLog With {.DocID = iDocID, .DocNumber = "D100"}
            For Each bLog As Boolean In {False, True}
                form.chkLogMissingImages.Checked = bLog
                modMain.ProcessAcclaimNewImageRecords("1234.tif", True, Nothing, con, cmd, sSrc & "\Public\", Path.Combine(sRoot, "dest") & "\Images\",
                                                      GlobalMethods.CopyOrMoveImage.CopyOverwrite, New List(Of Domain.ConversionLog), logTemplate)
            Next
            Assert.Equal(0, CInt(TestDatabase.Scalar(con, "SELECT COUNT(*) FROM Images")))
            Assert.Equal({iDocID & "|File_Not_Found|File not found|" & sSrc & "\Public\2020\03\05\1234.tif"},
                         Rows(con, "SELECT DocID, Type, Comment, OriginalValue FROM ConversionLog"))
        End Using
    End Sub

End Class
