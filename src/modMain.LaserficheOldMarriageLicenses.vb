' Converts one Laserfiche table-of-contents row of old marriage licenses into one or more
' destination documents. Module-level fields hold the row's comma-separated reception numbers,
' recording dates, grantors and grantees. These lists are split and padded to the grantor count,
' so slot i of each list describes one license. For each slot, the reception number is normalized
' and checked for a duplicate in the marriage-license department; if it is new, a
' DocumentsValidator is filled from the slot and the shared row data, then validated and inserted.
' An inserted document then gets its instrument, event log, parties and images, and entries
' collected in logsList are stored and cleared after every slot and in the failure path.
Imports System.Data.SqlClient
Imports DocuPro.Utils
Imports ConversionReview
Imports ConversionStorage

Partial Module modMain

#Region "Constants"

#End Region

#Region "Fields"

#End Region

#Region "Process Laserfiche"


    ''' <summary>
    ''' Reads the module-level sLF* fields for the current row and may overwrite sLFReceptNum,
    ''' sLFRecDateTxt, sLFGrantors and sLFGrantees. logsList is shared with the caller and is
    ''' emptied here whenever its entries are stored.
    ''' </summary>
    Public Sub ProcessLaserficheOldMarriageLicenseDocuments(dataReader As Object, _
                                                       conSrc As Object, _
                                                       sqlDestConnection As SqlConnection, _
                                                       cmdDest As SqlCommand, _
                                                       objStatus As Status, _
                                                       logsList As List(Of Domain.ConversionLog))
        ' Stays 0 until GetDocID runs. It then holds an existing duplicate's ID, a non-positive
        ' lookup result, or the new record's ID, and it is the ID that stored log entries receive.
        Dim currentDocumentID As Integer
        Dim objConversionLog As New Domain.ConversionLog
        ' Until the loop starts, DocNumber is the raw, possibly comma-separated reception string,
        ' so mismatch and doc-type entries logged before the loop carry that whole string.
        objConversionLog.DocNumber = sLFReceptNum
        objConversionLog.ConversionSection = GlobalMethods.ConversionSections.LFOldMarriageLics.ToString
        'we will add this object only if modification is made to the doc inside of this procudure
        Dim instrumentName As String
        instrumentName = sLFMarriageLicenseInstrumentName
        Dim docTypeVal As String
        docTypeVal = sLFDocType
        Dim tocId As Integer

        ' tocId is read once and only appears in error message text.
        tocId = GlobalMethods.GetDataField(dataReader, lfTocIdField)
        Try

            ' Only one trailing comma is removed, so "1/2/1980,3/4/1981," yields two dates rather
            ' than an empty third slot; a doubled trailing comma still leaves one empty entry.
            If sLFRecDateTxt.EndsWith(",") Then
                sLFRecDateTxt = sLFRecDateTxt.Substring(0, sLFRecDateTxt.Length - 1)
            End If
            Dim recDatesSplit As String() = sLFRecDateTxt.Split(","c)

            If sLFGrantors.EndsWith(",") Then
                sLFGrantors = sLFGrantors.Substring(0, sLFGrantors.Length - 1)
            End If
            'roles
            Dim grantorsSplit As String() = sLFGrantors.Split(","c)
            If sLFGrantees.EndsWith(",") Then
                sLFGrantees = sLFGrantees.Substring(0, sLFGrantees.Length - 1)
            End If
            Dim granteesSplit As String() = sLFGrantees.Split(","c)
            ' Reception numbers get no trailing-comma trim; an empty entry is later filled either
            ' by the suffix loop or by firstReceptNum.
            Dim receptNumSplit As String() = sLFReceptNum.Split(","c)
            Dim receptNum As String = "Unknown"

            Dim firstReceptNum As String = ""
            ' firstReceptNum is the first non-empty reception number from the scan. Loop 139 uses it for any
            ' slot that is still empty.
            If sLFReceptNum.Contains(",") Then
                receptNum = sLFReceptNum
                objConversionLog.DocNumber = receptNum
                ' The scan stops at the first entry that is not empty, and an entry of only spaces
                ' counts as non-empty. Example: ",,500,501" gives firstReceptNum "500".
                Dim j As Integer = 0
                Do While String.IsNullOrEmpty(firstReceptNum) And j < receptNumSplit.Length
                    firstReceptNum = receptNumSplit(j)
                    j += 1
                Loop
            Else
                receptNum = sLFReceptNum
                objConversionLog.DocNumber = receptNum
                ' With no comma, Split already returns a one-element array holding the whole
                ' string, so this assignment leaves the array unchanged.
                receptNumSplit.SetValue(receptNum, 0)
                firstReceptNum = receptNum
            End If
            ' Reached when every entry is empty, for example a reception string that is empty or
            ' made only of commas.
            If String.IsNullOrEmpty(firstReceptNum) Then
                firstReceptNum = "Unknown"
            End If

            ' The shorter list is padded with Nothing entries, which the loop treats as empty
            ' names, so a license can be inserted with a blank grantor or grantee.
            If Not (grantorsSplit.Length = granteesSplit.Length) Then
                logsList.Add(ConversionLogWriter.CreateLogEntry(objConversionLog, "Mismatch between grantors/grantees on Old Marriage Liecense", Nothing, "Grantors: " & sLFGrantors, "Grantees: " & sLFGrantees, GlobalMethods.EventType.Old_Marriage_License_Name_Mismatch))
                If grantorsSplit.Length < granteesSplit.Length Then
                    Array.Resize(grantorsSplit, granteesSplit.Length)
                End If
                If grantorsSplit.Length > granteesSplit.Length Then
                    Array.Resize(granteesSplit, grantorsSplit.Length)
                End If
            End If

            'Create empty grantor names for additional receipt numbers if more than one grantor and grantee and one receipt number
            '02/12/2014
            If Not (receptNumSplit.Length = grantorsSplit.Length) Then
                ' Grantors now decide how many documents are made. With only one reception number
                ' (cntr = 1), every slot is rewritten as that number followed by the character at
                ' the slot's position in LETTERS; otherwise only empty slots get a suffix.
                ' Example: reception "7001" with grantors "A,B,C" gives "7001" & LETTERS(0),
                ' "7001" & LETTERS(1) and "7001" & LETTERS(2). A longer reception list is
                ' truncated by the resize, and a slot index past the end of LETTERS makes
                ' Substring throw into the outer Catch.
                Dim cntr As Integer = receptNumSplit.Length
                Dim orig_RcptNum As String = receptNumSplit(0)
                Array.Resize(receptNumSplit, grantorsSplit.Length)
                Dim j As Integer
                For j = 0 To grantorsSplit.Length - 1
                    If String.IsNullOrEmpty(receptNumSplit(j)) Or cntr = 1 Then
                        receptNumSplit.SetValue(orig_RcptNum & LETTERS.Substring(j, 1), j)
                    End If
                Next
            End If

            If Not (recDatesSplit.Length = grantorsSplit.Length) Then
                ' Missing dates become Nothing and fall back to dtLFRecDate in the loop; dates
                ' beyond the grantor count are dropped.
                Array.Resize(recDatesSplit, grantorsSplit.Length)
            End If
            ' Every document is converted with the marriage-license instrument code; a differing
            ' source type is logged as Unexpected_DocType and then replaced.
            If String.IsNullOrEmpty(docTypeVal) Then
                docTypeVal = sLFMarriageLicenseInstCode
            Else
                If Not (docTypeVal = sLFMarriageLicenseInstCode) Then
                    logsList.Add(ConversionLogWriter.CreateLogEntry(objConversionLog, "Unexpected Doc Type Processing Old Marriage Licenses", Nothing, sLFMarriageLicenseInstCode, docTypeVal, GlobalMethods.EventType.Unexpected_DocType))
                    docTypeVal = sLFMarriageLicenseInstCode
                End If
            End If
            Dim deptID As Integer = 1
            ' The initial 1 is always overwritten by the lookup; the resulting ID scopes both the
            ' duplicate check and each new document.
            deptID = GlobalMethods.GetDepartmentID(sqlDestConnection, MARRIAGE_LICENSE_DEPT_NAME)

            For i As Integer = 0 To grantorsSplit.Length - 1
                ' A fresh validator per slot keeps values from one license out of the next.
                Dim newDocumentsValidator As New DocumentsValidator

                ' Empty slots fall back to the first non-empty reception number from the row.
                receptNum = firstReceptNum
                If Not String.IsNullOrEmpty(receptNumSplit(i)) Then
                    receptNum = receptNumSplit(i).Trim
                End If
                ' Example: " 12 34 " is trimmed to "12 34", logged, and becomes "12_34" before
                ' cleaning.
                If receptNum.Contains(" ") Then
                    ConversionLogWriter.logErrorMessages("ReceptNo", GlobalMethods.EventType.Doc_Numbers_With_Spaces.ToString.Replace("_", " "), "Space in Reception Number: " & receptNum, "Reception Numbers can not contain spaces: " & tocId, receptNum, receptNum.Replace(" ", "_"), logsList, objConversionLog)
                    receptNum = receptNum.Replace(" ", "_")
                End If
                receptNum = Cleaner.cleanText(receptNum, logsList, objConversionLog)

                ' The module field is overwritten with each cleaned number, so after the loop it
                ' holds the last slot's number; the shared log object is relabeled for this slot.
                sLFReceptNum = receptNum
                objConversionLog.DocNumber = receptNum
                currentDocumentID = GlobalMethods.GetDocID(sqlDestConnection, receptNum, deptID)
                ' A duplicate is logged and skipped, and currentDocumentID keeps the existing
                ' document's ID, so this slot's log entries are stored against that document
                ' below.
                If currentDocumentID > 0 Then
                    ConversionLogWriter.logErrorMessages("ReceptNo", GlobalMethods.EventType.Duplicate_Doc_Numbers.ToString.Replace("_", " "), "Duplicate Reception Number: " & receptNum, "Reception Numbers must be unique within a department TocID: " & tocId & " not converted", receptNum, "", logsList, objConversionLog)
                Else
                    Dim grantorName As String = ""
                    Dim granteeName As String = ""
                    Dim sRecDate As String = ""
                    newDocumentsValidator.setDepartmentID(deptID)
                    ' Padded Nothing entries leave the name as "".
                    If Not String.IsNullOrEmpty(grantorsSplit(i)) Then
                        grantorName = grantorsSplit(i).Trim
                    End If
                    If (Not String.IsNullOrEmpty(granteesSplit(i))) Then
                        granteeName = granteesSplit(i).Trim
                    End If

                    newDocumentsValidator.setDocNumber(receptNum)
                    objStatus.UpdateStatus("Processing LF Old ML doc " & receptNum, False)

                    ' An empty or padded date slot uses dtLFRecDate without logging.
                    If Not String.IsNullOrEmpty(recDatesSplit(i)) Then
                        sRecDate = recDatesSplit(i).Trim
                        Try
                            ' One known malformed value with a five-digit year is corrected
                            ' literally before parsing, and "//" is collapsed, so "07//09/1985"
                            ' parses as "07/09/1985".
                            If sRecDate = "07/09/11985" Then
                                sRecDate = "07/09/1985"
                            End If
                            sRecDate = sRecDate.Replace("//", "/")
                            Dim recordingDateTime As Date? = GlobalMethods.ParseDate(sRecDate, _
                                                                             "Date", logsList, objConversionLog, "")
                            ' For a Date? the comparison with Nothing is true when ParseDate
                            ' returned no value, which takes the fallback branch and logs the
                            ' substituted date.
                            If Not recordingDateTime.Equals(Nothing) Then
                                newDocumentsValidator.setRecordingDateTime(CDate(recordingDateTime), _
                                                                           DEFAULT_DATE, logsList, objConversionLog)
                            Else
                                newDocumentsValidator.setRecordingDateTime(dtLFRecDate, _
                                                                           DEFAULT_DATE, logsList, objConversionLog)
                                ConversionLogWriter.logErrorMessages("Date", GlobalMethods.EventType.Invalid_Date.ToString.Replace("_", " "), "Invalid Date: " & sRecDate, "Invalid Date: " & sRecDate & " using " & dtLFRecDate, sRecDate, CStr(dtLFRecDate), logsList, objConversionLog)
                            End If

                        Catch ex As Exception
                            ' Any exception from parsing or from setRecordingDateTime falls back
                            ' to dtLFRecDate and logs the same Invalid_Date message as the
                            ' no-value branch.
                            newDocumentsValidator.setRecordingDateTime(dtLFRecDate, _
                                                                           DEFAULT_DATE, logsList, objConversionLog)
                            ConversionLogWriter.logErrorMessages("Date", GlobalMethods.EventType.Invalid_Date.ToString.Replace("_", " "), "Invalid Date: " & sRecDate, "Invalid Date: " & sRecDate & " using " & dtLFRecDate, sRecDate, CStr(dtLFRecDate), logsList, objConversionLog)
                        End Try
                    Else
                        newDocumentsValidator.setRecordingDateTime(dtLFRecDate, _
                                                                           DEFAULT_DATE, logsList, objConversionLog)
                    End If


                    ' Page count, creation time and modification time come from the same source
                    ' row, so every slot of one row receives identical values.
                    newDocumentsValidator.setPages(GlobalMethods.GetDataFieldAsInteger(dataReader, lfTocPageCountField, logsList, objConversionLog), logsList, objConversionLog)
                    newDocumentsValidator.setCreateDateTime(GlobalMethods.GetDataFieldAsDateTime(dataReader, lfTocCreateDateTimeField, logsList, objConversionLog), logsList, objConversionLog)
                    newDocumentsValidator.setLastModDateTime(GlobalMethods.GetDataFieldAsDateTime(dataReader, lfTocModifiedDateTimeField, logsList, objConversionLog), logsList, objConversionLog)
                    newDocumentsValidator.setInstrumentCode(sqlDestConnection, docTypeVal, logsList, objConversionLog)


                    '######## Book & Page ############
                    Dim bookVal As String = sLFBook
                    Dim pageVal As String = sLFPage
                    ' Book and page are only set when at least one is present. A leading zero on
                    ' either aborts the whole row through DataFormatException, so the remaining
                    ' slots are not converted.
                    If (Not String.IsNullOrEmpty(bookVal)) Or (Not String.IsNullOrEmpty(pageVal)) Then
                        If bookVal.StartsWith("0") Or pageVal.StartsWith("0") Then
                            Dim errorMessage As String = ""
                            Dim comma As String = ""
                            If bookVal.StartsWith("0") Then
                                errorMessage = "Book"
                                comma = ","
                            End If
                            If pageVal.StartsWith("0") Then
                                ' Example: book "012" with page "034" gives the prefix
                                ' "Book,Page", while only page "034" gives "Page".
                                errorMessage = errorMessage & comma & "Page"
                            End If
                            errorMessage = errorMessage & " have(has) leading zeroes and Change Order is needed to correct this."
                            Throw New GlobalMethods.DataFormatException(errorMessage)
                        Else
                            newDocumentsValidator.setBook(bookVal, logsList, objConversionLog)
                            newDocumentsValidator.setPage(pageVal, logsList, _
                                                         objConversionLog)
                        End If
                    End If

                    '******************************************************************

                    newDocumentsValidator.setNotes(sLFComments, logsList, objConversionLog)
                    ' Comments and application number are row-wide, so every slot's document
                    ' receives the same values.
                    newDocumentsValidator.setFileNumber(sLFApplicationNumber, logsList, objConversionLog)

                    Dim newDocument As Domain.Document
                    Dim isNewDocInserted As Boolean
                    newDocument = newDocumentsValidator.Validate(logsList)
                    ' A result above zero counts as inserted; otherwise currentDocumentID still
                    ' holds the GetDocID result and no instrument, parties or images are written.
                    isNewDocInserted = InsertDocRecord(sqlDestConnection, newDocument) > 0
                    If isNewDocInserted Then
                        ' The new ID is fetched after the insert so that the instrument, event
                        ' log, parties and images can reference it.
                        currentDocumentID = GlobalMethods.GetNewRecordID(sqlDestConnection, "Documents")
                        Dim docInstrument As Domain.DocumentInstrument = newDocumentsValidator.ValidateDocInstrument(currentDocumentID)
                        DataController.DocumentInstruments.StoreDocumentInstrument(docInstrument)
                        GlobalMethods.InsertEventLogs(sqlDestConnection, currentDocumentID, objConversionLog.DocNumber, GlobalMethods.EventType.Insert_Record, 0) 'log to eventlogs
                        ' Entries gathered during validation are flushed under the new ID before
                        ' parties and images add their own, which the flush after this If then
                        ' stores.
                        If logsList.Any() Then
                            For Each log As Domain.ConversionLog In logsList
                                log.DocID = currentDocumentID
                            Next
                            DataController.ConversionLogProvider.StoreConversionLogs(logsList)
                            logsList.Clear()
                        End If

                        ProcessLaserficheParties(currentDocumentID, grantorName, sqlDestConnection, PartiesValidator.PartyType.Grantor, logsList)
                        ProcessLaserficheParties(currentDocumentID, granteeName, sqlDestConnection, PartiesValidator.PartyType.Grantee, logsList)
                        ' The same dataReader and source connection are passed for every inserted
                        ' slot.
                        ProcessLaserficheImages(currentDocumentID, dataReader, conSrc, sqlDestConnection, cmdDest, objStatus, logsList)
                    End If
                End If

                ' Runs for duplicates, failed inserts and successful ones alike, so each slot's
                ' entries are stored before the next slot begins.
                If logsList.Any() Then
                    For Each log As Domain.ConversionLog In logsList
                        log.DocID = currentDocumentID
                    Next
                    DataController.ConversionLogProvider.StoreConversionLogs(logsList)
                    logsList.Clear()
                End If
            Next

        Catch ex As Exception
            ' Logs under id 0 with the last document number set. Entries already in logsList are
            ' then stored under the current slot's document and cleared.
            GlobalMethods.WriteConversionLog(0, _
                                             objConversionLog.DocNumber, _
                                             instrumentName, _
                                             docTypeVal, _
                                             ex.Message, _
                                             If(ex.InnerException Is Nothing, _
                                            String.Empty, _
                                            ex.InnerException.ToString), _
                                             "Exception occurred creating document record", _
                                             GlobalMethods.ConversionSections.LFOldMarriageLics.ToString, _
                                             GlobalMethods.EventType.Exception.ToString)
            ' If the failure happened before the first lookup, currentDocumentID is still 0.
            For Each log As Domain.ConversionLog In logsList
                log.DocID = currentDocumentID
            Next
            DataController.ConversionLogProvider.StoreConversionLogs(logsList)
            logsList.Clear()

        End Try
    End Sub

#End Region

End Module
