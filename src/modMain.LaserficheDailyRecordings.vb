' Converts the Laserfiche daily recording entries under one fixed parent folder into destination
' documents and writes a summary log of what it did. ConvertLaserficheDailyRecordings reads every
' child entry in reception number, book and page order. It skips entries that have children of
' their own, and it loads each entry's property values into the module-level sLF fields.
' Consecutive entries that share a reception number, book and recording date are grouped as pages
' of one document. The page ids collect in docTocIdList and go to the image routine when the next
' document starts, or after the loop ends. Death, marriage license and military discharge entries
' go straight to ProcessLaserficheDailyDeathMarriageMilitaryDocuments, which creates each one only
' if its reception number is not already in the matching department.
Imports ConversionStorage.Domain

Partial Module modMain


    ' LF table reading & Fieldname  variables

    Public Sub ConvertLaserficheDailyRecordings(ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection)

        Dim rsProp As New DataTable
        Dim cmdDest As New SqlClient.SqlCommand
        Dim intCount As Integer
        ' Set to the tocid of each record folded into the grouping state, but nothing in this file
        ' reads it back.
        Dim prevTocId As Integer
        Dim rowCnt As Integer
        Dim cmdSrc As Object
        Dim ocmSrc As Object
        Dim ocmSrc2 As Object
        Dim oDSrc As Object
        ' Anomaly flags for the document being grouped. They are set while its pages are compared
        ' and cleared each time a new document starts.
        Dim foundMultipleDocs As Boolean
        Dim foundMultipleRecDates As Boolean
        Dim foundDifferentBooks As Boolean
        Dim foundDifferentDocTypes As Boolean
        Dim foundMultipleRecPages As Boolean
        Dim foundSkippedRecPages As Boolean
        Dim foundDifferentNames As Boolean
        Dim foundDifferentComments As Boolean

        ' The prev values describe the last record that went through the grouping branch, which is
        ' the document still being built. Death, marriage and military records never update them.
        Dim prevBook As String
        Dim prevReceptNo As String
        Dim prevRecDate As Date
        Dim prevDocType As String
        Dim prevComment As String
        Dim prevGrantors As String
        Dim prevGrantees As String
        Dim prevPage As String
        Dim prevPageInt As Integer
        Dim prevPSET As String
        Dim prevLFName As String

        ' The values of the record being read, copied from the shared sLF fields once the property
        ' rows are loaded.
        Dim thisBook As String
        Dim thisReceptNo As String
        Dim thisRecDate As Date
        Dim thisDocType As String
        Dim thisComment As String
        Dim thisGrantors As String
        Dim thisGrantees As String
        Dim thisPage As String
        Dim thisPageInt As Integer
        Dim thisPVSEQ As String
        Dim thisLFName As String

        'counter for documents that share the previous reception number
        Dim duplicateReceptCount As Integer
        ' Table name used to build the per-record child-count query.
        Dim lfToc As String

        'variables for logging titles
        Dim conversionLogObject As New ConversionStorage.Domain.ConversionLog
        Dim conversionLogsList As New List(Of ConversionStorage.Domain.ConversionLog)

        'variables to use for No Doc Number Daily Recording documents
        'so they are not skipped
        Dim noDocAssignedNumber As String
        ' Numbers the generated NI- reception numbers. It starts at 0, so the first record with no
        ' reception number becomes NI-1.
        Dim noDocCounter As Integer

        Dim lfDocId As Integer
        Dim sSql As String

        Dim previousPageCount As Integer
        ' The tocids of every page in the current document. The first page is added when the
        ' document is created, and each later matching page is added as it is read.
        Dim docTocIdList As List(Of Integer)
        Dim volName As String

        Dim rdrSrc As OleDb.OleDbDataReader
        Dim sThisID As String
        Dim intLFVolume As Integer
        Dim TocId As Integer

        lfToc = "TOC"
        rowCnt = 0
        intCount = 0

        ' The source commands and adapter are held as Object, so calls on them such as
        ' executeReader are late-bound. All three commands share the one source connection.
        cmdSrc = New OleDb.OleDbCommand
        ocmSrc = New OleDb.OleDbCommand
        ocmSrc2 = New OleDb.OleDbCommand
        oDSrc = New OleDb.OleDbDataAdapter

        cmdSrc.Connection = conSrc
        ocmSrc.Connection = conSrc
        ocmSrc2.Connection = conSrc
        cmdDest.Connection = sqlDestConnection

        ' Runs before any record is read, so it comes ahead of the doc type translation lookups in
        ' the loop.
        FillDocTypeTranslation()

        ' The list is module-level, so it is cleared here to make the closing log list only the
        ' parent entries found in this run.
        parentTocIdList.Clear()

        'get a count of the daily recordings parent 
        sSql = "SELECT COUNT(*) FROM TOC WHERE TOC.parentid = 9903108 "
        ocmSrc2.CommandText = sSql
        ' Appending an empty string makes the scalar text, and Val gives 0 if that text is not
        ' numeric. The count includes every child of the parent, so it can be larger than the
        ' number of rows the joined query below returns.
        rowCnt = Val(ocmSrc2.ExecuteScalar & "")

        ' The status counter is sized from the count above and advanced once per row read.
        Dim DailyRecordingsStatus As New Status(rowCnt)

        TocId = 0
        prevTocId = 0
        intLFVolume = 0
        lfDocId = 0

        sThisID = CStr(0)

        thisLFName = ""
        prevLFName = ""
        prevReceptNo = ""
        prevBook = ""
        prevPage = ""
        prevPageInt = 0
        prevDocType = ""
        prevRecDate = Nothing
        prevGrantors = ""
        prevGrantees = ""
        prevComment = ""
        prevPSET = ""

        thisReceptNo = ""
        thisBook = ""
        thisPage = ""
        thisPageInt = 0
        thisDocType = ""
        thisRecDate = Nothing
        thisGrantors = ""
        thisGrantees = ""
        thisComment = ""
        thisPVSEQ = ""

        ' These module-level counters feed the closing log. They are reset so the totals reflect
        ' only this run.
        intDailyNoDocType = 0
        intDailyNoDocNum = 0
        intNonClerkRecorderImagePath = 0
        intDuplicateRecptNumsSkipped = 0
        intGrantorMismatches = 0
        intGranteeMismatches = 0
        intDateMismatches = 0
        intDocTypeMismatches = 0
        intDailyRecDeaths = 0
        intDailyRecMilitary = 0
        intDailyRecMarrLicense = 0
        intDailyRecOther = 0
        intTotalAlreadyExistsRecptNumsSkipped = 0
        ' The per-type skip counts cover the whole run, like the total above.
        existingDocTypeDictionary.Clear()

        noDocCounter = 0

        noDocAssignedNumber = ""

        previousPageCount = 0

        docTocIdList = New List(Of Integer)

        volName = ""

        foundMultipleDocs = False
        foundMultipleRecDates = False
        foundDifferentBooks = False
        foundDifferentDocTypes = False
        foundMultipleRecPages = False
        foundSkippedRecPages = False
        foundDifferentNames = False
        foundDifferentComments = False

        ' Suffix counter for documents that reuse a reception number because their book or
        ' recording date changed. It is reset to 0 when a new number appears.
        duplicateReceptCount = 0

        'get the daily recording records with their reception number, book and page values
        sSql = "SELECT TOC.[tocid],TOC.[name],TOC.[modified],TOC.[created],TOC.[vol_id],TOC.[pset_id],TOC.[pagecount], " & _
        " PVRN.str_val ReceptNo, PVBK.str_val Book, PVPG.str_val Page " & _
        "  FROM TOC  " & _
        "  LEFT JOIN PROPVAL PVRN on TOC.tocid = PVRN.tocid  " & _
        "  LEFT JOIN PROPVAL PVBK on TOC.tocid = PVBK.tocid  " & _
        "  LEFT JOIN PROPVAL PVPG on TOC.tocid = PVPG.tocid" & _
        " WHERE(TOC.parentid = 9903108) and PVRN.prop_id = 712  and PVBK.prop_id = 718 and PVPG.prop_id = 724" & _
        " ORDER BY ReceptNo, RIGHT('00000'+ISNULL(PVBK.str_val,''),5), RIGHT('00000'+ISNULL(PVPG.str_val,''),5), TOC.[tocid] "
        ' The prop_id filters in WHERE mean an entry lacking any of the three property rows is not
        ' returned. Book and page are left-padded to five characters so text sorts like numbers:
        ' book 12 becomes 00012 and sorts before 100 (00100). Values longer than five characters
        ' keep only their last five. Rows with equal values fall back to tocid order, so the pages
        ' of one document arrive together.
        cmdSrc.CommandText = sSql
        'Now read the records
        rdrSrc = cmdSrc.executeReader

        ' And does not short-circuit, so Read runs even after cancel is checked. Leaving the loop
        ' on cancel still lets the closing image call process whatever document was being built.
        While rdrSrc.Read And Not frmMain.CheckBoxCancel.Checked
            'increment the Import Status counter
            DailyRecordingsStatus.incrementCount()
            ' Each pass handles one TOC row. Only entries with no children get converted.
            TocId = GlobalMethods.GetDataField(rdrSrc, lfTocIdField)

            'if the record  is a parent then there are no images to process
            'test that the current Record from TOC.tocid does not equal to another TOC.parentid field.
            sSql = "SELECT COUNT(*) FROM " & lfToc & " WHERE parentID = " & TocId
            ocmSrc.CommandText = sSql
            ' A nonzero child count marks this entry as a folder. It is kept in parentTocIdList
            ' for the log instead of being converted.
            intCount = Val(ocmSrc.ExecuteScalar() & "")
            If intCount = 0 Then
                intLFVolume = GlobalMethods.GetDataField(rdrSrc, lfTocVolId)
                volName = ""
                Try
                    ' An unknown volume id makes the dictionary lookup throw, which is swallowed
                    ' and leaves volName empty.
                    volName = volumeDictionary(intLFVolume)
                Catch ex As Exception
                End Try

                sThisID = GlobalMethods.GetDataField(rdrSrc, lfTocNameField)

                'get the field values
                ProcessLaserfichePropValRecords(TocId, conSrc, sqlDestConnection, conversionLogsList)

                'TYPE - Record with reception #, no DocType, No Book, No Page

                If String.IsNullOrEmpty(sLFReceptNum) Then
                    ' here we loop through and create the NI- document number.

                    If Not String.IsNullOrEmpty(thisPVSEQ) And sLFPVSEQ.Equals(prevPSET) Then
                        ' At this point thisPVSEQ still holds the value from the previous record,
                        ' because it is reassigned further down. A record whose sequence value
                        ' matches the previous one inherits the previous reception number and, if
                        ' its own is empty, the previous doc type, so it joins that document.
                        sLFReceptNum = prevReceptNo
                        If String.IsNullOrEmpty(sLFDocType) Then
                            sLFDocType = prevDocType
                        End If
                    Else
                        ' Any other record with no reception number gets the next NI- number. For
                        ' example, the third such record becomes NI-3 and is counted in
                        ' intDailyNoDocNum.
                        noDocCounter += 1
                        sLFReceptNum = "NI-" & noDocCounter
                        intDailyNoDocNum = intDailyNoDocNum + 1
                    End If
                End If

                'update the logging counter & display
                DailyRecordingsStatus.UpdateStatus("LF Daily Recording record Doc#: " & sLFReceptNum, False)

                ' The this values are taken after the NI handling, so a generated or inherited
                ' reception number takes part in the grouping comparison.
                thisReceptNo = sLFReceptNum
                thisBook = sLFBook
                thisPage = sLFPage
                Try
                    ' Val reads leading digits and gives 0 when there are none. For example, "12A"
                    ' gives 12 and an empty page gives 0. The skipped-page check relies on this.
                    thisPageInt = Val(thisPage)
                Catch ex As Exception
                    thisPageInt = 0
                End Try

                ' An empty doc type becomes NI, so the translation lookup and later comparisons
                ' always have a non-empty code.
                If String.IsNullOrEmpty(sLFDocType) Then
                    sLFDocType = "NI"
                    intDailyNoDocType = intDailyNoDocType + 1
                End If
                Dim sNewDocType As String = ""
                Try
                    ' The translated code replaces the original only when the dictionary holds a
                    ' non-empty value for it. A mapping to an empty string leaves the original
                    ' code in place.
                    If docTranslationDictionary.ContainsKey(sLFDocType) Then
                        sNewDocType = docTranslationDictionary(sLFDocType)
                        If Not String.IsNullOrEmpty(sNewDocType) Then
                            sLFDocType = sNewDocType
                        End If
                    End If
                Catch ex As Exception

                End Try
                thisDocType = sLFDocType

                thisRecDate = dtLFRecDate

                thisGrantors = sLFGrantors

                thisGrantees = sLFGrantees

                thisComment = sLFComments

                thisPVSEQ = sLFPVSEQ

                ' Special types are checked after translation. They skip the grouping state
                ' entirely, so the document being built stays open across them.
                If (sLFDocType = "DC") Or (sLFDocType = "ML") Or (sLFDocType = "MDS") Then
                    ProcessLaserficheDailyDeathMarriageMilitaryDocuments(rdrSrc, conSrc, sqlDestConnection, _
                                                                         cmdDest, DailyRecordingsStatus, conversionLogsList)
                Else
                    'check for a new document by reception number, book or recording date
                    If (prevReceptNo <> thisReceptNo) Or (prevBook <> thisBook) Or (prevRecDate <> thisRecDate) Then
                        'if not the first record, see if this new document or new page
                        If Not prevReceptNo = "" Then
                            ' test if the prevReceptNo  is equal to the thisReceptNo
                            If thisReceptNo.Equals(prevReceptNo) Then

                                ' The reception number is unchanged, so this new document was
                                ' started by a different book or recording date. The flags raised
                                ' here are logged under the previous document's header below.
                                foundMultipleDocs = True
                                ' testing if the PREV book equals the currbook from the LF record
                                If prevBook <> thisBook Then
                                    foundDifferentBooks = True
                                End If
                                If prevRecDate <> thisRecDate Then
                                    foundMultipleRecDates = True
                                    intDateMismatches += 1
                                End If
                                If prevDocType <> thisDocType Then
                                    foundDifferentDocTypes = True
                                    intDocTypeMismatches += 1
                                End If
                            End If
                            'test if the prev receptno is not an empty and if the prev doctype is not an empty

                            If (Not String.IsNullOrEmpty(prevReceptNo)) And (Not String.IsNullOrEmpty(prevDocType)) Then
                                'put the current status back to the LF field list so import sees it correctly
                                sLFReceptNum = prevReceptNo
                                ' The image routine and the log take none of these values as
                                ' arguments. The shared fields are set back to the previous
                                ' document before its pages are flushed, and before they are
                                ' overwritten for the new one.
                                sLFBook = prevBook
                                sLFPage = prevPage
                                sLFDocType = prevDocType
                                dtLFRecDate = prevRecDate
                                sLFGrantors = prevGrantors
                                sLFGrantees = prevGrantees
                                sLFComments = prevComment
                                sLFPVSEQ = prevPSET
                                'process the previous images in this section
                                If (sLFDocType <> "DC") And (sLFDocType <> "ML") And (sLFDocType <> "MDS") Then
                                    ' Sends the collected page ids of the finished document to the
                                    ' image routine. This must happen before docTocIdList is
                                    ' cleared below.
                                    ProcessLaserficheDailyRecordingImages(prevDocId, docTocIdList, _
                                                                          conSrc, sqlDestConnection, _
                                                                          cmdDest, DailyRecordingsStatus, conversionLogsList)
                                End If

                                'write data to the daily recordings log
                                If foundMultipleRecPages Or foundMultipleDocs Or foundMultipleRecDates Or foundDifferentBooks Or foundSkippedRecPages Or foundDifferentDocTypes Then

                                    ' Only the first six flags can trigger an entry. Name and
                                    ' comment differences are added to the text only when one of
                                    ' those six is also set.
                                    frmMain.WriteDailyRecLogEntry("     Reception #: " & prevReceptNo & " Book: " & prevBook & "/" & prevPage & " Last Laserfiche Name: " & prevLFName)
                                    Dim sEntry As String = ""

                                    If foundMultipleDocs Then
                                        sEntry = "Created Multiple Docs"
                                    End If

                                    If foundMultipleRecDates Then
                                        If sEntry = "" Then
                                            sEntry = "Had Multiple RecDates"
                                        Else
                                            sEntry = sEntry & ",Had Multiple RecDates"
                                        End If
                                    End If

                                    If foundDifferentBooks Then
                                        If sEntry = "" Then
                                            sEntry = "Had Different Books"
                                        Else
                                            sEntry = sEntry & ",Had Different Books"
                                        End If
                                    End If

                                    If foundDifferentDocTypes Then
                                        If sEntry = "" Then
                                            sEntry = "Had Different Doc Types"
                                        Else
                                            sEntry = sEntry & ",Had Different Doc Types"
                                        End If
                                    End If

                                    If foundMultipleRecPages Then
                                        If sEntry = "" Then
                                            sEntry = "Had duplicate pages"
                                        Else
                                            sEntry = sEntry & ",Had duplicate pages"
                                        End If
                                    End If

                                    If foundSkippedRecPages Then
                                        If sEntry = "" Then
                                            sEntry = "Had Skipped Pages"
                                        Else
                                            sEntry = sEntry & ",Had Skipped Pages"
                                        End If
                                    End If

                                    If foundDifferentNames Then
                                        If sEntry = "" Then
                                            sEntry = "Had Different Names"
                                        Else
                                            sEntry = sEntry & ",Had Different Names"
                                        End If
                                    End If

                                    If foundDifferentComments Then
                                        If sEntry = "" Then
                                            sEntry = "Had Different Comments"
                                        Else
                                            sEntry = sEntry & ",Had Different Comments"
                                        End If
                                    End If

                                    ' The flagged conditions are joined with commas on one
                                    ' indented line, followed by a blank separator line.
                                    frmMain.WriteDailyRecLogEntry("          " & sEntry)
                                    frmMain.WriteDailyRecLogEntry("")
                                End If
                            End If  ' end of testing on the if (Not String.IsNullOrEmpty(prevReceptNo)) And (Not String.IsNullOrEmpty(prevDocType))

                        End If 'if not the first record, see if this new document or new page 

                        'clear found variables for new document
                        foundMultipleDocs = False
                        ' The flags and page list now start fresh for the document beginning with
                        ' this record.
                        foundMultipleRecDates = False
                        foundDifferentBooks = False
                        foundMultipleRecPages = False
                        foundSkippedRecPages = False
                        foundDifferentDocTypes = False
                        foundDifferentNames = False
                        foundDifferentComments = False

                        docTocIdList.Clear()

                        'reset the page count
                        previousPageCount = 0

                        If thisReceptNo.Equals(prevReceptNo) Then 'same reception number, add a suffix to keep it unique
                            ' The number is repeated, so a suffix keeps it unique. With reception
                            ' 1234, a book change gives 1234-1 and a later date change gives
                            ' 1234-2. prevReceptNo keeps the bare number, so the count continues.
                            duplicateReceptCount += 1
                            sLFReceptNum = prevReceptNo & "-" & duplicateReceptCount
                        Else
                            'put the current status back to the LF field list so import sees it correctly
                            sLFReceptNum = thisReceptNo
                            duplicateReceptCount = 0
                        End If

                        ' The shared fields now hold this record's values, because the document
                        ' routine below also receives none of them as arguments.
                        sLFBook = thisBook
                        sLFPage = thisPage
                        sLFDocType = thisDocType
                        dtLFRecDate = thisRecDate
                        sLFGrantors = thisGrantors
                        sLFGrantees = thisGrantees
                        sLFComments = thisComment
                        sLFPVSEQ = thisPVSEQ

                        ' Creates the new document from this first page. Its images are processed
                        ' later, once the whole document has been grouped.
                        ProcessLaserficheDailyRecordingsDocuments(rdrSrc, conSrc, sqlDestConnection, _
                                                                  cmdDest, DailyRecordingsStatus, conversionLogsList)
                        ' Counted once for each document started in this branch. The log reports
                        ' it as OtherDocs Created.
                        intDailyRecOther = intDailyRecOther + 1

                        ' The first page's tocid starts the list for the new document.
                        docTocIdList.Add(TocId)
                    Else 'look for special checks
                        'laserfiche has duplicate page numbers or skipped pages
                        If thisPage = prevPage Then
                            ' The reception number, book and date all match, so this record is
                            ' another page of the same document. Equal page text marks a duplicate
                            ' page.
                            foundMultipleRecPages = True
                        Else
                            ' Pages are compared with the page just before them. Previous page 3
                            ' followed by page 5 gives 5 > 4, so a skipped page is flagged.
                            If thisPageInt > ((prevPageInt + 1)) Then
                                foundSkippedRecPages = True
                            End If
                        End If

                        If (thisGrantors <> prevGrantors) And (Not String.IsNullOrEmpty(prevGrantors)) Then
                            foundDifferentNames = True
                            ' The current record's grantors are replaced with the previous ones,
                            ' so the document keeps the first non-empty grantors it saw. Each
                            ' differing page adds one to the mismatch count.
                            thisGrantors = prevGrantors
                            intGrantorMismatches = intGrantorMismatches + 1
                        End If


                        If (thisGrantees <> prevGrantees) And (Not String.IsNullOrEmpty(prevGrantees)) Then
                            foundDifferentNames = True
                            thisGrantees = prevGrantees
                            intGranteeMismatches = intGranteeMismatches + 1
                        End If

                        ' Comments follow the same rule as names, but no mismatch counter is kept
                        ' for them.
                        If (thisComment <> prevComment) And (Not String.IsNullOrEmpty(prevComment)) Then
                            foundDifferentComments = True
                            thisComment = prevComment
                        End If

                        ' Later pages are only added to the page list. Their images are handled
                        ' with the rest of the document when it is finished.
                        docTocIdList.Add(TocId)

                    End If

                    ' The current record becomes the comparison baseline for the next one,
                    ' including any grantor, grantee or comment values replaced above.
                    prevReceptNo = thisReceptNo
                    prevBook = thisBook
                    prevPage = thisPage
                    Try
                        ' The page number is parsed again here so the next record's skipped-page
                        ' check has a numeric baseline.
                        prevPageInt = Val(prevPage)
                    Catch ex As Exception
                        prevPageInt = 0
                    End Try
                    prevDocType = thisDocType
                    prevRecDate = thisRecDate
                    prevGrantors = thisGrantors
                    prevGrantees = thisGrantees
                    prevComment = thisComment
                    prevPSET = thisPVSEQ
                    prevLFName = sThisID
                    prevTocId = TocId

                End If 'documentname Daily Recording 
                ' The log streams are flushed after every converted entry, so the log on disk
                ' stays current if the run stops part way through.
                GlobalMethods.mDailyRecLogFileFileStream.Flush()
                GlobalMethods.mDailyRecExistingLogFileFileStream.Flush()
            Else
                'keep a list of the parent records in the TOC table, as sometimes they have images and data
                parentTocIdList.Add(TocId)
            End If 'is this the parent document
        End While

        'Now get the last documents images added if not other rules

        If (prevDocType <> "DC") And (prevDocType <> "ML") And (prevDocType <> "MDS") Then
            ' The last grouped document has no following record to trigger its image pass, so it
            ' is flushed here. prevDocType is empty when no grouped record was seen, and that case
            ' also makes this call.
            ProcessLaserficheDailyRecordingImages(prevDocId, docTocIdList, _
                                                  conSrc, sqlDestConnection, _
                                                  cmdDest, DailyRecordingsStatus, conversionLogsList)
        End If

        ' close the DataReader as we are done reading it.
        rdrSrc.Close()

        ' Folder entries were never converted. Their tocids are listed on one comma-separated
        ' line.
        If parentTocIdList.Count > 0 Then 'if there are any skipped parent records log them
            frmMain.WriteDailyRecLogEntry("Daily Recordings records with Children Classes " & String.Join(", ", parentTocIdList))
        End If

        'close open commands
        cmdDest.Dispose() 'destination database.

        ' The reader is closed before these commands are disposed.
        cmdSrc.Dispose()
        ocmSrc.Dispose()
        ocmSrc2.Dispose()

        frmMain.WriteDailyRecLogEntry("")
        ' The rest of the log is a run summary built from the module-level counters reset at the
        ' start.
        frmMain.WriteDailyRecLogEntry("Daily Recordings with no Reception Number : " & intDailyNoDocNum)
        frmMain.WriteDailyRecLogEntry("Daily Recordings with no DocType          : " & intDailyNoDocType)

        If intNonClerkRecorderImagePath > 0 Then
            frmMain.WriteDailyRecLogEntry("Daily Recordings not recording image path : " & intNonClerkRecorderImagePath)
        End If

        frmMain.WriteDailyRecLogEntry("")
        frmMain.WriteDailyRecLogEntry("Daily Recordings")
        frmMain.WriteDailyRecLogEntry("Special Checks")


        ' The mismatch counts come from the grouping checks. Each differing page or repeated
        ' reception number adds one.
        frmMain.WriteDailyRecLogEntry("     Grantor Mismatches  : " & intGrantorMismatches)
        frmMain.WriteDailyRecLogEntry("     Grantee Mismatches  : " & intGranteeMismatches)
        frmMain.WriteDailyRecLogEntry("     Date Mismatches     : " & intDateMismatches)
        frmMain.WriteDailyRecLogEntry("     Doc Type Mismatches : " & intDocTypeMismatches)
        frmMain.WriteDailyRecLogEntry("")
        frmMain.WriteDailyRecLogEntry("Daily Recordings Created")
        frmMain.WriteDailyRecLogEntry("     Deaths Created    : " & intDailyRecDeaths)
        frmMain.WriteDailyRecLogEntry("     Marriages Created : " & intDailyRecMarrLicense)
        frmMain.WriteDailyRecLogEntry("     Military Created  : " & intDailyRecMilitary)
        frmMain.WriteDailyRecLogEntry("     OtherDocs Created : " & intDailyRecOther)

        frmMain.WriteDailyRecLogEntry("")
        frmMain.WriteDailyRecLogEntry("Daily Recordings Skipped")
        ' Lists the per-type counts of special documents skipped because they already existed,
        ' followed by their total.
        For Each existingKvp As KeyValuePair(Of String, Integer) In existingDocTypeDictionary
            frmMain.WriteDailyRecLogEntry("             " & existingKvp.Key.PadRight(15) & ": " & existingKvp.Value)
        Next
        ' The total counts every special record skipped as existing, so it equals the sum of the
        ' lines above.
        frmMain.WriteDailyRecLogEntry("     Total Existing --  : " & intTotalAlreadyExistsRecptNumsSkipped)
        frmMain.WriteDailyRecLogEntry("")

    End Sub

    Public Sub ProcessLaserficheDailyDeathMarriageMilitaryDocuments(ByVal dataReader As Object, ByVal conSrc As Object, _
                                                                ByVal sqlDestConnection As SqlClient.SqlConnection, _
                                                                ByVal cmdDest As SqlClient.SqlCommand, _
                                                                ByVal status As Status, _
                                                                ByVal logsList As List(Of ConversionLog))
        ' Routes one death, marriage license or military discharge record to its own creator, and
        ' skips it if its reception number already exists in the matching department.
        Dim docDept As Integer
        Dim existingDocId As Integer
        Dim existsCount As Integer

        ' Department 1 is used when the code matches none of the three types. The caller only
        ' sends DC, ML or MDS, so one of the lookups always replaces it.
        docDept = 1

        If sLFDocType = "DC" Then
            docDept = GlobalMethods.GetDepartmentID(sqlDestConnection, DEATH_DEPT_NAME)
        ElseIf sLFDocType = "ML" Then
            docDept = GlobalMethods.GetDepartmentID(sqlDestConnection, MARRIAGE_LICENSE_DEPT_NAME)
        ElseIf sLFDocType = "MDS" Then
            docDept = GlobalMethods.GetDepartmentID(sqlDestConnection, MILITARY_DISCH_DEPT_NAME)

        End If

        ' A result of 0 means no document with this reception number exists in that department
        ' yet.
        existingDocId = GlobalMethods.GetDocID(sqlDestConnection, sLFReceptNum, docDept)
        ' Each created document is counted by type, and these counts feed the Created section of
        ' the summary log.
        If existingDocId = 0 Then
            If sLFDocType = "DC" Then
                ProcessLaserficheDeathDocuments(dataReader, conSrc, sqlDestConnection, cmdDest, status, logsList)
                intDailyRecDeaths += 1
            ElseIf sLFDocType = "ML" Then
                ProcessLaserficheMarriageLicenseDocuments(dataReader, conSrc, sqlDestConnection, cmdDest, status, logsList)
                intDailyRecMarrLicense += 1
            ElseIf sLFDocType = "MDS" Then
                ProcessLaserficheMilitaryDischargeDocuments(dataReader, conSrc, sqlDestConnection, cmdDest, status, logsList)
                intDailyRecMilitary += 1
            End If
        Else
            ' An existing document is not created again. It adds one to the run total and one to
            ' its doc type's entry.
            intTotalAlreadyExistsRecptNumsSkipped += 1

            existsCount = 1
            ' The count is rebuilt by removing the old entry and adding the new one. A second
            ' skipped DC record, for example, leaves DC mapped to 2.
            If existingDocTypeDictionary.ContainsKey(sLFDocType) Then
                existsCount = existingDocTypeDictionary(sLFDocType) + 1
                existingDocTypeDictionary.Remove(sLFDocType)
            End If
            existingDocTypeDictionary.Add(sLFDocType, existsCount)

        End If
    End Sub 'ProcessLaserficheDailyDeathMarriageMilitaryDocuments

End Module
