' Converts document images from a source database and a source folder into the destination image
' store, and splits multi-page TIFF files into one file per page. For the database paths, source
' rows are read through a data reader, with a separate count sized into a Status object for
' progress. Each row, or each group of rows for one transaction item, is handed to a per-record
' routine that writes to the destination database. For the folder path, SplitImages first counts
' files into the module-level totalFileCount. It then walks the same tree with
' ForEachFileAndFolder, which places each file or split page through copySplitImages. All paths
' read their folders, the copy/move choice and the cancel flag from the controls on frmMain.
Imports System.Data.SqlClient
Imports PriraRel.GlobalMethods
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports ConversionStorage.Domain
Imports System.IO
Imports PriraRel.ElteRix
Imports System.Drawing.Imaging


Partial Module modMain

    ''' <summary>
    ''' Collects image ids per transaction item for marriage document types that have no record date
    ''' and are neither expunged nor sealed, and passes each item's lists to
    ''' ProcessAcclaimTblPagesTable. It depends on the ORDER BY TransactionItemId so that an item's
    ''' rows arrive together; without that order an item would be processed several times with
    ''' partial lists.
    ''' </summary>
    Public Sub ConvertAcclaimNoDateMarriageImages(ByVal conSrc As Object, ByVal sqlDestConnection As SqlConnection)
        Dim srcCmd As Object
        Dim countCmd As Object
        Dim oCmd As SqlCommand = New SqlCommand
        Dim sqlSelect As String
        Dim txtSrcImages As String
        Dim deptImageList As String = frmMain.cboDeptImageList.Text
        Dim conversionLogModel As ConversionLog = New ConversionLog
        Dim conversionLogCollection As List(Of ConversionLog) = New List(Of ConversionLog)
        Dim dt As DataTable = New DataTable
        Dim oDA As Object
        Dim oRdr As OleDbDataReader
        ' lastTransactionItemId starts at 0 to mean that no group is open yet, so the first row
        ' never flushes an empty group.
        Dim currentTransactionItemId As Integer
        Dim lastTransactionItemId As Integer
        Dim itemCount As Integer = 0

        Dim recordingImageType As String

        Dim imageId As Integer

        Dim destDir As String

        Dim progressStatus As Status

        Dim copyMoveType As GlobalMethods.CopyOrMoveImage

        srcCmd = New OleDb.OleDbCommand
        countCmd = New OleDb.OleDbCommand
        oDA = New OleDb.OleDbDataAdapter

        srcCmd.Connection = conSrc
        countCmd.Connection = conSrc
        oCmd.Connection = sqlDestConnection
        mWarning = False

        ' A trailing backslash is added unless the path is empty, so file names can be appended
        ' directly; an empty path stays empty.
        txtSrcImages = frmMain.txtAcclaimSrcImages.Text + String.Empty
        If String.IsNullOrEmpty(txtSrcImages) OrElse txtSrcImages.EndsWith("\") Then
        Else
            txtSrcImages += "\"
        End If

        ' Move takes priority, then CopySkip; CopyOverwrite is the default when neither of those
        ' radio buttons is checked.
        If frmMain.radMove.Checked = True Then
            copyMoveType = GlobalMethods.CopyOrMoveImage.Move
        Else
            If frmMain.radCopySkip.Checked = True Then
                copyMoveType = GlobalMethods.CopyOrMoveImage.CopySkip
            Else
                copyMoveType = GlobalMethods.CopyOrMoveImage.CopyOverwrite
            End If
        End If

        sqlSelect = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        oCmd.CommandText = sqlSelect

        ' For example, "D:\out" gives "D:\out\Images\".
        destDir = frmMain.txtDestImages.Text + "\Images\"

        Dim strImagesTable As String = String.Empty

        strImagesTable = imagesTable

        ' Within an item, rows come in PageSequenceNumber then PageID order, so the id lists are
        ' built in page order.
        sqlSelect = "SELECT * FROM " & strImagesTable & " Where TransactionItemId in (Select TransactionItemId from tblTransactionItem  Where RecordDate is Null And IsExpunged = 0 and IsSealed = 0  and DocTypeId in (" & acclaimAllMarriageDocTypesToConvert & ") )  order by TransactionItemId, PageSequenceNumber, PageID"
        srcCmd.CommandText = sqlSelect

        ' A COUNT(*) query is used when the app is network deployed or the DataTable option is
        ' off. Otherwise the full query is filled into a DataTable only to count its rows, with
        ' timeout 0 meaning no time limit, and the reader below runs the same query again.
        If Deployment.Application.ApplicationDeployment.IsNetworkDeployed Or frmMain.chkDataTable.Checked = False Then
            sqlSelect = "SELECT COUNT(*) FROM " & strImagesTable & " Where TransactionItemId in (Select TransactionItemId from tblTransactionItem  Where RecordDate is Null And IsExpunged = 0 and IsSealed = 0  and DocTypeId in (" & acclaimAllMarriageDocTypesToConvert & ") ) "
            countCmd.CommandText = sqlSelect
            itemCount = Val(countCmd.ExecuteScalar & "")
        Else
            oDA.SelectCommand = srcCmd
            oDA.SelectCommand.CommandTimeout = 0
            oDA.Fill(dt)
            itemCount = dt.Rows.Count()
        End If
        ' The Status total matches the number of rows the reader loop will increment for.
        progressStatus = New Status(itemCount)

        Dim publicImages As List(Of Integer) = New List(Of Integer)()
        Dim auxImages As List(Of Integer) = New List(Of Integer)()
        lastTransactionItemId = 0

        oRdr = srcCmd.executeReader
        ' Checking Cancel stops reading early; the call after the loop still processes the group
        ' that was open, with the rows read so far.
        While (oRdr.Read() = True) And frmMain.CheckBoxCancel.Checked = False
            progressStatus.incrementCount() ' update progress
            currentTransactionItemId = GlobalMethods.GetDataFieldAsInteger(oRdr, sTransactionItemIdField, conversionLogCollection, conversionLogModel)
            progressStatus.UpdateStatus("Converting Images for TransItem " & currentTransactionItemId, False)
            ' A change of id closes the previous group. For example, with ids 5, 5, 7, reading the
            ' third row processes item 5 with two rows' images, clears the lists, then adds item
            ' 7's images; item 7 is processed after the loop.
            If currentTransactionItemId <> lastTransactionItemId Then
                If lastTransactionItemId > 0 Then
                    'Update the pages table with the public and auxiliary images lists
                    ProcessAcclaimTblPagesTable(lastTransactionItemId, publicImages, auxImages, conSrc, sqlDestConnection, oCmd,
                                         txtSrcImages, destDir, copyMoveType, conversionLogCollection)
                End If
                publicImages.Clear()
                auxImages.Clear()
            End If
            ' An image type of "Auxiliary" sends the public-image id to the auxiliary list; any
            ' other value, including empty, sends it to the public list.
            recordingImageType = GlobalMethods.GetDataField(oRdr, imageEnumField)
            If Not IsDBNull(oRdr.Item(publicImageIdField)) Then
                imageId = GlobalMethods.GetDataFieldAsInteger(oRdr, publicImageIdField, conversionLogCollection, conversionLogModel)
                If imageId > 0 Then
                    If recordingImageType = "Auxiliary" Then
                        auxImages.Add(imageId)
                    Else
                        publicImages.Add(imageId)
                    End If
                End If
            End If
            ' A confidential image id always goes to the auxiliary list; null or non-positive ids
            ' are ignored in both columns.
            If Not IsDBNull(oRdr.Item(confidentialImageIdField)) Then
                imageId = GlobalMethods.GetDataFieldAsInteger(oRdr, confidentialImageIdField, conversionLogCollection, conversionLogModel)
                If imageId > 0 Then auxImages.Add(imageId)
            End If
            lastTransactionItemId = currentTransactionItemId
        End While

        'Update the pages table with the public and auxiliary images lists
        ProcessAcclaimTblPagesTable(lastTransactionItemId, publicImages, auxImages, conSrc, sqlDestConnection, oCmd,
                                         txtSrcImages, destDir, copyMoveType, conversionLogCollection)

        ' The reader is closed only after the final group has been processed. When no rows were
        ' read, that final call gets id 0 and empty lists.
        oRdr.Close()
        srcCmd.Dispose()
        oCmd.Dispose()
        countCmd.Dispose()

    End Sub

#Region "Split Images: Action when Images are split"
    ''' <summary>
    ''' Reads every row of the images table and hands each row to ProcessBDImages. The destination
    ''' folder comes from the resource_path option in the destination database. The table is queried
    ''' twice: once into a DataTable to get the row count for progress, and again through a reader
    ''' for the actual work.
    ''' </summary>
    Public Sub ConvertBirthImages(ByVal conSrc As Object, ByVal sqlDestConnection As SqlConnection)
        Dim srcCmd As Object
        Dim oCmd As SqlCommand = New SqlCommand
        Dim sqlSelect As String
        Dim txtSrcImages As String
        Dim conversionLogCollection As List(Of ConversionLog) = New List(Of ConversionLog)
        Dim dt As DataTable = New DataTable
        Dim oDA As Object
        Dim oRdr As OleDbDataReader
        Dim oOdbcRdr As OdbcDataReader

        Dim strImagesTable As String = String.Empty

        Dim progressStatus As Status
        Dim itemCount As Integer

        Dim copyMoveType As GlobalMethods.CopyOrMoveImage
        Dim destImagesDir As String

        ' radDb selects OleDb, otherwise Odbc. The same test at the reader step picks the matching
        ' reader variable, so the two checks must stay in step; otherwise assigning the late-bound
        ' reader to the wrong typed variable throws an InvalidCastException.
        If frmMain.radDb.Checked = True Then
            srcCmd = New OleDb.OleDbCommand
            oDA = New OleDb.OleDbDataAdapter
        Else
            srcCmd = New Odbc.OdbcCommand
            oDA = New Odbc.OdbcDataAdapter
        End If
        strImagesTable = imagesTable

        srcCmd.Connection = conSrc
        oCmd.Connection = sqlDestConnection
        mWarning = False
        txtSrcImages = frmMain.txtAcclaimSrcImages.Text + String.Empty
        If String.IsNullOrEmpty(txtSrcImages) OrElse txtSrcImages.EndsWith("\") Then
        Else
            txtSrcImages += "\"
        End If

        If frmMain.radMove.Checked = True Then
            copyMoveType = GlobalMethods.CopyOrMoveImage.Move
        Else
            If frmMain.radCopySkip.Checked = True Then
                copyMoveType = GlobalMethods.CopyOrMoveImage.CopySkip
            Else
                copyMoveType = GlobalMethods.CopyOrMoveImage.CopyOverwrite
            End If
        End If

        sqlSelect = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        oCmd.CommandText = sqlSelect
        ' ExecuteScalar returns the first column of the first row. If no option row exists it
        ' returns Nothing, and the concatenation yields just "\Images\".
        destImagesDir = oCmd.ExecuteScalar & "\Images\"


        ' No ordering is needed because each row is processed on its own.
        sqlSelect = "SELECT * FROM " & strImagesTable
        srcCmd.CommandText = sqlSelect

        oDA.SelectCommand = srcCmd
        oDA.Fill(dt)

        itemCount = dt.Rows.Count()
        progressStatus = New Status(itemCount)

        ' Unlike the marriage conversion, these loops do not check the Cancel checkbox.
        If frmMain.radDb.Checked = True Then
            oRdr = srcCmd.executeReader
            While (oRdr.Read() = True)
                progressStatus.incrementCount() ' update progress
                progressStatus.UpdateStatus("Converting Images for Doc " & GetDataField(oRdr, sImageDocumentNumField), False)
                ProcessBDImages(oRdr, sqlDestConnection, oCmd, txtSrcImages, destImagesDir, copyMoveType, conversionLogCollection)
            End While
            oRdr.Close()
        Else
            oOdbcRdr = srcCmd.executeReader
            While (oOdbcRdr.Read() = True)
                progressStatus.incrementCount() ' update progress
                progressStatus.UpdateStatus("Converting Images for Doc " & GetDataField(oOdbcRdr, sImageDocumentNumField), False)
                ProcessBDImages(oOdbcRdr, sqlDestConnection, oCmd, txtSrcImages, destImagesDir, copyMoveType, conversionLogCollection)
            End While
            oOdbcRdr.Close()
        End If

        srcCmd.Dispose()
        oCmd.Dispose()
    End Sub


    ''' <summary>
    ''' Splits the images of the source directory on the form into the destination directory on the form
    ''' </summary>
    Public Sub SplitImages()
        ' Both folders get a trailing backslash unless empty. ForEachFileAndFolder relies on the
        ' source root ending in one, so that relative subfolder paths start without a separator.
        Dim destDir As String
        Dim sourceDir As String

        sourceDir = frmMain.txtAcclaimSrcImages.Text + String.Empty

        If String.IsNullOrEmpty(sourceDir) OrElse sourceDir.EndsWith("\") Then
        Else
            sourceDir += "\"
        End If

        destDir = frmMain.txtDestImages.Text + String.Empty
        If String.IsNullOrEmpty(destDir) OrElse destDir.EndsWith("\") Then
        Else
            destDir += "\"
        End If

        ' The counters are module-level and reset here so a repeated run starts from zero.
        ' getFileCount must finish before Status is created, because Status takes the total.
        filesProcessed = 0
        totalFileCount = 0

        'count the number of files to be processed
        getFileCount(sourceDir)
        Dim progressStatus As Status
        progressStatus = New Status(totalFileCount)

        'go through every file in the specified folder
        ForEachFileAndFolder(sourceDir, destDir, sourceDir, progressStatus)
    End Sub


    ''' <summary>
    ''' Recursively adds one to the module-level totalFileCount for each existing file in the folder
    ''' and all its subfolders. It does nothing when the folder is missing or Cancel is checked. An
    ''' UnauthorizedAccessException raised below a folder is caught by the nearest enclosing Try,
    ''' which ends that level's subfolder loop, but the current folder's files are still counted.
    ''' </summary>
    Public Sub getFileCount(ByVal folderBeingProcessed As String)
        Dim dir As String

        If (Directory.Exists(folderBeingProcessed) And Not frmMain.CheckBoxCancel.Checked) Then
            Try
                Dim directories As String() = Directory.GetDirectories(folderBeingProcessed)
                For directoryIndex As Integer = 0 To directories.Length - 1
                    dir = directories(directoryIndex)
                    getFileCount(dir)
                Next
            Catch ex As UnauthorizedAccessException
                Trace.TraceWarning(ex.Message)
            End Try

            Dim files As String() = Directory.GetFiles(folderBeingProcessed)
            For fileIndex As Integer = 0 To files.Length - 1
                Dim fileName As String = files(fileIndex)
                If (File.Exists(fileName)) Then
                    totalFileCount += 1
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' walks a folder and calls itself recursively to process all the images in the folders and every file and sub directory
    ''' </summary>
    ''' <param name="sSourceFolder">The source folder that the utility will index</param>
    ''' <param name="sDestFolder">The destination folder that the utility will index</param>
    ''' <param name="folderBeingProcessed">the name of the folder being processed</param>
    ''' <param name="status">The status object used to log the progress of the processing.</param>    
    Public Sub ForEachFileAndFolder(ByVal sSourceFolder As String, ByVal sDestFolder As String, ByVal folderBeingProcessed As String,
                                    ByRef status As Status)
        Dim destFolder, fileName, splitFileName, subFolder, destFileName, folderPath As String
        Dim myImage As System.Drawing.Bitmap
        Dim pageCount As Integer
        Dim tiffSplitter As TIFFUtility
        Dim pageNumber As Integer
        Dim copyMoveType As GlobalMethods.CopyOrMoveImage

        ' Subfolders are handled depth first, before this folder's own files.
        If (Directory.Exists(folderBeingProcessed) And Not frmMain.CheckBoxCancel.Checked) Then
            Try
                Dim directories As String() = Directory.GetDirectories(folderBeingProcessed)
                For directoryIndex As Integer = 0 To directories.Length - 1
                    subFolder = directories(directoryIndex)
                    ForEachFileAndFolder(sSourceFolder, sDestFolder, subFolder, status)
                Next
            Catch ex As UnauthorizedAccessException
                Trace.TraceWarning(ex.Message)
            End Try
            folderPath = String.Empty
            ' Example: with source "C:\in\" and folder "C:\in\a\b", folderPath is "a\b", so with
            ' destination "D:\out\" destFolder becomes "D:\out\a\b". For the root folder itself,
            ' folderPath stays empty.
            If (sSourceFolder <> folderBeingProcessed) Then
                folderPath = folderBeingProcessed.Substring(Len(sSourceFolder))
            End If
            destFolder = sDestFolder + folderPath

            If (Not Directory.Exists(destFolder)) Then
                Directory.CreateDirectory(destFolder)
            End If

            ' The copy/move mode is re-read from the form for each folder visited.
            If frmMain.radMove.Checked = True Then
                copyMoveType = GlobalMethods.CopyOrMoveImage.Move
            Else
                If frmMain.radCopySkip.Checked = True Then
                    copyMoveType = GlobalMethods.CopyOrMoveImage.CopySkip
                Else
                    copyMoveType = GlobalMethods.CopyOrMoveImage.CopyOverwrite
                End If
            End If

            ' The file list is taken before any splitting, so page files written into this folder
            ' are not picked up later in the same loop as new inputs.
            Dim files As String() = Directory.GetFiles(folderBeingProcessed)
            For fileIndex As Integer = 0 To files.Length - 1
                fileName = files(fileIndex)
                status.incrementCount()
                ' The message shows the folder relative to the source text box by cutting off that
                ' text's length.
                status.UpdateStatus("Splitting Images " + folderBeingProcessed.Substring(Len(frmMain.txtAcclaimSrcImages.Text)) & " ", True)

                If (File.Exists(fileName)) Then
                    ' Image.FromFile keeps the file locked until Dispose, so the image is disposed
                    ' as soon as its page count is read, before the file is split, copied or moved.
                    ' A file that is no image is logged and skipped.
                    Try
                        myImage = System.Drawing.Image.FromFile(fileName)
                    Catch ex As Exception
                        frmMain.WriteLogEntry("Could not open file " & fileName & ". Unable to split image.")
                        Continue For
                    End Try
                    pageCount = myImage.GetFrameCount(FrameDimension.Page)
                    myImage.Dispose()
                    ' Strips the folder and extension, so "C:\in\doc.tif" gives "doc". A name with
                    ' no dot is kept whole.
                    splitFileName = fileName.Substring(fileName.LastIndexOf("\") + 1)
                    If splitFileName.LastIndexOf(".") >= 0 Then splitFileName = splitFileName.Substring(0, splitFileName.LastIndexOf("."))

                    ' A multi-page file is split into the source folder, and each page file is
                    ' then always moved, whatever mode is selected; the original multi-page file
                    ' stays in place. The loop expects pages named like "doc_0001.tif",
                    ' "doc_0002.tif", up to the page count, with the number padded to four digits
                    ' (page 12 gives "0012"). A single-page file is itself placed under the name
                    ' "_0001.tif" using the selected mode.
                    If pageCount > 1 Then
                        tiffSplitter = New TIFFUtility
                        tiffSplitter.SplitMultiPageTiff(fileName, splitFileName, 1, folderBeingProcessed)
                        For pageNumber = 1 To pageCount
                            destFileName = splitFileName + "_" + pageNumber.ToString().PadLeft(4, "0"c) & ".tif"
                            copySplitImages(folderBeingProcessed + "\" + destFileName, destFolder + "\" + destFileName, CopyOrMoveImage.Move)
                        Next
                    Else
                        destFileName = splitFileName + "_" + "0001.tif"
                        copySplitImages(fileName, destFolder + "\" + destFileName, copyMoveType)
                    End If
                End If
            Next
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Places one file according to the mode, and does nothing when the source file does not exist.
    ''' Move and CopySkip both fail when the destination already exists; that exception is caught, a
    ''' log entry is written, and the file is left where it is. In CopyOverwrite mode an existing
    ''' destination is replaced and a failure is logged. When no destination file exists, the copy
    ''' runs without a Try, so an exception reaches the caller.
    ''' </summary>
    Public Sub copySplitImages(ByVal sourceFile As String, ByVal destFile As String, copyMoveType As GlobalMethods.CopyOrMoveImage)

        If ((File.Exists(sourceFile))) Then

            If (copyMoveType = GlobalMethods.CopyOrMoveImage.Move) Then
                Try
                    File.Move(sourceFile, destFile)
                Catch ex As Exception
                    frmMain.WriteLogEntry(destFile & " image file already exists")
                End Try

            Else

                If (copyMoveType = GlobalMethods.CopyOrMoveImage.CopySkip) Then
                    Try
                        File.Copy(sourceFile, destFile, False)
                    Catch ex As Exception
                        frmMain.WriteLogEntry(destFile & " image file already exists")
                    End Try
                Else
                    If (File.Exists(destFile)) Then
                        Try
                            File.Copy(sourceFile, destFile, True)
                        Catch ex As Exception
                            frmMain.WriteLogEntry("Overwriting file " & destFile)
                        End Try
                    Else

                        File.Copy(sourceFile, destFile, True)
                    End If


                End If

            End If
        End If
    End Sub

End Module
