' Splits multipage TIFF files into single-page TIFFs, one per frame, each saved with CCITT Group 4
' compression. Both SplitMultiPageTiff overloads find the TIFF encoder, open the source once,
' select each page frame in turn and save it under a numbered name. The first overload can pass
' each frame to an annotation handler before saving. ProcessMultipageFilesInAdvance reads one
' data-reader row, builds a book/page key and a local folder from it, and hands the image to the
' book/page overload. Numbering starts after the pages GetDocPages reports for that key's
' document.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Data.Odbc

Namespace ElteRix
Public Class TIFFUtility
    ''' <summary>
    ''' Determines whether to send some form of text along with the image to be annotated
    ''' </summary>
    Public Delegate Sub AnnotationHandler(ByRef image As Bitmap, ByVal docNumber As String, ByVal page As Integer)

    ''' <summary>
    ''' Names files docNumber-NNNN.tif from page 1, padded to four digits, so page 7 of "A12"
    ''' becomes "A12-0007.tif".
    ''' </summary>
    Public Sub SplitMultiPageTiff(ByVal multiPageFile As String, ByVal docNumber As String,
                                    ByVal destinationPath As String, ByVal annHandler As AnnotationHandler)

        ' An empty path becomes "\", and a null path throws here before anything is opened.
        If Not destinationPath.EndsWith("\") Then
            destinationPath &= "\"
        End If

        Dim tifEncoder As ImageCodecInfo = Nothing
        Dim codecs As ImageCodecInfo() = ImageCodecInfo.GetImageEncoders()

        ' The first encoder with the image/tiff MIME type is used; if none matches, tifEncoder
        ' stays Nothing and is passed to Save as is.
        For i As Integer = 0 To codecs.Length - 1
            If codecs(i).MimeType = "image/tiff" Then
                tifEncoder = codecs(i)
                Exit For
            End If
        Next

        Dim ep As New EncoderParameters(1)
        ep.Param(0) = New EncoderParameter(Encoder.Compression, CLng(EncoderValue.CompressionCCITT4))

        Dim bmp As Bitmap = Nothing
        Dim fPageCount As Integer

        If File.Exists(multiPageFile) Then
            Try
                ' A file that cannot be read as an image is only logged; bmp stays Nothing and no
                ' pages are written.
                bmp = CType(Image.FromFile(multiPageFile), Bitmap)
            Catch ex As Exception
                frmMain.WriteLogEntry(docNumber & "> could not open file " & multiPageFile & ". Unable to convert image.")
            End Try

            If Not bmp Is Nothing Then
                ' A single-page TIFF gives a count of 1, so one output file is still written.
                fPageCount = bmp.GetFrameCount(FrameDimension.Page)

                Try
                    ' File numbers are 1-based while SelectActiveFrame takes a 0-based index,
                    ' hence i - 1.
                    For i As Integer = 1 To fPageCount
                        Dim sFileName As String = docNumber & "-" & i.ToString.PadLeft(4, "0"c) & ".tif"
                        bmp.SelectActiveFrame(FrameDimension.Page, i - 1)

                        If Not annHandler Is Nothing Then
                            ' The handler runs after the frame is selected and before the save, so
                            ' changes it makes to the bitmap are in that page's file.
                            annHandler(bmp, docNumber, i)
                        End If

                        ' Save with an encoder writes only the active frame, one file per loop
                        ' pass.
                        bmp.Save(destinationPath & sFileName, tifEncoder, ep)
                    Next
                Finally
                    ' GDI+ keeps multiPageFile locked from FromFile until this Dispose, which also
                    ' runs when a save fails.
                    bmp.Dispose()
                End Try
            End If
        End If
    End Sub

    'Next function names the pages by book/page instead of instrument number
    Public Sub SplitMultiPageTiff(ByVal multiPageFile As String, ByVal docNumber As String, ByVal startPage As Integer, ByVal destinationPath As String)

        If Not destinationPath.EndsWith("\") Then
            destinationPath &= "\"
        End If

        Dim tifEncoder As ImageCodecInfo = Nothing
        Dim codecs As ImageCodecInfo() = ImageCodecInfo.GetImageEncoders()

        For i As Integer = 0 To codecs.Length - 1
            If codecs(i).MimeType = "image/tiff" Then
                tifEncoder = codecs(i)
                Exit For
            End If
        Next

        Dim ep As New EncoderParameters(1)
        ep.Param(0) = New EncoderParameter(Encoder.Compression, CLng(EncoderValue.CompressionCCITT4))

        Dim bmp As Bitmap = Nothing
        Dim fPageCount As Integer

        If File.Exists(multiPageFile) Then
            Try
                bmp = CType(Image.FromFile(multiPageFile), Bitmap)
            Catch ex As Exception
                frmMain.WriteLogEntry(docNumber & "> could not open file " & multiPageFile & ". Unable to convert image.")
            End Try

            If Not bmp Is Nothing Then
                fPageCount = bmp.GetFrameCount(FrameDimension.Page)

                Try
                    For i As Integer = 1 To fPageCount
                        ' Uses an underscore instead of the other overload's hyphen, and numbers the
                        ' files on from startPage, e.g. "200112-34_0003.tif" for the first page when
                        ' startPage is 3.
                        Dim sFileName As String = docNumber & "_" & (startPage + i - 1).ToString.PadLeft(4, "0"c) & ".tif"
                        bmp.SelectActiveFrame(FrameDimension.Page, i - 1)

                        ' This overload never calls an annotation handler.
                        bmp.Save(destinationPath & sFileName, tifEncoder, ep)
                    Next
                Finally
                    bmp.Dispose()
                End Try
            End If
        End If
    End Sub
    Public Sub ProcessMultipageFilesInAdvance(ByVal dr As OdbcDataReader, ByVal con As SqlClient.SqlConnection, ByVal imageFolder As String,
                                              ByVal Dept As String, ByVal iDept As Integer, ByVal status As Status)
        Dim bkpg As String = String.Empty
        Dim docNumber As String = String.Empty
        Dim sImageName As String = String.Empty
        Dim docID As Integer = 0
        Dim pg As Integer = 0
        Dim pages As Integer = 0
        Dim strFolder As String = String.Empty
        Dim Book As String
        Dim Instrument As String
        Dim Pgs As Integer
        Dim Page As String
        Dim sImageDirectory As String

        Try
            docNumber = GetDataField(dr, "publicid")
            Instrument = GetDataField(dr, "instrumentnumber")
            Book = GetDataField(dr, "bookreel")
            Page = GetDataField(dr, "pageframe")
            Pgs = CInt(Val(GetDataField(dr, "pages") & ""))
            sImageDirectory = GetDataField(dr, "imagedirectory")
            ' With Instrument "A", Book "12" and Page "34" the key is "A12-34"; it serves as the
            ' folder name and as the file name prefix.
            bkpg = String.Format("{0}{1}-{2}", Instrument, Book, Page)

            docID = GetDocID(con, bkpg, iDept)

            'Get the number of pages in the doc if it is already there (from an instrument number splitting of an imported file).  The first instrument number will ALWAYS be the doc with the LOWEST document ID.
            pages = GetDocPages(con, docID) + 1
            sImageName = docNumber & ".tif"

            ' Swaps the stored network share prefix for the local image folder, then cuts at the
            ' last backslash, so "D:\Img\2001\Box1" becomes "D:\Img\2001"; with no backslash at
            ' all, Substring throws and the flag below is set.
            strFolder = sImageDirectory.Replace("\\192.168.1.5\", imageFolder)
            strFolder = strFolder.Substring(0, strFolder.LastIndexOf("\"))

            ' The backslash is added only when a department is given, so an empty Dept yields
            ' strFolder\bkpg.
            If String.IsNullOrEmpty(Dept) = False Then
                Dept &= "\"
            End If
            If Not Directory.Exists(strFolder & "\" & Dept & bkpg) Then
                Directory.CreateDirectory(strFolder & "\" & Dept & bkpg)
            End If
            'Verify that the image exists
            status.UpdateStatus("Processing multi-page images for document " & bkpg, False)
            If File.Exists(strFolder & "\" & sImageName) Then

                ' Passing pages as startPage continues the numbering: if GetDocPages returns 2,
                ' the files start at _0003.
                SplitMultiPageTiff(strFolder & "\" & sImageName, bkpg, pages, strFolder & "\" & Dept & bkpg)

            End If

        Catch ex As Exception
            ' Errors here only set the flag; open failures inside SplitMultiPageTiff are logged
            ' there and do not reach this handler.
            bImageFileSplitFailed = True
        End Try
    End Sub

End Class
End Namespace
