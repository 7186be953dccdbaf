' Converts one marriage-application record from an Acclaim source reader into the destination
' database and returns the new document ID, or 0 when nothing was inserted. Each field is read
' from the reader into a DocumentsValidator, which builds the document. A receipt may then be
' stored, then the document is inserted, and then its conversion key, instrument link, event log
' and fee rows are stored. Conversion log entries gathered in the caller's logsList are stamped
' with the resulting ID, stored and cleared before the function returns. Only records whose type
' ID is a key in instMap are converted.
Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController

Partial Module modMain

#Region "Acclaim Related Functions"

    ''' <summary>
    ''' Returns 0 for an unmapped document type, an insert that writes no rows, or any exception,
    ''' because nDocID is only assigned after InsertDocRecord reports rows written.
    ''' </summary>
    Function ProcessAcclaimMarriageApplications(dataReader As Object, sLicenseNum As String, sqlDestConnection As SqlClient.SqlConnection,
        status As Status, logsList As List(Of Domain.ConversionLog), instMap As Dictionary(Of Integer, String)) As Integer

        ' Both the return value and the DocID written onto every gathered log entry, so those
        ' entries carry 0 whenever no document was inserted.
        Dim nDocID As Integer = 0
        Dim sBook As String

        Dim blnSecured As Boolean
        Dim sVolume As String
        Dim sPage As String

        ' Carries the document number set below, so helper calls and both WriteConversionLog calls
        ' report against the same document.
        Dim conversionLog As New Domain.ConversionLog() With {.ConversionSection = ConversionSections.AcclaimMarriageLic.ToString()}

        ' This first value is replaced inside the mapped-instrument branch, and only that branch
        ' uses nDepartmentID.
        Dim nDepartmentID As Integer = GetDepartmentID(sqlDestConnection, MARRIAGE_APP_DEPT_NAME)

        Dim docValidator As New DocumentsValidator()

        Dim sDocTypeCode As String = String.Empty
        Dim sInstrument As String = String.Empty
        Dim nInstID As Integer = 0

        Try
            Dim nDocLinkKeyID As Integer = GetDataFieldAsInteger(dataReader, sDocLinkKeyField, logsList, conversionLog)
            Dim sDocNumber As String = sLicenseNum
            conversionLog.DocNumber = sDocNumber

            ' The log keeps the raw license number set above, while the validator and the status
            ' message get the cleaned one.
            sDocNumber = Cleaner.cleanText(sDocNumber, logsList, conversionLog)
            docValidator.setDocNumber(sDocNumber)
            status.UpdateStatus("Processing Acclaim doc " & sDocNumber, False)

            ' The integer type ID is held in a String and converted back for the Integer-keyed
            ' instMap lookup; for example, type ID 7 is looked up as key 7 and, if found, replaced
            ' by its mapped instrument code.
            sInstrument = GetDataFieldAsInteger(dataReader, docTypeIdField, logsList, conversionLog)

            ' An unmapped type ID skips every conversion step and goes to the Unexpected Doc Type
            ' log below.
            If instMap.ContainsKey(sInstrument) Then

                sInstrument = instMap.Item(sInstrument)
                docValidator.setInstrumentCode(sqlDestConnection, sInstrument, logsList, conversionLog)

                nInstID = GetInstID(sqlDestConnection, sInstrument)

                ' Whatever the instrument lookup returns, the next line sets the department to 3,
                ' so the validator, conversion key and fee rows all use department 3.
                nDepartmentID = GetDepartmentIDFromInstrument(sqlDestConnection, nInstID)
                If Not nDepartmentID = 3 Then nDepartmentID = 3

                docValidator.setDepartmentID(nDepartmentID)

                Dim recordDateTime As DateTime = GetDataFieldAsDateTime(dataReader, recordDateField, logsList, conversionLog, "")
                docValidator.setRecordingDateTime(recordDateTime, DEFAULT_DATE, logsList, conversionLog)

                docValidator.setDocumentDate(GetDataFieldAsDate(dataReader, documentDateField, logsList, conversionLog, ""), logsList, conversionLog)

                docValidator.setReturnTo(GetDataField(dataReader, returnToField), logsList, conversionLog)
                docValidator.setReturnAdd1(GetDataField(dataReader, returnAdd1Field), logsList, conversionLog)
                docValidator.setReturnAdd2(GetDataField(dataReader, returnAdd2Field), logsList, conversionLog)
                docValidator.setReturnCity(GetDataField(dataReader, returnCityField), logsList, conversionLog)
                docValidator.setReturnState(GetDataField(dataReader, returnStateField), logsList, conversionLog)
                docValidator.setReturnZip(GetDataField(dataReader, returnZipField), logsList, conversionLog)

                docValidator.setPages(GetDataFieldAsInteger(dataReader, pagesField, logsList, conversionLog), logsList, conversionLog)
                docValidator.setFilingFee(GetDataFieldAsDecimal(dataReader, feeField, logsList, conversionLog), logsList, conversionLog)

                docValidator.setConsideration(GetDataFieldAsDecimal(dataReader, considerationField, logsList, conversionLog), logsList, conversionLog)
                docValidator.setCreateDateTime(GetDataFieldAsDateTime(dataReader, createDateTimeField, logsList, conversionLog), logsList, conversionLog)
                docValidator.setLastModDateTime(GetDataFieldAsDateTime(dataReader, modifiedDateTimeField, logsList, conversionLog), logsList, conversionLog)


                blnSecured = False

                ' Book, page and volume are read as raw text; an empty or null value counts as
                ' absent in the test below.
                sBook = GetDataField(dataReader, docBookField)
                sPage = GetDataField(dataReader, docPageField)
                sVolume = GetDataField(dataReader, docVolField)

                ' The test passes when at least one of the three has text, but StartsWith is then
                ' called on all three, so a Nothing value among them throws and the Catch handles
                ' it.
                If Not String.IsNullOrEmpty(sBook) Or Not String.IsNullOrEmpty(sVolume) Or Not String.IsNullOrEmpty(sPage) Then

                    'The source HAS Book, Page, and/or Volume data
                    If sBook.StartsWith("0") Or sVolume.StartsWith("0") Or sPage.StartsWith("0") Then

                        ' Builds a comma-separated list of the fields with leading zeros. For
                        ' example, Book "012", Volume "7" and Page "05" give "Book,Page have(has)
                        ' leading zeroes...". The exception is caught below, so the document is
                        ' not inserted and 0 is returned.
                        Dim bookVolPageToFix As String = ""
                        Dim bookVolPageDelimiter As String = ""

                        If sBook.StartsWith("0") Then
                            bookVolPageToFix = "Book"
                            bookVolPageDelimiter = ","
                        End If

                        If sVolume.StartsWith("0") Then
                            ' The delimiter is set only after a name has been written, so the list
                            ' never starts with a comma.
                            bookVolPageToFix = bookVolPageToFix & bookVolPageDelimiter & "Volume"
                            bookVolPageDelimiter = ","
                        End If

                        If sPage.StartsWith("0") Then
                            bookVolPageToFix = bookVolPageToFix & bookVolPageDelimiter & "Page"
                        End If

                        bookVolPageToFix = bookVolPageToFix & " have(has) leading zeroes and Change Order is needed to correct this."

                        Throw New GlobalMethods.DataFormatException(bookVolPageToFix)

                    End If

                    If blnSecured Then

                        If Not String.IsNullOrEmpty(sVolume) Or Not String.IsNullOrEmpty(sPage) Then
                            ' If we have a volume or a page then fill these fields

                            docValidator.setBook(sBook, logsList, conversionLog)
                            docValidator.setPage(sPage, logsList, conversionLog)

                            docValidator.setVolume(sVolume, logsList, conversionLog)

                        End If

                    Else
                        'This code implies we have no volume

                        docValidator.setBook(sBook, logsList, conversionLog)
                        docValidator.setPage(sPage, logsList, conversionLog)

                    End If

                End If

                docValidator.setNotes(GetDataField(dataReader, docNotesField), logsList, conversionLog)
                docValidator.setNotes(GetDataField(dataReader, docNote1Field), logsList, conversionLog)
                docValidator.setReleasedBy(GetDataField(dataReader, releasedByField), logsList, conversionLog)

                ' Builds the Domain.Document from everything set above; its Paid value decides
                ' whether the receipt and fee steps run.
                Dim myDocument As Domain.Document = docValidator.Validate(logsList)

                'RECEIPT
                Dim decFilingFee As Decimal = myDocument.Paid
                Dim receiptID As Integer = 0
                Dim receiptNumber As String = String.Empty
                ' A zero or negative fee leaves receiptID at 0 and skips both the receipt and the
                ' fee rows.
                If decFilingFee > 0 Then

                    ' The receipt number comes from the current receipt count. With 41 receipts
                    ' stored, num is 42 and the number is "CO000042". PadLeft never truncates, so
                    ' counts past six digits give longer numbers.
                    Dim num As Integer = (GetReceiptCount(sqlDestConnection) + 1)
                    receiptNumber = "CO" & num.ToString.PadLeft(6, "0"c)
                    Dim oReceipt As Domain.Receipt = New Domain.Receipt() With {.ReceiptNumber = receiptNumber, .ReceiptDateTime = myDocument.RecordDateTime, .CreateDateTime = Now, .Amount = decFilingFee}
                    DataController.receipt.StoreReceipt(oReceipt)
                    ' The new receipt's ID is read back right after storing it and is set on the
                    ' document before insertion, so the document row references it.
                    receiptID = GetNewRecordID(sqlDestConnection, "Receipts")

                    myDocument.ReceiptID = receiptID

                End If

                ' Only when the insert reports at least one row are the key, instrument, event and
                ' fee rows written; otherwise nDocID stays 0.
                If InsertDocRecord(sqlDestConnection, myDocument) > 0 Then

                    nDocID = GetNewRecordID(sqlDestConnection, "Documents")
                    ' Stores the new destination DocID together with the source link key and the
                    ' department.
                    Dim oConversionKey As Domain.ConversionKey = New Domain.ConversionKey With {.DocID = nDocID, .DocumentID = nDocLinkKeyID.ToString, .Department = nDepartmentID.ToString, .AttachmentID = String.Empty}
                    DataController.ConversionKeyProvider.StoreConversionKey(oConversionKey)

                    'DOCUMENT INSTRUMENT
                    Dim oDocInst As Domain.DocumentInstrument = docValidator.ValidateDocInstrument(nDocID)
                    DataController.DocumentInstruments.StoreDocumentInstrument(oDocInst)

                    GlobalMethods.InsertEventLogs(sqlDestConnection, nDocID, conversionLog.DocNumber, EventType.Insert_Record, 0)

                    ' Fee rows reuse the receiptID stored earlier and the instrument ID of the
                    ' document instrument just stored.
                    If decFilingFee > 0 Then GlobalMethods.InsertFees(sqlDestConnection, receiptID, nDocID, oDocInst.InstrumentId, nDepartmentID, decFilingFee)
                End If
            Else

                ' At this point sInstrument still holds the unmapped type ID as text, and
                ' sDocTypeCode is an empty string.
                WriteConversionLog(0, conversionLog.DocNumber, sDocTypeCode, sInstrument, "Unexpected Doc Type", "Unexpected Doc Type, Document Not Converted",
                    "Unexpected Doc Type, Document Not Converted", ConversionSections.AcclaimDocuments.ToString, EventType.Unexpected_DocType.ToString)
            End If

            ' Entries are stamped with nDocID, stored, and then cleared, so a later call that
            ' receives the same list does not store them again.
            If logsList.Any Then
                For Each item As Domain.ConversionLog In logsList
                    item.DocID = nDocID
                Next
                DataController.ConversionLogProvider.StoreConversionLogs(logsList)
                logsList.Clear()
            End If
        Catch ex As Exception
            ' Any failure in the steps above ends up here. The exception is logged against the
            ' document number, the entries gathered so far are stamped, stored and cleared as
            ' above, and the function still returns nDocID.
            WriteConversionLog(0, conversionLog.DocNumber, sDocTypeCode, sInstrument, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString),
                "Exception occurred creating document record", ConversionSections.AcclaimDocuments.ToString, EventType.Exception.ToString)
            If logsList.Any Then
                For Each item As Domain.ConversionLog In logsList
                    item.DocID = nDocID
                Next
                DataController.ConversionLogProvider.StoreConversionLogs(logsList)
                logsList.Clear()
            End If
        End Try

        Return nDocID

    End Function

#End Region

End Module
