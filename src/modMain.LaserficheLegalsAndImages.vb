' Converts Laserfiche legal descriptions and page images into the destination SQL database, and
' drives the conversion of Acclaim document rows. ProcessLaserficheLegal reads module-level sLF
' fields instead of the passed reader, splits the comma-separated section, township, range and
' quarter lists into parallel positions, and stores one validated legal per position.
' ProcessLaserficheImages reads the page rows for a document's TOC id, maps each store id to a
' hex-named TIFF path, and records and moves each single-frame image. ConvertAcclaimDocuments
' loads a doc-type map through loadInstrumentsFromDocTypeTable, counts the selected rows for
' progress, then hands each row to ProcessAcclaimDocumentRecords until the cancel box is checked.
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports System.Deployment.Application
Imports System.Data.Common

Partial Module modMain

    ' Laserfiche


    Public Sub ProcessLaserficheLegal(iDocID As Integer, dataReader As Object, sqlDestConnection As SqlConnection, cmdDest As SqlCommand, status As Status, logsList As List(Of ConversionLog))
        Dim iTocId As Integer
        Dim logEntry As ConversionLog
        iTocId = GetDataField(dataReader, lfTocIdField)

        ' The same log entry is passed to every parse and validator call, so each warning carries
        ' the legals section and the receipt number.
        logEntry = New ConversionLog
        logEntry.ConversionSection = ConversionSections.LFLegals.ToString
        logEntry.DocNumber = sLFReceptNum

        ' The body runs only when at least one of the six location fields has text; if all are
        ' empty, no legal is stored and nothing is logged.
        If (Not (String.IsNullOrEmpty(sLFQuarterSec) And String.IsNullOrEmpty(sLFSection) And String.IsNullOrEmpty(sLFTownship) And String.IsNullOrEmpty(sLFRange) And String.IsNullOrEmpty(sLFSubDivisionOther) And String.IsNullOrEmpty(sLFSecU))) Then

            Dim lot1 As String = "", unit1 As String = "", block1 As String = "", tract1 As String = "", subdiv As String = ""
            Dim lot As String = "", unit As String = "", block As String = "", tract As String = "", subdiv1 As String = ""
            Dim QtrSec As String = "", token As String = "", tokenValue As String = ""
            Dim QtrSection() As String = Nothing, sections() As String = Nothing, townships() As String = Nothing, ranges() As String = Nothing
            Dim legalNotes As String = "", rangeLot As String = ""
            Dim tokens() As String
            Dim section, township, range As String
            Dim arraySize As Integer

            Dim validator As LegalsValidator
            Dim legalRecord As Legal
            Dim index As Integer, docLegalSort As Integer
            Dim newRange As String
            Dim subdivNotes As String

            Try
                QtrSec = ""
                lot1 = ""
                unit1 = ""
                block1 = ""
                tract1 = ""
                subdiv = ""
                legalNotes = ""
                ' With semicolons, each trimmed token that contains a space is matched by a
                ' case-insensitive prefix, and only its first word is kept. For example, "Lot 5;
                ' Blk 3 Parcel" gives lot1 "5" and block1 "3". A later token of the same kind
                ' overwrites an earlier one.
                If Not String.IsNullOrEmpty(sLFSubDivisionOther) Then
                    token = "SubDivisionOther"
                    tokenValue = sLFSubDivisionOther
                    subdiv = sLFSubDivisionOther
                    tokens = Nothing
                    If sLFSubDivisionOther.Contains(";") Then
                        tokens = sLFSubDivisionOther.Split(CChar(";"))
                        For Each legalToken As String In tokens
                            legalToken = legalToken.Trim
                            If legalToken.Contains(" ") Then
                                If legalToken.ToLower.StartsWith("lot") Then
                                    lot1 = legalToken.Substring(legalToken.IndexOf(" ")).Trim
                                    If lot1.Contains(" ") Then
                                        lot1 = lot1.Substring(0, lot1.IndexOf(" "))
                                    End If
                                ElseIf legalToken.ToLower.StartsWith("unit") Then
                                    ' A fixed offset skips exactly the letters of "unit", so the
                                    ' text right after it is kept even when no space follows.
                                    unit1 = legalToken.Substring(4).Trim
                                    If unit1.Contains(" ") Then
                                        unit1 = unit1.Substring(0, unit1.IndexOf(" "))
                                    End If
                                ElseIf legalToken.ToLower.StartsWith("block") Or legalToken.ToLower.StartsWith("blk") Then
                                    If legalToken.ToLower.StartsWith("block") Then
                                        block1 = legalToken.Substring(5).Trim
                                    Else
                                        block1 = legalToken.Substring(3).Trim
                                    End If
                                    If block1.Contains(" ") Then
                                        block1 = block1.Substring(0, block1.IndexOf(" "))
                                    End If
                                ElseIf legalToken.ToLower.StartsWith("tract") Then
                                    tract1 = legalToken.Substring(legalToken.IndexOf(" ")).Trim
                                    If tract1.Contains(" ") Then
                                        tract1 = tract1.Substring(0, tract1.IndexOf(" "))
                                    End If
                                End If
                            End If
                        Next
                    Else
                        ' Without semicolons, the whole text goes to ParseLegal together with the
                        ' lot, block, tract and unit variables and the log.
                        ParseLegal(sLFSubDivisionOther, lot1, block1, tract1, unit1, logsList, logEntry)
                    End If
                End If

                ' arraySize is the length of the longest of the four comma lists, and at least 1.
                ' For example, section "1,2,3" with township "4S" gives 3.
                arraySize = 1
                If Not String.IsNullOrEmpty(sLFSection) Then
                    sections = sLFSection.Split(CChar(","))
                    If sections.Length > arraySize Then
                        arraySize = sections.Length
                    End If
                End If
                If Not String.IsNullOrEmpty(sLFTownship) Then
                    townships = sLFTownship.Split(CChar(","))
                    If townships.Length > arraySize Then
                        arraySize = townships.Length
                    End If
                End If
                If Not String.IsNullOrEmpty(sLFRange) Then
                    ranges = sLFRange.Split(CChar(","))
                    If ranges.Length > arraySize Then
                        arraySize = ranges.Length
                    End If
                End If
                If Not String.IsNullOrEmpty(sLFQuarterSec) Then
                    QtrSection = sLFQuarterSec.Split(CChar(","))
                    If QtrSection.Length > arraySize Then
                        arraySize = QtrSection.Length
                    End If
                End If

                ' A missing list becomes arraySize+1 Nothing elements, because ReDim takes an
                ' upper bound. A shorter list is padded with Nothing up to arraySize. Either way,
                ' indexes 0 to arraySize-1 are valid. For example, township "4S" with arraySize 3
                ' becomes {"4S", Nothing, Nothing}, so only the first legal gets a township.
                If sections Is Nothing Then
                    ReDim sections(arraySize)
                ElseIf sections.Length < arraySize Then
                    ReDim Preserve sections(arraySize - 1)
                End If

                If townships Is Nothing Then
                    ReDim townships(arraySize)
                ElseIf townships.Length < arraySize Then
                    ReDim Preserve townships(arraySize - 1)
                End If

                If ranges Is Nothing Then
                    ReDim ranges(arraySize)
                ElseIf ranges.Length < arraySize Then
                    ReDim Preserve ranges(arraySize - 1)
                End If

                If QtrSection Is Nothing Then
                    ReDim QtrSection(arraySize)
                ElseIf QtrSection.Length < arraySize Then
                    ReDim Preserve QtrSection(arraySize - 1)
                End If


                ' The south-of-line suffix is added once here and reused as the subdivision note
                ' for every position.
                subdivNotes = subdiv
                If Not String.IsNullOrEmpty(sLFSecU) Then
                    subdivNotes = subdivNotes & "-SOUTH OF UTE LINE"
                End If

                ' Lot, unit, block and tract are reset from the parsed subdivision values on each
                ' pass, and the note and range texts are emptied, so a lot or note taken from one
                ' position does not carry into the next position.
                For index = 0 To arraySize - 1
                    lot = lot1
                    unit = unit1
                    block = block1
                    tract = tract1
                    subdiv1 = subdiv
                    legalNotes = ""
                    rangeLot = ""
                    ' Fractions are shortened, and bare two-letter quarters get a "4". For
                    ' example, "NE1/4" becomes "NE4", "NE" becomes "NE4", "NWSE" becomes "NW4SE4",
                    ' and "N1/2" becomes "N2", which stays as it is because it ends in 2.
                    QtrSec = QtrSection(index)
                    If Not String.IsNullOrEmpty(QtrSec) Then
                        token = "QtrSec"
                        tokenValue = QtrSec
                        ' A VOID quarter is kept only as a note, so the legal is stored with an
                        ' empty quarter.
                        If QtrSec.ToUpper = "VOID" Then
                            legalNotes = QtrSec
                            QtrSec = ""
                        Else
                            QtrSec = QtrSec.Replace("1/4", "4")
                            QtrSec = QtrSec.Replace("1/2", "2")
                            QtrSec = QtrSec.Replace(";", "")
                            If QtrSec = "NE AND SE" Then QtrSec = "E2"
                            If QtrSec.ToLower.Contains("w2") Then QtrSec = "W2"
                            ' The last word of a lot text becomes the lot only when the
                            ' subdivision text gave none. Text with uppercase TRACT or LOT then
                            ' moves entirely into the notes. For example, "LOT 7" sets lot "7",
                            ' sets the notes to "LOT 7" and empties the quarter, so the length
                            ' checks below do not apply.
                            If QtrSec.ToLower.Contains("lot") And QtrSec.Contains(" ") Then
                                If String.IsNullOrEmpty(lot) Then
                                    lot = QtrSec.Substring(QtrSec.LastIndexOf(" ")).Trim
                                End If
                                If QtrSec.Contains("TRACT") Or QtrSec.Contains("LOT") Then
                                    legalNotes = QtrSec
                                    QtrSec = ""
                                End If
                            End If
                            If QtrSec.Length = 2 And Not QtrSec.EndsWith("2") Then
                                QtrSec = QtrSec & "4"
                            ElseIf QtrSec.Length = 4 Then
                                QtrSec = QtrSec.Substring(0, 2) & "4" & QtrSec.Substring(2, 2) & "4"
                            End If
                        End If
                    End If
                    ' A new validator for each position keeps values from one legal out of the
                    ' next.
                    validator = New LegalsValidator
                    section = sections(index)
                    township = townships(index)
                    range = ranges(index)
                    validator.setSection(section, logsList, logEntry)
                    validator.setTwp(township, logsList, logEntry)
                    ' The range is set only when this position has one, so padded Nothing entries
                    ' leave the range unset.
                    If Not String.IsNullOrEmpty(range) Then
                        token = "Range"
                        tokenValue = range

                        newRange = range

                        rangeLot = ""
                        ' Text from "(" onward, or from the first space, is split off as range lot
                        ' text, and the rest is cut to 7 characters. For example, "68W (LOT 2)"
                        ' gives range "68W" and rangeLot "(LOT 2)".
                        If newRange.Contains("(") Then
                            rangeLot = newRange.Substring(newRange.IndexOf("(")).Trim
                            newRange = newRange.Substring(0, newRange.IndexOf("(")).Trim
                        ElseIf newRange.Contains(" ") Then
                            rangeLot = newRange.Substring(newRange.IndexOf(" ")).Trim
                            newRange = newRange.Substring(0, newRange.IndexOf(" ")).Trim
                        End If

                        If newRange.Length > 7 Then
                            newRange = newRange.Substring(0, 7)
                            validator.setRange(newRange, logsList, logEntry)
                        Else
                            validator.setRange(newRange, logsList, logEntry)
                        End If
                    End If
                    validator.setCustom1(tract, logsList, logEntry)
                    validator.setCustom2(unit, logsList, logEntry)
                    validator.setLegal(QtrSec, logsList, logEntry)
                    validator.setLot(lot, logsList, logEntry)
                    validator.setBlock(block, logsList, logEntry)
                    validator.setDocID(iDocID)

                    ' Notes join the subdivision note, the quarter or VOID note, and the range lot
                    ' text with commas, skipping empty parts. For example, "ACME SUB", "LOT 7" and
                    ' "(LOT 2)" give "ACME SUB,LOT 7,(LOT 2)".
                    subdiv = subdivNotes
                    If String.IsNullOrEmpty(legalNotes) Then
                        legalNotes = rangeLot
                    ElseIf Not String.IsNullOrEmpty(rangeLot) Then
                        legalNotes = legalNotes & "," & rangeLot
                    End If

                    If Not String.IsNullOrEmpty(subdiv) Then
                        If Not String.IsNullOrEmpty(legalNotes) Then
                            validator.setNotes(subdiv & "," & legalNotes)
                        Else
                            validator.setNotes(subdiv)
                        End If
                    Else
                        validator.setNotes(legalNotes)
                    End If


                    ' The sort is queried again on every pass, so each new legal's order follows
                    ' whatever getLegalSort returns after the previous StoreLegal.
                    docLegalSort = getLegalSort(sqlDestConnection, iDocID)
                    validator.setLegalSort(docLegalSort + 1)

                    ' Validate builds the Legal from the values set above, and that record is
                    ' handed to the legals store.
                    legalRecord = validator.Validate
                    legals.StoreLegal(legalRecord)

                Next

            Catch ex As Exception
                ' token and tokenValue hold the field being parsed when the exception was raised.
                ConversionLogWriter.LogException(iDocID, sLFReceptNum, ConversionSections.LFLegals, _
                             "Exception occurred writing Laserfiche legal record while processing " & token & " Value: " & tokenValue, ex, EventType.Exception)
            End Try

        End If

    End Sub
    ''' <summary>
    ''' Copies each page image of one Laserfiche document into the destination. A failure on one
    ''' page is logged, and the loop moves on to the next page.
    ''' </summary>
    Public Sub ProcessLaserficheImages(iDocID As Integer, dataReader As Object, conSrc As Object, sqlDestConnection As SqlConnection,
                                       cmdDest As SqlCommand, status As Status, logsList As List(Of ConversionLog))
        Dim iTocId, volumeId As Integer
        Dim cmdSrc As Object
        Dim daSrc As Object
        Dim imageList As List(Of Image)
        Dim index As Integer
        Dim logEntry As ConversionLog
        Dim pageReader As OleDbDataReader
        Dim sSql, volume As String
        Dim validator As ImagesValidator
        Dim storeId As Integer
        Dim fileNumber As String
        Dim sImagePath As String
        Dim newFileName As String
        Dim recordDate As Date
        Dim deptId As Integer
        Dim deptName As String
        Dim relativePath As String
        Dim tiffImage As Image
        Dim frames As Integer
        Dim bmp As System.Drawing.Bitmap

        iTocId = GetDataField(dataReader, lfTocIdField)
        cmdSrc = New OleDbCommand

        cmdSrc.Connection = conSrc
        logEntry = New ConversionLog
        logEntry.DocID = iDocID
        logEntry.DocNumber = sLFReceptNum
        logEntry.ConversionSection = ConversionSections.AcclaimImages.ToString

        ' The volume id is looked up in volumeDictionary. An unknown id raises
        ' KeyNotFoundException here, outside any Try, so it reaches the caller before any page is
        ' read.
        volumeId = GetDataFieldAsInteger(dataReader, "vol_id", logsList, logEntry)
        volume = volumeDictionary(volumeId)

        daSrc = New OleDbDataAdapter
        cmdDest.Connection = sqlDestConnection
        ' Pages are read in pagenum order, so destination page numbers follow source order.
        sSql = "SELECT * FROM DOC WHERE tocId = " & iTocId & " ORDER by pagenum"
        cmdSrc.CommandText = sSql
        imageList = New List(Of Image)()
        index = 0

        pageReader = cmdSrc.executeReader()

        ' Cancel is checked before each page, so a cancel stops between pages and never partway
        ' through one.
        While pageReader.Read And Not frmMain.CheckBoxCancel.Checked

            validator = New ImagesValidator

            Try
                ' Numbering continues from pages already stored. For a document with none, the
                ' scalar concatenates to "" and Val gives 0, so the first page is 1.
                sSql = "SELECT max(pagenumber) FROM Images WHERE DocID = " & iDocID
                cmdDest.CommandText = sSql
                index = Val(cmdDest.ExecuteScalar & "")
                index = index + 1
                storeId = GetDataFieldAsInteger(pageReader, "storeid", logsList, logEntry)
                ' The store id becomes 8 uppercase hex digits, and the first three pairs form the
                ' subfolders. For example, 1000 gives "000003E8.tif" under volume\00\00\03\.
                fileNumber = Hex(storeId).PadLeft(8, "0") & ".tif"
                sImagePath = sImageLocation & volume & "\" & fileNumber.Substring(0, 2) & "\" & fileNumber.Substring(2, 2) & "\" & fileNumber.Substring(4, 2) & "\"
                If File.Exists(sImagePath & fileNumber) Then
                    ' The new name is the receipt number plus a four-digit page. For example, page
                    ' 3 gives "-0003.tif".
                    newFileName = sLFReceptNum & "-" & index.ToString.PadLeft(4, CChar("0")) & ".tif"
                    sSql = "SELECT DepartmentID FROM Documents WHERE DocID = " & iDocID
                    cmdDest.CommandText = sSql
                    deptId = Val(cmdDest.ExecuteScalar & "")
                    deptName = GetDeptName(sqlDestConnection, deptId)
                    recordDate = GetRecordDate(sqlDestConnection, iDocID)
                    ' The folder date is the document's stored recording date. In the format
                    ' string, "\\" is an escaped literal backslash, giving for example
                    ' "Recording\2014\Mar\05".
                    relativePath = deptName & "\" & Format(recordDate, "yyyy\\MMM\\dd")
                    validator.setDocID(iDocID)
                    validator.setPageNumber(index)
                    validator.setFileName(newFileName)
                    validator.setRelativePath(relativePath)

                    tiffImage = New Image
                    tiffImage = validator.Validate
                    If Not IsNothing(tiffImage) Then imageList.Add(tiffImage)

                    ' The bitmap is disposed right after its frames are counted, because
                    ' Bitmap.FromFile keeps the file locked until disposal and the file is moved
                    ' or copied next. A multi-page file throws, is logged below, and is not moved.
                    bmp = System.Drawing.Bitmap.FromFile(sImagePath & fileNumber)
                    frames = bmp.GetFrameCount(System.Drawing.Imaging.FrameDimension.Page)
                    bmp.Dispose()
                    If frames = 1 Then
                        SetAndMoveImages(tiffImage, sImagePath & fileNumber, sDestPath & relativePath, sqlDestConnection, copyMoveType)
                    Else
                        Throw New ApplicationException("Multi-Page Tiff File")
                    End If
                Else
                    ' A missing file is logged only when the missing-images box is checked.
                    ' Otherwise the page is skipped silently.
                    If frmMain.chkLogMissingImages.Checked Then

                        WriteConversionLog(iDocID, logEntry.DocNumber, "TocId: " & iTocId, "Page: " & index, "Missing image file", "Missing Image file: " & sImagePath & fileNumber,
                                       "File not found", ConversionSections.LFImages.ToString, EventType.File_Not_Found.ToString)
                    End If
                End If


            Catch ex As Exception
                ' The inner exception text, when present, is logged as detail next to the message.
                WriteConversionLog(iDocID, logEntry.DocNumber, "TocId: " & iTocId, "Page: " & index, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), "Exception occurred creating document record", ConversionSections.LFImages.ToString, EventType.Exception.ToString)
            End Try
        End While

        ' The command passed in by the caller is disposed here too, together with this method's
        ' own source command.
        pageReader.Close()
        cmdDest.Dispose()
        cmdSrc.Dispose()

    End Sub
    ''' <summary>
    ''' Streams the selected Acclaim document rows and sends each one to
    ''' ProcessAcclaimDocumentRecords, with a shared Status for progress and a shared log list.
    ''' </summary>
    Public Sub ConvertAcclaimDocuments(conSrc As Object, sqlDestConnection As SqlConnection)
        Dim cmdCount As Object
        Dim cmdSrc As Object
        Dim dt As New DataTable
        Dim daSrc As Object
        Dim cmdDest As New SqlCommand
        Dim instrumentTypes As Dictionary(Of Integer, String)
        Dim documentLogs As New List(Of ConversionLog)
        Dim logEntry As New ConversionLog
        Dim docReader As OleDbDataReader
        Dim tableName As String = String.Empty
        Dim sSql As String
        Dim docStatus As Status
        Dim recordCount As Integer = 0

        ' The doc-type map is built before any document is read, because every record call
        ' receives it.
        instrumentTypes = loadInstrumentsFromDocTypeTable(conSrc)
        cmdSrc = New OleDbCommand
        cmdCount = New OleDbCommand
        daSrc = New OleDbDataAdapter

        tableName = documentsTable
        cmdSrc.Connection = conSrc
        cmdCount.Connection = conSrc
        cmdDest.Connection = sqlDestConnection

        ' The bulk box selects a bounded RecordDate window, and otherwise an open-ended later
        ' window is used. Both exclude expunged and sealed rows and rows without an instrument
        ' number, and both order by date and then instrument number.
        If frmMain.chkBulkConversion.Checked Then
            sSql = "SELECT * FROM " & tableName & " WHERE RecordDate >= '09/24/2012' and RecordDate < '01/01/2016' And IsExpunged = 0 and IsSealed = 0 and instrumentNumber is not null ORDER BY RecordDate, instrumentnumber"
        Else
            sSql = "SELECT * FROM " & tableName & " WHERE RecordDate >= '01/01/2016' And IsExpunged = 0 and IsSealed = 0 and instrumentNumber is not null ORDER BY RecordDate, instrumentnumber"
        End If

        cmdSrc.CommandText = sSql

        ' The progress total comes from a COUNT(*) query that repeats the select's filter, so the
        ' two must be changed together. When not network-deployed and chkDataTable is checked, the
        ' full select is instead loaded into a DataTable with no timeout and its rows are counted.
        If ApplicationDeployment.IsNetworkDeployed Or Not frmMain.chkDataTable.Checked Then
            If frmMain.chkBulkConversion.Checked Then
                sSql = "SELECT COUNT(*) FROM " & tableName & " WHERE RecordDate >= '09/24/2012' and RecordDate < '01/01/2016' And IsExpunged = 0 and IsSealed = 0 and instrumentNumber is not null "
            Else
                sSql = "SELECT COUNT(*) FROM " & tableName & " WHERE RecordDate >= '01/01/2016' And IsExpunged = 0 and IsSealed = 0 and instrumentNumber is not null "
            End If

            cmdCount.CommandText = sSql
            recordCount = Val(cmdCount.ExecuteScalar & "")
        Else
            daSrc.SelectCommand = cmdSrc
            daSrc.SelectCommand.CommandTimeout = 0
            daSrc.Fill(dt)
            recordCount = dt.Rows.Count
        End If
        ' Status starts with the total, and each read row calls incrementCount before it is
        ' processed.
        docStatus = New Status(recordCount)

        ' The same select command now runs again as a reader, so in the DataTable branch the query
        ' is executed twice.
        docReader = cmdSrc.executeReader()

        ' Cancel is checked before each row, so a cancel ends the run between documents.
        While docReader.Read() And Not frmMain.CheckBoxCancel.Checked
            docStatus.incrementCount()
            ProcessAcclaimDocumentRecords(docReader, sqlDestConnection, cmdDest, docStatus, documentLogs, instrumentTypes)

        End While
        docReader.Close()
        cmdDest.Dispose()
        cmdSrc.Dispose()
        cmdCount.Dispose()


    End Sub
    ''' <summary>
    ''' Builds a map from DocTypeId to Abbreviation by reading every row of tblDocType.
    ''' </summary>
    Public Function loadInstrumentsFromDocTypeTable(conSrc As Object) As Dictionary(Of Integer, String)
        Dim instrumentTypes As New Dictionary(Of Integer, String)
        Dim cmdSrc As Object
        Dim sSql As String
        Dim docTypeReader As OleDbDataReader
        Dim instrumentType As String
        Dim cmdCount As Object
        Dim docStatus As Status
        Dim numberOfRecords As Integer
        Dim acclaimTable As String
        Dim instrumentName As String

        cmdSrc = New OleDbCommand
        cmdSrc.Connection = conSrc
        cmdCount = New OleDbCommand
        cmdCount.Connection = conSrc
        numberOfRecords = 0
        acclaimTable = "tblDocType"

        sSql = "SELECT * FROM " & acclaimTable
        cmdSrc.CommandText = sSql
        sSql = "SELECT COUNT(*) FROM " & acclaimTable
        cmdCount.CommandText = sSql
        ' The count is used only to size the Status progress total.
        numberOfRecords = Val(cmdCount.ExecuteScalar & "")

        docStatus = New Status(numberOfRecords)
        docTypeReader = cmdSrc.executeReader()

        instrumentType = ""
        instrumentName = ""
        ' If cancel is checked during loading, the loop stops early and the caller receives a
        ' partial map.
        While docTypeReader.Read() And Not frmMain.CheckBoxCancel.Checked
            docStatus.incrementCount()

            ' Fields are read through the reader's late-bound default member. The id is converted
            ' with CInt, so a non-numeric id throws, and a repeated id makes Dictionary.Add throw
            ' ArgumentException.
            instrumentType = docTypeReader!DocTypeId
            instrumentName = docTypeReader!Abbreviation

            instrumentTypes.Add(CInt(instrumentType), instrumentName)

        End While

        docTypeReader.Close()
        cmdSrc.Dispose()
        cmdCount.Dispose()

        Return instrumentTypes

    End Function
End Module
