' Converts Laserfiche daily recording entries into destination document records, then copies their
' page images into the destination tree. ProcessLaserficheDailyRecordingsDocuments takes its
' per-entry values from module-level sLF* fields and TOC columns on the data reader. It resolves
' instrument and department, skips documents that already exist, and otherwise validates and
' inserts the document and its instrument, followed by grantors/grantees and legal data. Log
' entries gathered in the shared logsList are stamped with the DocID, stored, then cleared.
' ProcessLaserficheDailyRecordingImages locates each TOC page's TIFF from its store id and moves
' single-page files under a department/date path, and clearLaserficheFields empties the sLF*
' fields.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionReview
Imports System.Data.OleDb

Imports System.Drawing.Imaging

Partial Module modMain

    ''' <summary>
    ''' Handles one entry, so sLFReceptNum, sLFDocType, sLFBook, sLFPage, dtLFRecDate and
    ''' sLFComments must already hold that entry's values. Every exception is caught and logged
    ''' here, so the caller carries on with the next entry.
    ''' </summary>
    Public Sub ProcessLaserficheDailyRecordingsDocuments(ByVal dataReader As Object, ByVal conSrc As Object, ByVal sqlDestConnection As SqlConnection, ByVal cmdDest As SqlCommand, ByVal status As Status, ByVal logsList As List(Of ConversionStorage.Domain.ConversionLog))
        Dim valDocumentRecord As New DocumentsValidator
        Dim intDocID As Integer
        ' DocNumber starts as "Unknown" so that a failure before the reception number is read is
        ' still logged under a label.
        Dim conversionLog As New Domain.ConversionLog With {.DocNumber = "Unknown", .ConversionSection = GlobalMethods.ConversionSections.LFDailyRecordings.ToString}
        Dim sDocDesc As String = "Daily Recording"
        Dim sDocType As String = sLFDocType
        Dim intInstrumentID As Integer = 0
        Dim intTocID As Integer = GetDataField(dataReader, lfTocIdField)
        Dim intDepartmentID As Integer
        Dim sLFDocNumber, sLFBookNumber, sLFPageNumber As String
        Dim validatedDocument As Domain.Document
        Dim NewLogEntry As Domain.ConversionLog
        Dim validatedDocumentInstrument As Domain.DocumentInstrument

        Try

            sLFDocNumber = sLFReceptNum

            ' The log keeps the raw reception number, and the cleaned value below is the one used
            ' for lookups and the stored record.
            conversionLog.DocNumber = sLFDocNumber
            sLFDocNumber = Cleaner.cleanText(sLFDocNumber, logsList, conversionLog)
            ' A result of 0 means no instrument matched the type. The fallback chain below then
            ' retries a related type, for example "COB" is retried as "DCL". If that also returns
            ' 0, the fixed instrument ID 187 is used.
            intInstrumentID = GetInstID(sqlDestConnection, sDocType)

            'start of what to do if intInstrumentID is 0 (i.e., no doctype match)
            If intInstrumentID = 0 Then
                If sDocType = "CON" Or sDocType = "PN" Or sDocType = "SUP" Then
                    sDocType = "ASH"
                ElseIf sDocType = "COB" Or sDocType = "DPC" Then
                    sDocType = "DCL"
                ElseIf sDocType = "DQT" Then
                    sDocType = "DEC"
                ElseIf sDocType = "RDC" Then
                    sDocType = "PTR"
                ElseIf sDocType = "SDT" Then
                    sDocType = "SUB"
                ElseIf sDocType = "SJ" Then
                    sDocType = "RJG"
                ElseIf sDocType = "SLN" Then
                    sDocType = "L"
                End If
                intInstrumentID = GetInstID(sqlDestConnection, sDocType)
                If intInstrumentID = 0 Then
                    intInstrumentID = 187
                End If
            End If

            ' A department lookup of 0 falls back to department 1. The department is set on the
            ' validator before setInstrumentCode runs, which needs it.
            intDepartmentID = GetDepartmentIDFromInstrument(sqlDestConnection, intInstrumentID)
            If intDepartmentID = 0 Then
                intDepartmentID = 1
            End If
            valDocumentRecord.setDepartmentID(intDepartmentID)

            ' The existence check uses both the number and the department, so the same number
            ' under another department is converted as a new document.
            intDocID = GetDocID(sqlDestConnection, sLFDocNumber, intDepartmentID)
            'If found set intDocID back to the DocID.
            If intDocID > 0 Then
                'doc already exists in document table so no need to convert it

                conversionLog.DocID = intDocID
                ' For an existing document the counter and the per-type tally advance. The tally
                ' is keyed by the raw sLFDocType, not the remapped sDocType. A second "DEC" finds
                ' 1, removes it and adds 2.
                intTotalAlreadyExistsRecptNumsSkipped = intTotalAlreadyExistsRecptNumsSkipped + 1

                frmMain.WriteDailyRecExistingLogEntry("     Pre-existing Reception #: " & sLFDocNumber & " Book: " & sLFBook & "/" & sLFPage & " DocType: " & sLFDocType & " Date: " & CStr(dtLFRecDate))

                'add to existing doc type dictionary
                Dim iExistingDocTypeValue As Integer = 1
                If existingDocTypeDictionary.ContainsKey(sLFDocType) Then
                    iExistingDocTypeValue = existingDocTypeDictionary(sLFDocType) + 1
                    existingDocTypeDictionary.Remove((sLFDocType))
                End If
                existingDocTypeDictionary.Add(sLFDocType, iExistingDocTypeValue)
            Else

                valDocumentRecord.setDocNumber(sLFDocNumber)

                'pull out the necessary information related to the document if it doesn't already exist in the database
                Dim sFileNumber As String = sLFDocNumber
                ' The file number is the part before the first hyphen, so "12345-2" gives "12345",
                ' while "NI-5" is kept whole because of the NI prefix.
                If sFileNumber.Contains("-") And Not sFileNumber.StartsWith("NI") Then
                    sFileNumber = sFileNumber.Substring(0, sFileNumber.IndexOf("-"))
                End If
                valDocumentRecord.setFileNumber(sFileNumber, logsList, conversionLog)

                status.UpdateStatus("Processing LF Daily Recording doc " & sLFDocNumber, False)

                ' Throwing sends the entry to the Catch below, which logs it without inserting
                ' anything.
                If sLFDocNumber.Contains(" ") Then
                    Throw New GlobalMethods.DataFormatException("Document Number has spaces in it so we know we need to fix them")
                End If

                valDocumentRecord.setRecordingDateTime(dtLFRecDate, DEFAULT_DATE, logsList, conversionLog)

                valDocumentRecord.setPages(GetDataFieldAsInteger(dataReader, lfTocPageCountField, logsList, conversionLog), logsList, conversionLog)
                valDocumentRecord.setCreateDateTime(GetDataFieldAsDateTime(dataReader, lfTocCreateDateTimeField, logsList, conversionLog), logsList, conversionLog)
                valDocumentRecord.setLastModDateTime(GetDataFieldAsDateTime(dataReader, lfTocModifiedDateTimeField, logsList, conversionLog), logsList, conversionLog)

                'set instrument code called after departmentid is found
                valDocumentRecord.setInstrumentCode(sqlDestConnection, sDocType, logsList, conversionLog)

                sLFBookNumber = sLFBook
                sLFPageNumber = sLFPage

                ' The block runs when either book or page is present. A leading zero in either
                ' stops the conversion, with an error such as "Book have(has) leading zeroes…" or,
                ' when both have one, "Book,Page have(has) leading zeroes…".
                If Not String.IsNullOrEmpty(sLFBookNumber) Or Not String.IsNullOrEmpty(sLFPageNumber) Then
                    If sLFBookNumber.StartsWith("0") Or sLFPageNumber.StartsWith("0") Then
                        Dim errStr As String
                        Dim strAnd As String
                        errStr = ""
                        strAnd = ""

                        If sLFBookNumber.StartsWith("0") Then
                            errStr = "Book"
                            strAnd = ","
                        End If
                        If sLFPageNumber.StartsWith("0") Then
                            errStr = errStr & strAnd & "Page"
                        End If
                        errStr = errStr & " have(has) leading zeroes and Change Order is needed to correct this."
                        Throw New GlobalMethods.DataFormatException(errStr)

                    Else

                        valDocumentRecord.setBook(sLFBookNumber, logsList, conversionLog)
                        valDocumentRecord.setPage(sLFPageNumber, logsList, conversionLog)

                    End If
                End If

                valDocumentRecord.setNotes(sLFComments, logsList, conversionLog)



                'try to validate the document's data for consistency
                validatedDocument = valDocumentRecord.Validate(logsList)

                ' If the insert reports no rows, intDocID keeps the lookup result from above, and
                ' no instrument, parties or legal rows are written.
                If InsertDocRecord(sqlDestConnection, validatedDocument) > 0 Then

                    'grab the assigned ID and use it to insert the grantor/grantee and legal information
                    intDocID = GetNewRecordID(sqlDestConnection, "Documents")
                    ' prevDocId is a module-level field, so other code in the module can see the
                    ' newest inserted DocID.
                    prevDocId = intDocID

                    'now validate the necessary info and insert the related instrument record
                    validatedDocumentInstrument = valDocumentRecord.ValidateDocInstrument(intDocID)
                    ConversionStorage.DataController.DocumentInstruments.StoreDocumentInstrument(validatedDocumentInstrument)

                    'This event log is used to set conversion reset point
                    GlobalMethods.InsertEventLogs(sqlDestConnection, intDocID, conversionLog.DocNumber, GlobalMethods.EventType.Insert_Record, 0)

                    '******* GRANTEE/GRANTOR INFO ************************
                    ProcessLaserficheGrantorsGrantees(intDocID, dataReader, sqlDestConnection, cmdDest, status, logsList)

                    '******** LEGAL DESCRIPTION INFO *************
                    ProcessLaserficheLegal(intDocID, dataReader, sqlDestConnection, cmdDest, status, logsList)

                End If  'If InsertDocRecord(sqlDestConnection, validatedDocument) > 0 Then 
            End If  'If intDocID > 0 Then

            'now store the log entries that we've created for this document.
            If logsList.Any Then
                ' For a skipped existing document this stamps the existing DocID. For a new one it
                ' stamps the inserted ID.
                For Each NewLogEntry In logsList
                    NewLogEntry.DocID = intDocID
                Next

                ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logsList)

                ' Clearing stops entries being stored again with the next document. After an
                ' exception this block is not reached; the Catch stores and clears the entries.
                logsList.Clear()
            End If

        Catch ex As Exception
            ' The exception entry itself is written with DocID 0. Entries already in logsList get
            ' intDocID, which is the new ID if the failure happened after the insert.
            WriteConversionLog(0, conversionLog.DocNumber, sDocDesc, sDocType,
                               ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty),
                               "Exception occurred creating Daily Recording document record",
                               GlobalMethods.ConversionSections.LFDailyRecordings.ToString, GlobalMethods.EventType.Exception.ToString)
            For Each NewLogEntry In logsList
                NewLogEntry.DocID = intDocID
            Next
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logsList)
            logsList.Clear()

        End Try


    End Sub
    ''' <summary>
    ''' Copies page images for one destination document. Each TOC id in imageList supplies that
    ''' document's pages in pagenum order. conversionLog is tagged AcclaimImages, while failures
    ''' written through WriteConversionLog are tagged LFImages.
    ''' </summary>
    Public Sub ProcessLaserficheDailyRecordingImages(ByVal iDocID As Integer, ByVal imageList As List(Of Integer), ByVal conSrc As Object, ByVal sqlDestConnection As SqlConnection, ByVal cmdDest As SqlCommand, status As Status, logsList As List(Of ConversionStorage.Domain.ConversionLog))

        Dim sqlSrcCmd As Object = New OleDbCommand
        sqlSrcCmd.Connection = conSrc

        Dim sCommand, sDocNumber, sID As String
        Dim sDeptName As String
        Dim valRecord As ImagesValidator
        Dim newRecord As Domain.Image
        Dim conversionLog As ConversionStorage.Domain.ConversionLog
        Dim dataReader As OleDbDataReader
        Dim iTocId As Integer
        Dim iImagePageNum As Integer
        Dim iVolID As Integer
        Dim volDir As String
        Dim adapter As Object
        Dim storeID As Integer
        Dim finalFileName As String
        Dim filePath As String
        Dim filePath2 As String
        Dim iDeptID As Integer
        Dim dtRecDate As DateTime
        Dim iFrameCount As Integer

        'Get the document Number for logging
        sDocNumber = ""
        sCommand = "SELECT DocNumber FROM Documents WHERE DocID = " & iDocID
        cmdDest.CommandText = sCommand
        ' Appending "" turns a missing DocNumber result into an empty string instead of Nothing.
        sDocNumber = cmdDest.ExecuteScalar & ""

        conversionLog = New ConversionStorage.Domain.ConversionLog
        conversionLog.DocID = iDocID
        conversionLog.DocNumber = sDocNumber
        conversionLog.ConversionSection = GlobalMethods.ConversionSections.AcclaimImages.ToString

        For Each iTocId In imageList
            'get the volume id
            sCommand = "SELECT vol_id FROM TOC where tocid = " & iTocId
            sqlSrcCmd.CommandText = sCommand
            ' Val turns an empty result into 0. The dictionary lookup sits outside the per-page
            ' Try, so a volume id with no entry ends the whole method.
            iVolID = Val(sqlSrcCmd.ExecuteScalar & "")
            volDir = volumeDictionary(iVolID)

            adapter = New OleDbDataAdapter
            cmdDest.Connection = sqlDestConnection

            'Get lead record
            sCommand = "SELECT * FROM DOC WHERE tocId = " & iTocId & " ORDER by pagenum"
            sqlSrcCmd.CommandText = sCommand

            'declare a couple of variables for this part
            Dim currentFileNames As New List(Of ConversionStorage.Domain.Image)
            iImagePageNum = 0

            dataReader = sqlSrcCmd.executeReader()
            ' Reading stops before the next row once the cancel box is checked, and rows already
            ' handled stay processed.
            While dataReader.Read And Not frmMain.CheckBoxCancel.Checked
                valRecord = New ImagesValidator

                Try
                    ' Each page's number is one past the current highest page number in Images for
                    ' this DocID. Numbering therefore continues after images that are already
                    ' stored rather than counting this loop's rows.
                    sCommand = "SELECT max(pagenumber) FROM Images WHERE DocID = " & iDocID
                    cmdDest.CommandText = sCommand
                    iImagePageNum = Val(cmdDest.ExecuteScalar & "")
                    iImagePageNum += 1

                    storeID = GetDataFieldAsInteger(dataReader, "storeid", logsList, conversionLog)
                    ' The store id becomes an eight-digit hex file name. For example 300 gives
                    ' "0000012C.tif", stored under the folders 00\00\01 of the volume directory.
                    sID = Hex(storeID).PadLeft(8, "0"c) & ".tif"

                    'create the filepath to search for the image 
                    filePath = sImageLocation & volDir & "\" & sID.Substring(0, 2) & "\" & sID.Substring(2, 2) & "\" & sID.Substring(4, 2) & "\"
                    filePath2 = filePath & sID

                    If File.Exists(filePath2) Then
                        'now declare the necessary variables we'll need
                        finalFileName = conversionLog.DocNumber & "-" & iImagePageNum.ToString.PadLeft(4, "0"c) & ".tif"
                        sCommand = "SELECT DepartmentID FROM Documents WHERE DocID = " & iDocID
                        cmdDest.CommandText = sCommand
                        iDeptID = Val(cmdDest.ExecuteScalar & "")
                        sDeptName = GetDeptName(sqlDestConnection, iDeptID)
                        dtRecDate = GetRecordDate(sqlDestConnection, iDocID)

                        'Assign Relative Path; the relative path is from the server root
                        Dim relativePath As String = sDeptName & "\" & Format(dtRecDate, "yyyy\\MMM\\dd")

                        'now prepare a few things with what we know
                        valRecord.setDocID(iDocID)
                        valRecord.setPageNumber(iImagePageNum)
                        valRecord.setFileName(finalFileName)
                        valRecord.setRelativePath(relativePath)

                        newRecord = New Domain.Image

                        newRecord = valRecord.Validate

                        If Not IsNothing(newRecord) Then currentFileNames.Add(newRecord)

                        ' The record has already been validated when the TIFF is opened, and only
                        ' single-frame files are moved. A multi-page file throws and is logged by
                        ' the Catch below, and the loop then moves on to the next row.
                        Dim pageBitmap As Bitmap = Image.FromFile(filePath & sID)
                        iFrameCount = pageBitmap.GetFrameCount(FrameDimension.Page)
                        pageBitmap.Dispose()

                        If iFrameCount = 1 Then
                            ' SetAndMoveImages gets the validated record, the source file and the
                            ' destination folder built from sDestPath plus the relative path,
                            ' together with the module-level copyMoveType.
                            SetAndMoveImages(newRecord, filePath & sID, sDestPath & relativePath, sqlDestConnection, copyMoveType)
                        Else
                            Throw New ApplicationException("Multi-Page Tiff File")
                        End If

                    Else
                        ' Missing source files are logged only when the missing-images option is
                        ' checked. Otherwise they are passed over silently.
                        If frmMain.chkLogMissingImages.Checked Then
                            WriteConversionLog(iDocID, conversionLog.DocNumber, "TocId: " & iTocId, "Page: " & iImagePageNum, "Missing image file", "Missing Image file: " & filePath2, "File not found",
                                         GlobalMethods.ConversionSections.LFImages.ToString, GlobalMethods.EventType.File_Not_Found.ToString)
                        End If
                    End If


                Catch ex As Exception
                    WriteConversionLog(iDocID, conversionLog.DocNumber, "TocId: " & iTocId, "Page: " & iImagePageNum, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString),
                                       "Exception occurred creating document record",
                                       GlobalMethods.ConversionSections.LFImages.ToString, GlobalMethods.EventType.Exception.ToString)
                End Try

            End While

            ' The reader is closed for each TOC id because the same source command opens a new one
            ' on the next pass.
            dataReader.Close()
        Next

        ' Both commands are disposed here, including cmdDest, which came from the caller. The
        ' caller therefore cannot rely on cmdDest after this method returns.
        cmdDest.Dispose()
        sqlSrcCmd.Dispose()

    End Sub

    ''' <summary>
    ''' Empties every per-entry Laserfiche field, so values from one entry cannot carry into the
    ''' next if the next entry leaves a field unset.
    ''' </summary>
    Public Sub clearLaserficheFields()
        sLFReceptNum = ""
        sLFBegReceptNo = ""
        sLFEndReceptNo = ""
        ' Assigning Nothing to the date field sets it to the Date type's default value.
        dtLFRecDate = Nothing
        sLFRecDateTxt = ""
        sLFBook = ""
        sLFPage = ""
        sLFGrantors = ""
        sLFGrantees = ""
        sLFDocType = ""
        sLFPVSEQ = ""
        sLFComments = ""
        sLFPlatNo = ""
        sLFQuarterSec = ""
        sLFSection = ""
        sLFTownship = ""
        sLFRange = ""
        sLFSubDivisionOther = ""
        sLFSurveyor = ""
        sLFCompany = ""
        sLFSecU = ""
        sLFApplicationNumber = ""
        sLFIdNum = ""
        sLFYear = ""
        sLFAlpha = ""
        sLFType = ""
        sLFBegDate = ""
        sLFEndDate = ""
        sLFIndexName = ""
    End Sub

End Module
