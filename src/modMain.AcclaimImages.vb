Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController
Partial Module modMain

    ''' <summary>
    ''' Runs the whole image conversion: counts the matching source page rows for the progress
    ''' status, then reads them in order and hands each transaction item's collected image ids to
    ''' ProcessAcclaimTblPagesTable. The rows arrive ordered by TransactionItemId, so all rows of
    ''' one item are contiguous and each item is processed once, either when the next item's first
    ''' row is seen or after the loop ends.
    ''' </summary>
    Public Sub ConvertAcclaimImages(ByVal conSrc As Object, _
       ByVal sqlDestConnection As System.Data.SqlClient.SqlConnection)
        Dim iTransItemIdSrc As Integer 'Variable to hold the transactionItemId from the source db
        Dim iPrevTransItemId As Integer 'Variable to hold previous transaction item number
        Dim srcReader As OleDbDataReader  'Reader for reading the OR database

        'data table and adapter to read the data
        Dim dtTable As New DataTable
        Dim daAdapter As Object
        Dim cmdDest As New System.Data.SqlClient.SqlCommand
        Dim iImageIdSrc As Integer 'verification image ID source
        Dim cmdSrc As Object
        Dim cmdRowCount As Object 'Command to return the count of image records
        Dim docId As Integer 'variable to hold the decId for the current image

        Dim sFileValSrc As String = String.Empty 'Image file Value
        Dim sImagetype As String 'Image Type
        Dim strSQL As String 'string to hold sql statemants
        Dim iRowCount As Integer = 0 'Total row count
        Dim privateImageIds As List(Of Integer) 'List of Verification Image '
        Dim conversionLog As ConversionLog = New ConversionLog
        Dim imagesAdaptor As Object

        Dim sDeptName As String = frmMain.cboDeptImageList.Text

        Dim sImagePathSrc As String  'path of the source image
        Dim sImagePathDest As String  'path of the destination images
        ' publicImageIds and privateImageIds hold the ids of one transaction item at a time; they
        ' are cleared at each item boundary, and the same list objects are handed to
        ' ProcessAcclaimTblPagesTable.
        Dim publicImageIds As List(Of Integer) 'List of images
        Dim imageCopy As GlobalMethods.CopyOrMoveImage 'declare whether to copy, skip copying or move images
        Dim logsList As List(Of ConversionLog) = New List(Of ConversionLog)

        cmdSrc = New OleDbCommand
        cmdRowCount = New OleDbCommand
        imagesAdaptor = New OleDbDataAdapter
        cmdSrc.Connection = conSrc
        cmdRowCount.Connection = conSrc
        cmdDest.Connection = sqlDestConnection

        Dim keywordColumn1Val As String

        ' Resets the shared GlobalMethods warning flag before this run starts.
        GlobalMethods.mWarning = False


        ' An empty folder setting stays empty, because the backslash below is only added to a
        ' non-empty path that lacks one, so Src becomes Src\ while Src\ is left alone.
        sImagePathSrc = frmMain.txtAcclaimSrcImages.Text & ""

        'Add a \ to the folder if needed
        If Not String.IsNullOrEmpty(sImagePathSrc) AndAlso sImagePathSrc.EndsWith("\") = False Then
            sImagePathSrc = sImagePathSrc & "\"
        End If

        ' The radio buttons map to the copy mode used later by SetAndMoveImages; when neither Move
        ' nor Copy-skip is checked, the mode is CopyOverwrite.
        If frmMain.radMove.Checked = True Then
            imageCopy = GlobalMethods.CopyOrMoveImage.Move
        ElseIf frmMain.radCopySkip.Checked = True Then
            imageCopy = GlobalMethods.CopyOrMoveImage.CopySkip
        Else
            imageCopy = GlobalMethods.CopyOrMoveImage.CopyOverwrite
        End If

        'query source and destination database to get infomation
        'on the images from the acclaim database stndInstrument
        strSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"

        cmdDest.CommandText = strSQL

        ' Destination root for the images; the resolvers later append the
        ' department\year\month\day relative path to it.
        sImagePathDest = frmMain.txtDestImages.Text & "\Images\"  'path of the destination images relative to the path of .\ecourt

        Dim sKeywordList As String = String.Empty

        ' The bulk checkbox chooses which RecordDate window of non-expunged, non-sealed
        ' transaction items is converted; the ORDER BY is what lets the loop below group rows by
        ' TransactionItemId.
        If frmMain.chkBulkConversion.Checked = True Then
            strSQL = "SELECT * FROM " & imagesTable & " Where TransactionItemId in (Select TransactionItemId from tblTransactionItem WHERE RecordDate >= '09/24/2012' and RecordDate < '01/01/2016' And IsExpunged = 0 and IsSealed = 0 )  order by TransactionItemId, PageSequenceNumber, PageID"
        Else
            strSQL = "SELECT * FROM " & imagesTable & " Where TransactionItemId in (Select TransactionItemId from tblTransactionItem  WHERE RecordDate >= '01/01/2016' And IsExpunged = 0 and IsSealed = 0)  order by TransactionItemId, PageSequenceNumber, PageID"
        End If

        cmdSrc.CommandText = strSQL

        'Get the total rows for the command
        If System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed = True Or frmMain.chkDataTable.Checked = False Then
            If frmMain.chkBulkConversion.Checked = True Then
                strSQL = "SELECT COUNT(*) FROM " & imagesTable & " Where TransactionItemId in (Select TransactionItemId from tblTransactionItem WHERE RecordDate >= '09/24/2012' and RecordDate < '01/01/2016' And IsExpunged = 0 and IsSealed = 0) "
            Else
                strSQL = "SELECT COUNT(*) FROM " & imagesTable & " Where TransactionItemId in (Select TransactionItemId from tblTransactionItem  WHERE RecordDate >= '01/01/2016' And IsExpunged = 0 and IsSealed = 0) "
            End If

            cmdRowCount.CommandText = strSQL
            ' The scalar is concatenated with an empty string and passed to Val, so a null count
            ' becomes 0.
            iRowCount = Val(cmdRowCount.ExecuteScalar() & "")
        Else
            imagesAdaptor.SelectCommand = cmdSrc
            ' A CommandTimeout of 0 lets the Fill wait without a time limit.
            imagesAdaptor.SelectCommand.CommandTimeout = 0
            imagesAdaptor.Fill(dtTable)
            iRowCount = dtTable.Rows.Count
        End If

        ' The status object is sized by iRowCount and advanced once for each row read.
        Dim stat As New Status(iRowCount)

        'Create the image lists and initialize the previous id
        publicImageIds = New List(Of Integer)
        privateImageIds = New List(Of Integer)   'Image list will hold unclassified images

        ' 0 serves as the no-previous-item marker, so the first row never triggers processing;
        ' this relies on real TransactionItemId values being positive.
        iPrevTransItemId = 0

        srcReader = cmdSrc.executeReader()

        ' Because VB's And does not short-circuit, a row is read before the cancel box is checked.
        ' On cancel that row is dropped and the loop ends, but the item collected so far is still
        ' processed after the loop.
        While srcReader.Read And frmMain.CheckBoxCancel.Checked = False
            stat.incrementCount()

            iTransItemIdSrc = GlobalMethods.GetDataFieldAsInteger(srcReader, sTransactionItemIdField, logsList, conversionLog)
            stat.UpdateStatus("Converting Images for TransItem " & iTransItemIdSrc, False)

            'Process the image according to the transaction item id, if a new transaction item is found
            If (iPrevTransItemId <> iTransItemIdSrc) Then

                ' Reaching here means the TransactionItemId changed, so the lists hold every id of
                ' the previous item. That item is processed unless this is the first row, and the
                ' lists are then cleared for the current item.
                If iPrevTransItemId > 0 Then
                    ProcessAcclaimTblPagesTable(iPrevTransItemId, publicImageIds, privateImageIds, conSrc, sqlDestConnection, cmdDest, sImagePathSrc, sImagePathDest, imageCopy, logsList)
                End If
                publicImageIds.Clear()
                privateImageIds.Clear()
            End If

            ' The image type decides where an id from the public column goes: Auxiliary rows are
            ' routed to the private list.
            sImagetype = GlobalMethods.GetDataField(srcReader, imageEnumField)

            'Check if the image img_id field is empty.  If not, it is a public image
            If Not IsDBNull(srcReader(publicImageIdField)) Then
                ' Only ids greater than 0 are kept; a null column is skipped by the check above
                ' and a 0 value by the check below.
                iImageIdSrc = GlobalMethods.GetDataFieldAsInteger(srcReader, publicImageIdField, logsList, conversionLog)

                'If the image is not empty add it to the list
                If iImageIdSrc > 0 Then
                    If sImagetype = "Auxiliary" Then
                        privateImageIds.Add(iImageIdSrc)
                    Else
                        publicImageIds.Add(iImageIdSrc)
                    End If

                End If
            End If

            'Check if the image img_id field is empty.  If not, it is a confidential image
            If Not IsDBNull(srcReader(confidentialImageIdField)) Then
                ' Confidential ids always go to the private list, whatever the image type, so one
                ' row can add an id to both lists.
                iImageIdSrc = GlobalMethods.GetDataFieldAsInteger(srcReader, confidentialImageIdField, logsList, conversionLog)

                If iImageIdSrc > 0 Then
                    privateImageIds.Add(iImageIdSrc)
                End If
            End If
            ' Updated only after the row is classified, so the next row can detect the item
            ' boundary.
            iPrevTransItemId = iTransItemIdSrc
        End While

        'process the last transaction
        ProcessAcclaimTblPagesTable(iPrevTransItemId, publicImageIds, privateImageIds, conSrc, sqlDestConnection, cmdDest, sImagePathSrc, sImagePathDest, imageCopy, logsList)

        ' By this point the call above has handed over the last item, since no following row could
        ' trigger it. With zero rows that call gets 0 and empty lists, so no image loop runs.
        srcReader.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()
        cmdRowCount.Dispose()
    End Sub


    ''' <summary>
    ''' Converts the images of one transaction item. GetKeyId maps the source TransactionItemId to a
    ''' destination DocID; when that id is positive, the DocID, doc number and section are stored in
    ''' logTemplate, which every log entry for this item and its image calls reuses. Public ids are
    ''' processed before private ids, each in list order, so within this call public pages are
    ''' numbered first. A DocID of 0 or less converts and logs nothing.
    ''' </summary>
    Public Sub ProcessAcclaimTblPagesTable(ByVal iPrevTransItemId As Integer, ByVal publicImageIdList As List(Of Integer),
                                            ByVal privateImageIdList As List(Of Integer), ByVal conSrc As Object,
                                            ByVal SqlDestConnection As System.Data.SqlClient.SqlConnection,
                                            ByVal cmdDest As System.Data.SqlClient.SqlCommand, ByVal srcPath As String,
                                            ByVal destPath As String, ByVal copyMoveType As GlobalMethods.CopyOrMoveImage,
                                            ByVal logsList As List(Of ConversionLog))
        Dim cmdSrc As Object = New OleDbCommand
        Dim daAdapter As Object = New OleDbDataAdapter

        Dim sSQL As String = String.Empty
        Dim logTemplate As ConversionLog = New ConversionLog

        ' Any exception is logged and ends the rest of this transaction item, and the caller carries
        ' on with the next one.
        Try

            Dim docNumber As String = String.Empty 'Local variable to store the doc number
            Dim iDocID As Integer = 0 'Local variable to store the doc number

            iDocID = GlobalMethods.GetKeyId(SqlDestConnection, iPrevTransItemId.ToString)

            If iDocID > 0 Then
                docNumber = GlobalMethods.GetDocNumber(SqlDestConnection, iDocID)

                logTemplate.DocID = iDocID
                logTemplate.DocNumber = docNumber
                logTemplate.ConversionSection = GlobalMethods.ConversionSections.AcclaimImages.ToString()

                ' cmdSrc is reused for every tblImage lookup below; each reader is closed before
                ' the command runs again for the next id.
                cmdSrc.Connection = conSrc  'assign connection to the command object
                Dim imageId As Integer = 0
                Dim filename As String = String.Empty


                If publicImageIdList.Count > 0 Then
                    ' Each id first looks up its tblImage row, and every row read passes its file
                    ' field to ProcessAcclaimTblImageRecords as a public page.
                    For Each imageId In publicImageIdList

                        Dim recordcopied As Boolean = False

                        sSQL = "SELECT * FROM tblImage WHERE ImageId = " & imageId
                        cmdSrc.CommandText = sSQL
                        Dim imageReader As OleDbDataReader = cmdSrc.executeReader()

                        While imageReader.Read And frmMain.CheckBoxCancel.Checked = False
                            filename = GlobalMethods.GetDataField(imageReader, sImageFileField)
                            ProcessAcclaimTblImageRecords(filename, True, conSrc, SqlDestConnection, cmdDest, srcPath, destPath,
                                                            copyMoveType, logsList, logTemplate)
                            recordcopied = True
                        End While

                        imageReader.Close()


                        ' When no tblImage row was read, the id itself names the file, e.g. id
                        ' 1234 gives 1234.tif, looked up under the Public folder of the source
                        ' root.
                        If recordcopied = False Then

                            filename = imageId & ".tif"

                            Call ProcessAcclaimNewImageRecords(filename, True, conSrc, SqlDestConnection, cmdDest, srcPath & "Public\", destPath,
                                                               copyMoveType, logsList, logTemplate)
                        End If

                    Next
                End If

                If privateImageIdList.Count > 0 Then
                    ' Private ids take the same two routes as public ones, with isPublicImage
                    ' False and the Private folder for the fallback.
                    For Each imageId In privateImageIdList
                        Dim recordcopied As Boolean = False

                        sSQL = "SELECT * FROM tblImage WHERE ImageId = " & imageId
                        cmdSrc.CommandText = sSQL
                        Dim imageReader As OleDbDataReader = cmdSrc.executeReader()
                        While imageReader.Read And frmMain.CheckBoxCancel.Checked = False
                            filename = GlobalMethods.GetDataField(imageReader, sImageFileField)
                            ProcessAcclaimTblImageRecords(filename, False, conSrc, SqlDestConnection, cmdDest, srcPath, destPath,
                                                            copyMoveType, logsList, logTemplate)
                            recordcopied = True
                        End While

                        imageReader.Close()


                        If recordcopied = False Then

                            filename = imageId & ".tif"

                            Call ProcessAcclaimNewImageRecords(filename, False, conSrc, SqlDestConnection, cmdDest, srcPath & "Private\", destPath,
                                                               copyMoveType, logsList, logTemplate)
                        End If

                    Next
                End If

            End If

        Catch ex As Exception
            ' logTemplate may still be unfilled if the failure came before the document lookup
            ' finished; the source item id is logged either way, so the item can be traced.
            Call GlobalMethods.WriteConversionLog(logTemplate.DocID, logTemplate.DocNumber, iPrevTransItemId.ToString, String.Empty, ex.Message,
                                                   If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()),
                                                   "Exception occurred converting images", GlobalMethods.ConversionSections.AcclaimImages.ToString(),
                                                   GlobalMethods.EventType.Exception.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Converts one image that is known only by its id-based file name. The file is expected in
    ''' srcPath plus a year\month\day folder built from the destination document's record date with
    ''' a numeric month. If the file exists, the page gets the next free page number and a
    ''' DocNumber-NNNN.tif name, is validated, and is passed to SetAndMoveImages under destPath plus
    ''' department\year\abbreviated month\day. A missing file is only logged when
    ''' chkLogMissingImages is checked.
    ''' </summary>
    Public Sub ProcessAcclaimNewImageRecords(ByVal sSrcFile As String, ByVal isPublicImage As Boolean,
                                         ByVal conSrc As Object, ByVal SqlDestConnection As System.Data.SqlClient.SqlConnection,
                                         ByVal cmdDest As System.Data.SqlClient.SqlCommand, ByVal srcPath As String,
                                         ByVal destPath As String, ByVal copyMoveType As GlobalMethods.CopyOrMoveImage,
                                         ByVal logsList As List(Of ConversionLog), ByVal logTemplate As ConversionLog)

        Dim imageValidator As New ImagesValidator 'Images validator
        Dim sSQL As String = String.Empty 'String to hold the sql query
        Dim sImagesPathSrc As String 'String to hold the source image path

        sImagesPathSrc = frmMain.txtAcclaimSrcImages.Text & ""

        'Add a \ to the folder if needed
        If Not String.IsNullOrEmpty(sImagesPathSrc) AndAlso sImagesPathSrc.EndsWith("\") = False Then
            sImagesPathSrc = sImagesPathSrc & "\"
        End If

        Dim imagesList As New List(Of Image)

        ' Any failure for this file is logged, and the remaining pages still run.
        Try
            Dim recordDate As Date
            Dim sDocNumber As String = logTemplate.DocNumber
            Dim iDocId As Integer = logTemplate.DocID
            recordDate = GlobalMethods.GetRecordDate(SqlDestConnection, iDocId)
            ' In the Format pattern each doubled backslash yields one literal backslash, so the
            ' folder is a four-digit year, two-digit month and two-digit day separated by
            ' backslashes, plus a trailing backslash for the file name.
            Dim datePath As String = Format(recordDate, "yyyy\\MM\\dd") & "\"

            Dim pageNumber As Integer = 0

            Dim fullPath As String = srcPath & datePath

            If System.IO.File.Exists(fullPath & sSrcFile) = True Then
                sSQL = "SELECT DepartmentID FROM Documents WHERE DocID = " & iDocId
                cmdDest.CommandText = sSQL

                ' The department name from the destination Documents row becomes the top folder of
                ' the relative path; a null DepartmentID becomes 0 through Val.
                Dim deptId As Integer = Val(cmdDest.ExecuteScalar & "")
                Dim deptName As String = GlobalMethods.GetDeptName(SqlDestConnection, deptId)
                ' Unlike the source folder, the destination folder uses MMM, the culture's
                ' abbreviated month name, between year and day.
                Dim relativePath As String = deptName & "\" & Format(recordDate, "yyyy\\MMM\\dd")
                imageValidator.setRelativePath(relativePath)

                sSQL = "SELECT max(pagenumber) FROM Images WHERE DocID = " & iDocId
                cmdDest.CommandText = sSQL

                ' The new page follows the highest page already stored for the document; with no
                ' Images rows MAX returns null, Val gives 0, and the page becomes 1.
                pageNumber = Val(cmdDest.ExecuteScalar & "")
                pageNumber = pageNumber + 1
                imageValidator.setDocID(iDocId)
                ' Public images get image type 1 and private ones type 2.
                If isPublicImage = True Then
                    imageValidator.setImageType(1)
                Else
                    imageValidator.setImageType(2)
                End If
                imageValidator.setPageNumber(pageNumber)
                ' Page numbers are zero-padded to four digits, so page 7 of document D gives
                ' D-0007.tif; PadLeft never truncates, so pages above 9999 just get longer names.
                imageValidator.setFileName(sDocNumber & "-" & pageNumber.ToString.PadLeft(4, "0"c) & ".tif")
                imageValidator.setRelativePath(relativePath)

                Dim dbImage As New Image
                ' Validate builds the Image that SetAndMoveImages copies and stores; only a
                ' non-Nothing result is added to imagesList.
                dbImage = imageValidator.Validate()

                If IsNothing(dbImage) = False Then
                    imagesList.Add(dbImage)

                End If
                ' The source keeps its original name under the dated folder, while the destination
                ' name comes from the validated Image.
                SetAndMoveImages(dbImage, fullPath & sSrcFile, destPath & relativePath,
                                                 SqlDestConnection, copyMoveType)
            Else
                If (frmMain.chkLogMissingImages.Checked = True) Then
                    Call GlobalMethods.WriteConversionLog(iDocId, logTemplate.DocNumber, fullPath & sSrcFile, "Page: " &
                                                           pageNumber, "Missing image file", "Missing Image file: " & fullPath & sSrcFile, "File not found", GlobalMethods.ConversionSections.LFImages.ToString(),
                                                           GlobalMethods.EventType.File_Not_Found.ToString())
                End If
            End If

        Catch ex As Exception
            ' An error for one file is logged with its source name and ends only this page; the
            ' caller continues with the next id.
            Call GlobalMethods.WriteConversionLog(logTemplate.DocID, logTemplate.DocNumber, sSrcFile, String.Empty, ex.Message,
                                                   If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()),
                                                   "Exception occurred converting image", GlobalMethods.ConversionSections.AcclaimImages.ToString(),
                                                   GlobalMethods.EventType.Exception.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Converts one image whose location comes from the file field of its tblImage row. After
    ''' Cleaner.cleanText, the path is split into a file name (after the last backslash) and a dated
    ''' folder (after the first 23 characters, up to that backslash), which is joined to srcPath.
    ''' From the existence check on, the steps match ProcessAcclaimNewImageRecords: next page
    ''' number, DocNumber-NNNN.tif name, validation, then SetAndMoveImages.
    ''' </summary>
    Public Sub ProcessAcclaimTblImageRecords(ByVal sSrcFilePath As String, ByVal isPublicImage As Boolean, ByVal conSrc As Object,
                                  ByVal SqlDestConnection As System.Data.SqlClient.SqlConnection,
                                  ByVal cmdDest As System.Data.SqlClient.SqlCommand, ByVal srcPath As String,
                                  ByVal destPath As String, ByVal copyMoveType As GlobalMethods.CopyOrMoveImage,
                                  ByVal logsList As List(Of ConversionLog), ByVal logTemplate As ConversionLog)

        Dim imageValidator As New ImagesValidator 'Images validator
        Dim sSQL As String = String.Empty 'String to hold the sql query
        Dim sImagesPathSrc As String 'String to hold the source image path

        sImagesPathSrc = frmMain.txtAcclaimSrcImages.Text & ""

        'Add a \ to the folder if needed
        If Not String.IsNullOrEmpty(sImagesPathSrc) AndAlso sImagesPathSrc.EndsWith("\") = False Then
            sImagesPathSrc = sImagesPathSrc & "\"
        End If

        Dim imagesList As New List(Of Image)

        Try
            Dim sDocNumber As String = logTemplate.DocNumber
            Dim iDocId As Integer = logTemplate.DocID
            Dim file As String = String.Empty
            Dim datePath As String = String.Empty

            'Clean the file path from junk
            sSrcFilePath = Cleaner.cleanText(sSrcFilePath, logsList, logTemplate)

            ' A path with no backslash cannot be split into folder and file, so an exception is
            ' raised and the Catch below logs it for this page only.
            If sSrcFilePath.Contains("\") = True Then
                file = sSrcFilePath.Substring(sSrcFilePath.LastIndexOf("\") + 1,
                                              sSrcFilePath.Length - (sSrcFilePath.LastIndexOf("\") + 1))
                ' For a stored path made of a 23-character prefix followed by a\b\c.tif, file is
                ' c.tif and datePath is a\b\. A path shorter than 23 characters makes Substring
                ' throw, which is logged like any other failure.
                datePath = sSrcFilePath.Substring(23)
                datePath = datePath.Substring(0, datePath.LastIndexOf("\") + 1)
            Else
                Throw New Exception("Invalid Image File Location")
            End If


            Dim pageNumber As Integer = 0


            ' srcPath here is the source root itself, with no Public or Private folder added,
            ' unlike the fallback route.
            Dim fullPath As String = srcPath & datePath

            If System.IO.File.Exists(fullPath & file) = True Then
                sSQL = "SELECT DepartmentID FROM Documents WHERE DocID = " & iDocId
                cmdDest.CommandText = sSQL

                Dim deptId As Integer = Val(cmdDest.ExecuteScalar & "")
                Dim recordDate As Date
                Dim deptName As String = GlobalMethods.GetDeptName(SqlDestConnection, deptId)
                ' The record date is read only once the file is known to exist; it shapes the
                ' destination folder only, since the source folder came from the stored path.
                recordDate = GlobalMethods.GetRecordDate(SqlDestConnection, iDocId)
                Dim relativePath As String = deptName & "\" & Format(recordDate, "yyyy\\MMM\\dd")
                imageValidator.setRelativePath(relativePath)

                sSQL = "SELECT max(pagenumber) FROM Images WHERE DocID = " & iDocId
                cmdDest.CommandText = sSQL

                ' As in the id-based route, the page is MAX(pagenumber)+1 for the document, or 1
                ' when it has no pages yet.
                pageNumber = Val(cmdDest.ExecuteScalar & "")
                pageNumber = pageNumber + 1
                imageValidator.setDocID(iDocId)
                If isPublicImage = True Then
                    imageValidator.setImageType(1)
                Else
                    imageValidator.setImageType(2)
                End If
                imageValidator.setPageNumber(pageNumber)
                imageValidator.setFileName(sDocNumber & "-" & pageNumber.ToString.PadLeft(4, "0"c) & ".tif")
                imageValidator.setRelativePath(relativePath)

                Dim dbImage As New Image
                dbImage = imageValidator.Validate()

                If IsNothing(dbImage) = False Then
                    imagesList.Add(dbImage)

                End If
                SetAndMoveImages(dbImage, fullPath & file, destPath & relativePath,
                                                 SqlDestConnection, copyMoveType)
            Else
                If (frmMain.chkLogMissingImages.Checked = True) Then
                    Call GlobalMethods.WriteConversionLog(iDocId, logTemplate.DocNumber, fullPath & file, "Page: " &
                                                           pageNumber, "Missing image file", "Missing Image file: " & fullPath & file, _
                                                           "File not found", GlobalMethods.ConversionSections.LFImages.ToString(),
                                                           GlobalMethods.EventType.File_Not_Found.ToString())
                End If
            End If

        Catch ex As Exception
            ' The logged name is the cleaned path when the failure came after cleanText, otherwise
            ' the original value.
            Call GlobalMethods.WriteConversionLog(logTemplate.DocID, logTemplate.DocNumber, sSrcFilePath, String.Empty, ex.Message,
                                                   If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()),
                                                   "Exception occurred converting image", GlobalMethods.ConversionSections.AcclaimImages.ToString(),
                                                   GlobalMethods.EventType.Exception.ToString())
        End Try


    End Sub

    ''' <summary>
    ''' Places one validated page on disk and in the database. The destination folder is created
    ''' first; CreateDirectory also creates any missing parents. Then, only when the source file
    ''' exists, the file is moved or copied to destPath\FileName according to copyMoveType.
    ''' Afterwards Images.StoreImage runs only when GlobalMethods.ImageExists reports no row for
    ''' that document and page number.
    ''' </summary>
    Public Sub SetAndMoveImages(ByVal image As Image, ByVal srcPathAndFile As String, ByVal destPath As String,
                                       ByVal sqlDestConnection As System.Data.SqlClient.SqlConnection,
                                       ByVal copyMoveType As GlobalMethods.CopyOrMoveImage)

        Dim destFileName As String = image.FileName
        Dim docId As Integer = image.DocID
        Dim relativePath As String = image.RelativePath
        Dim pageNumber As Integer = image.PageNumber
        Dim fileName As String = image.FileName


        If System.IO.Directory.Exists(destPath) = False Then
            System.IO.Directory.CreateDirectory(destPath)
        End If

        If System.IO.File.Exists(srcPathAndFile) Then
            ' Move throws when the destination file exists; any such failure is written to the
            ' form log instead of stopping, and the source file stays where it was.
            If copyMoveType = GlobalMethods.CopyOrMoveImage.Move Then


                Try
                    System.IO.File.Move(srcPathAndFile, destPath & "\" & fileName)
                Catch ex As Exception
                    frmMain.WriteLogEntry(fileName & " image file already exists")
                End Try
            ElseIf copyMoveType = GlobalMethods.CopyOrMoveImage.CopySkip Then
                ' Copy with overwrite False throws when the target exists, so an existing
                ' destination file is kept and only a log line is written.
                Try
                    System.IO.File.Copy(srcPathAndFile, destPath & "\" & fileName, False)
                Catch ex As Exception
                    frmMain.WriteLogEntry(fileName & " image file already exists")
                End Try
            Else
                ' CopyOverwrite replaces any existing destination file; the existence check only
                ' decides whether a copy failure is caught and logged here or passed up to the
                ' caller's Catch.
                If System.IO.File.Exists(destPath & "\" & fileName) = True Then
                    Try
                        System.IO.File.Copy(srcPathAndFile, destPath & "\" & fileName, True)
                    Catch ex As Exception
                        frmMain.WriteLogEntry("Overwriting file " & fileName)
                    End Try
                Else
                    System.IO.File.Copy(srcPathAndFile, destPath & "\" & fileName, True)
                End If

            End If

            ' The Images row is considered whether or not the file step inside its Try succeeded,
            ' as long as the source file existed.
            If GlobalMethods.ImageExists(sqlDestConnection, docId, pageNumber) = False Then
                Images.StoreImage(image)
            End If

        End If
    End Sub
    ''' <summary>
    ''' List-based variant. It pairs each Image, in order, with a source file named by a running
    ''' counter that starts at srcFileVal and is zero-padded to eight digits: srcFileVal 5 with
    ''' three images uses 00000005.tif, 00000006.tif and 00000007.tif from srcPath. The move and
    ''' copy rules match the single-image overload, and after a new Images row is stored, the
    ''' document's DocPages value is refreshed from GetDocPages.
    ''' </summary>
    Public Sub SetAndMoveImages(ByVal imagesList As List(Of Image), ByVal srcFileVal As Integer, ByVal srcPath As String,
                                   ByVal destPath As String, ByVal sqlDestConnection As System.Data.SqlClient.SqlConnection,
                                   ByVal copyMoveType As GlobalMethods.CopyOrMoveImage)

        ' Starting one below srcFileVal lets the increment at the top of the loop give srcFileVal
        ' to the first image.
        Dim imageCounter As Integer = srcFileVal - 1
        For Each currentImage As Image In imagesList
            imageCounter = imageCounter + 1
            Dim sSrcFile As String = imageCounter.ToString.PadLeft(8, "0"c) & ".tif"
            Dim docId As Integer = currentImage.DocID
            Dim relativePath As String = currentImage.RelativePath
            Dim pageNumber As Integer = currentImage.PageNumber
            Dim fileName As String = currentImage.FileName


            If System.IO.Directory.Exists(destPath) = False Then
                System.IO.Directory.CreateDirectory(destPath)
            End If

            ' A missing source file skips both the file step and the database row for that image,
            ' but the counter has already advanced, so later images keep their own numbers.
            If System.IO.File.Exists(srcPath & sSrcFile) Then
                If copyMoveType = GlobalMethods.CopyOrMoveImage.Move Then


                    Try
                        System.IO.File.Move(srcPath & sSrcFile, destPath & "\" & fileName)
                    Catch ex As Exception
                        frmMain.WriteLogEntry(fileName & " image file already exists")
                    End Try
                ElseIf copyMoveType = GlobalMethods.CopyOrMoveImage.CopySkip Then
                    Try
                        System.IO.File.Copy(srcPath & sSrcFile, destPath & "\" & fileName, False)
                    Catch ex As Exception
                        frmMain.WriteLogEntry(fileName & " image file already exists")
                    End Try
                Else
                    If System.IO.File.Exists(destPath & "\" & fileName) = True Then
                        Try
                            System.IO.File.Copy(srcPath & sSrcFile, destPath & "\" & fileName, True)
                        Catch ex As Exception
                            frmMain.WriteLogEntry("Overwriting file " & fileName)
                        End Try
                    Else
                        System.IO.File.Copy(srcPath & sSrcFile, destPath & "\" & fileName, True)
                    End If

                End If

                ' DocPages is only updated when a new row is stored, so pages that already exist
                ' leave the document's page value untouched.
                If GlobalMethods.ImageExists(sqlDestConnection, docId, pageNumber) = False Then
                    Call Images.StoreImage(currentImage)

                    '***Update DocPages with the Image***
                    Call GlobalMethods.UpdateDocPages(sqlDestConnection, docId, GlobalMethods.GetDocPages(sqlDestConnection, docId))
                End If

            End If
        Next

    End Sub

    Public Sub ProcessBookVault(ByVal dr As System.Data.Odbc.OdbcDataReader, ByVal conDest As System.Data.SqlClient.SqlConnection, ByVal cmdDest As System.Data.SqlClient.SqlCommand, ByVal status As Status, ByVal file As Integer, ByVal logs As List(Of ConversionLog))

    End Sub

End Module
