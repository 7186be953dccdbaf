' Converts source data into the destination SQL Server database. One routine files TIFF images
' under a department-and-date folder, splitting multipage files into numbered single-page files.
' The other reads every row of the brands table and hands each one to ProcessMarksNBrands. Both
' routines take their settings from controls on frmMain. Option Strict Off is needed because the
' source command, adapter and readers are held as Object and bound late, and because query results
' and numbers are converted implicitly.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO

Imports System.Data.SqlClient
Imports System.Data
Imports ConversionStorage

Partial Module modMain


    ''' <summary>
    ''' Copies or moves each TIFF in the source folder into
    ''' resource_path\Images\&lt;department&gt;\&lt;year&gt;\&lt;month&gt;\&lt;day&gt;, using the
    ''' department and record date of document 0. The destFolder argument is replaced by the
    ''' resource_path option before it is used.
    ''' </summary>
    Public Sub ProcessBDImages(datareader As Object, sqlConnection As SqlConnection, commandDestination As SqlCommand, srcFolder As String, destFolder As String, cpmv As GlobalMethods.CopyOrMoveImage, logs As List(Of Domain.ConversionLog))
        Dim command As SqlCommand = New SqlCommand()
        Dim sql As String
        Dim cpImage As GlobalMethods.CopyOrMoveImage
        Dim rem_srcFiles() As String = Nothing
        Dim src_file As String
        Dim depName As String = Nothing
        Dim recDate As Date
        Dim docPages As Integer
        Dim docDepartment As Integer
        Dim relSrcPath As String
        Dim rndConversion As PriraRel.ElteRix.TIFFUtility
        Dim srcFullPath As String
        Dim mulPages As Integer
        Dim mPage As Integer
        Dim pgValidator As ImagesValidator, pgImage As ConversionStorage.Domain.Image
        Dim mp_fs_tif_file As String
        Dim sgp_fs_tif_file As String
        Dim spgValidator As ImagesValidator, spgImage As ConversionStorage.Domain.Image

        command.Connection = sqlConnection
        Dim srcImagesRoot As String = (frmMain.txtAcclaimSrcImages.Text & String.Empty)
        ' needsSlash is 1 only for a non-empty root without a trailing backslash. An empty root
        ' stays empty, so paths start at srcFolder.
        Dim needsSlash As Integer = If(String.IsNullOrEmpty(srcImagesRoot), 0, If(srcImagesRoot.EndsWith("\"), 0, 1))

        If needsSlash Then
            srcImagesRoot = (srcImagesRoot & "\")
        End If
        ' The chosen mode applies only to single-page files. Pages split out of a multipage file
        ' are always moved.
        If frmMain.radMove.Checked Then
            cpImage = GlobalMethods.CopyOrMoveImage.Move
        Else
            If frmMain.radCopySkip.Checked Then
                cpImage = GlobalMethods.CopyOrMoveImage.CopySkip
            Else
                cpImage = GlobalMethods.CopyOrMoveImage.CopyOverwrite
            End If
        End If
        sql = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        command.CommandText = sql
        destFolder = command.ExecuteScalar() & "\Images\"
        sql = "SELECT DepartmentID FROM Documents WHERE DocID = 0"
        command.CommandText = sql
        Dim imagesArray As New List(Of Domain.Image)

        ' Appending an empty string turns a NULL DepartmentID into "", which Val reads as 0.
        docDepartment = Val(command.ExecuteScalar & "")

        depName = GetDeptName(sqlConnection, docDepartment)

        recDate = GetRecordDate(sqlConnection, 0)

        ' Each \\ pair in the format string emits a literal backslash, so the date becomes three
        ' nested folders: four-digit year, culture-dependent abbreviated month name and two-digit
        ' day.
        relSrcPath = depName & "\" & Format(recDate, "yyyy\\MMM\\dd")
        ' The TIFF files of the source folder, named without extension: the loop adds ".TIF".
        rem_srcFiles = Directory.GetFiles(srcImagesRoot & srcFolder & "\", "*.TIF").Select(Function(f) Path.GetFileNameWithoutExtension(f)).ToArray()
        For Each src_file In rem_srcFiles
            ' Each file's first page number is re-read from GetDocPages for document 0 and then
            ' incremented by one below.
            docPages = GetDocPages(sqlConnection, 0)
            src_file = src_file & ".TIF"

            'Copy or move Images

            docPages = docPages + 1

            rndConversion = New PriraRel.ElteRix.TIFFUtility

            srcFullPath = srcImagesRoot & srcFolder & "\"

            If System.IO.File.Exists(srcFullPath & src_file) Then
                ' The bitmap is disposed once its frames are counted, so the file is not held
                ' open when it is split, moved or copied below.
                Using bi As System.Drawing.Bitmap = System.Drawing.Image.FromFile(srcImagesRoot & srcFolder & "\" & src_file)
                    mulPages = bi.GetFrameCount(Drawing.Imaging.FrameDimension.Page)
                End Using
                If mulPages > 1 Then
                    rndConversion.SplitMultiPageTiff(srcFullPath & src_file, srcFolder, docPages, srcFullPath)
                    ' Split pages are looked for in the source folder as <srcFolder
                    ' tail>-NNNN.tif, numbered consecutively from docPages. For example, srcFolder
                    ' "Vol\B1", docPages 3 and three frames give B1-0003.tif to B1-0005.tif. A
                    ' page file that is not found is skipped.
                    For mPage = docPages To docPages + (mulPages - 1)
                        ' Substring keeps the part after the first backslash. When there is no
                        ' backslash, IndexOf gives -1, so the whole srcFolder is kept.
                        mp_fs_tif_file = srcFolder.Substring(srcFolder.IndexOf("\") + 1, srcFolder.Length - (srcFolder.IndexOf("\") + 1)) & "-" & mPage.ToString.PadLeft(4, "0") & ".tif"
                        pgValidator = New ImagesValidator()
                        ' Every page is validated under document ID 1.
                        pgValidator.setDocID(1)
                        pgValidator.setPageNumber(mPage)
                        pgValidator.setFileName(mp_fs_tif_file)
                        pgValidator.setRelativePath(relSrcPath)
                        pgImage = New ConversionStorage.Domain.Image()
                        pgImage = pgValidator.Validate()
                        If System.IO.File.Exists(srcFullPath & mp_fs_tif_file) Then
                            SetAndMoveImages(pgImage, (srcFullPath & mp_fs_tif_file), (destFolder & relSrcPath), sqlConnection, GlobalMethods.CopyOrMoveImage.Move)
                        End If
                    Next mPage
                Else
                    ' The validator gets this derived name and page number, while SetAndMoveImages
                    ' receives the original file path and the mode chosen on the form.
                    sgp_fs_tif_file = srcFolder.Substring(srcFolder.IndexOf("\") + 1, srcFolder.Length - (srcFolder.IndexOf("\") + 1)) & "-" & docPages.ToString.PadLeft(4, "0") & ".tif"
                    spgValidator = New ImagesValidator()
                    spgValidator.setDocID(1)
                    spgValidator.setPageNumber(docPages)
                    spgValidator.setFileName(sgp_fs_tif_file)
                    spgValidator.setRelativePath(relSrcPath)
                    spgImage = New ConversionStorage.Domain.Image()
                    spgImage = spgValidator.Validate()

                    SetAndMoveImages(spgImage, (srcFullPath & src_file), (destFolder & relSrcPath), sqlConnection, cpImage)
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads every row of brandsTable through an OleDb or Odbc connection, depending on radDb, and
    ''' passes each row to ProcessMarksNBrands together with a shared Status and log list.
    ''' </summary>
    Public Sub ConvertMarksNBrands(conSrc As Object, sqlDestConnection As SqlConnection)

        Dim rsSource As System.Data.DataTable = New DataTable()
        Dim command As SqlCommand = New SqlCommand()
        Dim srcCommand As Object
        Dim logs As New List(Of Domain.ConversionLog)
        Dim sql As String, stat As Status
        Dim adapt As Object

        Dim tableName As String = String.Empty

        If frmMain.radDb.Checked Then
            srcCommand = New System.Data.OleDb.OleDbCommand
            adapt = New System.Data.OleDb.OleDbDataAdapter
        Else
            srcCommand = New System.Data.Odbc.OdbcCommand
            adapt = New System.Data.Odbc.OdbcDataAdapter
        End If
        tableName = brandsTable

        srcCommand.Connection = conSrc
        command.Connection = sqlDestConnection

        Dim xcount As Integer = 0
        Dim rowCount As Integer = 0

        sql = "SELECT * FROM " & tableName

        srcCommand.CommandText = sql

        adapt.SelectCommand = srcCommand

        ' The table is filled only to count its rows for Status. The rows are read again below
        ' through a data reader, which runs the same query a second time.
        adapt.Fill(rsSource)

        rowCount = rsSource.Rows.Count

        stat = New Status(rowCount)

        If frmMain.radDb.Checked Then
            Dim srcOLEDataReader As System.Data.OleDb.OleDbDataReader = srcCommand.executeReader()
            ' And evaluates both sides, so Read advances before the cancel box is tested. Ticking
            ' CheckBoxCancel stops the loop before the next row is processed.
            While srcOLEDataReader.Read And Not frmMain.CheckBoxCancel.Checked
                stat.incrementCount()
                ProcessMarksNBrands(srcOLEDataReader, sqlDestConnection, stat, logs)
            End While
            srcOLEDataReader.Close()
        Else
            Dim srcOdbcDataReader As System.Data.Odbc.OdbcDataReader = srcCommand.executeReader
            While srcOdbcDataReader.Read And Not frmMain.CheckBoxCancel.Checked
                stat.incrementCount()
                ProcessMarksNBrands(srcOdbcDataReader, sqlDestConnection, stat, logs)
            End While
            srcOdbcDataReader.Close()
        End If

        srcCommand.Dispose()
        command.Dispose()
    End Sub

End Module
