' Converts one source document row, read through dataReader, into a destination document record.
' Fields are read with the GetDataField helpers and fed into a DocumentsValidator, whose Validate
' result is inserted into the Documents table. If the paid amount is positive, a receipt is stored
' first, and a fee row is added once the document exists. A conversion key, a document instrument
' and an insert event are then stored. The caller's logsList collects every log raised for the
' row; it is stamped with the new document ID, saved and cleared whether the row succeeds or
' throws.
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController
Imports DocuProSecUtil

Partial Module modMain

    ''' <summary>
    ''' instMap maps source document type IDs to destination instrument codes; a row whose type is
    ''' not a key is logged as an unexpected type and not inserted.
    ''' </summary>
    Public Sub ProcessAcclaimDocumentRecords(ByVal dataReader As Object, ByVal sqlDestConnection As SqlConnection, ByVal cmdDest As SqlCommand, ByVal status As Status, ByVal logsList As List(Of ConversionLog), ByVal instMap As Dictionary(Of Integer, String))
        Dim docId As Integer
        Dim validator As New DocumentsValidator()
        Dim validatedDoc As Document, instID As Integer, sDocNumber As String, instNum As Integer, isManual As Boolean
        ' Starts as "Unknown" so any log written before the number is read still carries a
        ' document number.
        Dim log As New ConversionLog() With {.DocNumber = "Unknown", .ConversionSection = ConversionSections.AcclaimDocuments.ToString}
        Dim sBaseInst As String = String.Empty, sInstCodeFromDoc As String = String.Empty
        instNum = 0
        isManual = False
        Try
            ' Stored later as the conversion key's DocumentID, linking the new record back to its
            ' source row.
            instID = GetDataFieldAsInteger(dataReader, sDocLinkKeyField, logsList, log) 'This is actually the document ID on the Acclaim side

            sDocNumber = "Unknown"
            ' With no number field configured, the document stays "Unknown" and the validator
            ' never gets a number.
            If Not String.IsNullOrEmpty(sDocNumberField) Then
                sDocNumber = GetDataField(dataReader, sDocNumberField)
                If (String.IsNullOrEmpty(sDocNumber)) Then
                    sDocNumber = GetDataField(dataReader, sBackupDocNumberField)
                End If
                If String.IsNullOrEmpty(sDocNumber) Then
                    sDocNumber = "Unknown"
                End If
                ' The log keeps the raw number, while the validator gets the cleaned one.
                log.DocNumber = sDocNumber
                sDocNumber = Cleaner.cleanText(sDocNumber, logsList, log)
                validator.setDocNumber(sDocNumber)
            End If
            status.UpdateStatus("Processing Acclaim doc " + sDocNumber, False)
            ' A space causes a throw, so the row goes to the Catch block below and is logged as an
            ' exception with this message instead of being inserted.
            If (sDocNumber.Contains(" ")) Then
                Throw New DataFormatException("Document Number has spaces in it so we know we need to fix them")
            End If

            sInstCodeFromDoc = GetDataFieldAsInteger(dataReader, docTypeIdField, logsList, log)

            ' The type ID read above is looked up in instMap and then replaced by the mapped
            ' instrument code.
            If (instMap.ContainsKey(sInstCodeFromDoc)) Then

                sInstCodeFromDoc = instMap(sInstCodeFromDoc)

                validator.setInstrumentCode(sqlDestConnection, sInstCodeFromDoc, logsList, log)

                instNum = GetInstID(sqlDestConnection, sInstCodeFromDoc)
                If sInstCodeFromDoc.Equals("ML") Then
                    isManual = True
                End If
                Dim deptId As Integer = GetDepartmentIDFromInstrument(sqlDestConnection, instNum)
                ' A department ID of 0 means the instrument has no department. The fallback order
                ' is the department chosen on the main form, then DOCUMENT_DEFAULT_DEPT_NAME, then
                ' the ID 1 set first.
                If deptId = 0 Then
                    deptId = 1 'Default to "Recorder"
                    Dim sSelectedDeptIDFromDropDown As String = frmMain.cboDepartments.Text
                    If Not String.IsNullOrEmpty(sSelectedDeptIDFromDropDown) Then
                        deptId = GetDepartmentID(sqlDestConnection, sSelectedDeptIDFromDropDown)     'Get the ID for the dept name selected on the Main screen.
                    ElseIf Not String.IsNullOrEmpty(DOCUMENT_DEFAULT_DEPT_NAME) Then
                        deptId = GetDepartmentID(sqlDestConnection, DOCUMENT_DEFAULT_DEPT_NAME)     'Get the ID for the Real Estate Dept
                    End If
                End If
                validator.setDepartmentID(deptId)

                ' DEFAULT_DATE is passed as the fallback recording date.
                validator.setRecordingDateTime(GetDataFieldAsDateTime(dataReader, recordDateField, logsList, log, ""),
                                               DEFAULT_DATE, logsList, log)
                validator.setDocumentDate(GetDataFieldAsDate(dataReader, documentDateField, logsList, log, ""),
                                                             logsList, log)
                validator.setReturnTo(GetDataField(dataReader, returnToField), logsList, log)
                validator.setReturnAdd1(GetDataField(dataReader, returnAdd1Field), logsList, log)
                validator.setReturnAdd2(GetDataField(dataReader, returnAdd2Field), logsList, log)
                validator.setReturnCity(GetDataField(dataReader, returnCityField), logsList, log)
                validator.setReturnState(GetDataField(dataReader, returnStateField), logsList, log)
                validator.setReturnZip(GetDataField(dataReader, returnZipField), logsList, log)
                validator.setPages(GetDataFieldAsInteger(dataReader, pagesField, logsList, log), logsList, log)
                validator.setFilingFee(GetDataFieldAsDecimal(dataReader, feeField, logsList, log), logsList, log)
                validator.setConsideration(GetDataFieldAsDecimal(dataReader, considerationField, logsList, log), logsList, log)
                validator.setCreateDateTime(
                    GetDataFieldAsDateTime(dataReader, createDateTimeField, logsList, log), logsList, log)
                validator.setLastModDateTime(
                    GetDataFieldAsDateTime(dataReader, modifiedDateTimeField, logsList, log), logsList, log)

                Dim bookAsString As String
                Dim volumeAsString As String
                Dim pageAsString As String
                Dim isIdx As Boolean = False
                bookAsString = GetDataField(dataReader, docBookField)
                pageAsString = GetDataField(dataReader, docPageField)
                volumeAsString = GetDataField(dataReader, docVolField)
                ' Book, volume and page are checked only when at least one of them is non-empty.
                If (Not String.IsNullOrEmpty(bookAsString) Or Not String.IsNullOrEmpty(volumeAsString) Or Not String.IsNullOrEmpty(pageAsString)) Then
                    ' A leading zero in any of the three values rejects the whole row.
                    If (bookAsString.StartsWith("0") Or volumeAsString.StartsWith("0") Or pageAsString.StartsWith("0")) Then
                        Dim badDataErrorMessage As String = ""
                        Dim sAppendMessage As String = ""
                        ' The message names each offending field, joined by commas. For example,
                        ' book "012" and page "07" give "Book,Page have(has) leading zeroes...".
                        If (bookAsString.StartsWith("0")) Then
                            badDataErrorMessage = "Book"
                            sAppendMessage = ","
                        End If
                        If (volumeAsString.StartsWith("0")) Then
                            badDataErrorMessage += sAppendMessage + "Volume"
                            sAppendMessage = ","
                        End If
                        If (pageAsString.StartsWith("0")) Then
                            badDataErrorMessage += sAppendMessage + "Page"
                        End If
                        badDataErrorMessage += " have(has) leading zeroes and Change Order is needed to correct this."
                        Throw New DataFormatException(badDataErrorMessage)
                    End If
                    If (isIdx) Then
                        If (Not String.IsNullOrEmpty(volumeAsString) Or Not String.IsNullOrEmpty(pageAsString)) Then
                            validator.setBook(bookAsString, logsList, log)
                            validator.setPage(pageAsString, logsList, log)
                            validator.setVolume(volumeAsString, logsList, log)
                        End If
                    Else
                        validator.setBook(bookAsString, logsList, log)
                        validator.setPage(pageAsString, logsList, log)
                    End If
                End If
                ' Both note fields are passed in turn; how the second combines with the first is
                ' left to the validator.
                validator.setNotes(GetDataField(dataReader, docNotesField), logsList, log)
                validator.setNotes(GetDataField(dataReader, docNote1Field), logsList, log)
                validator.setReleasedBy(GetDataField(dataReader, releasedByField), logsList, log)

                ' After Validate, the document's Paid value decides whether a receipt and fee are
                ' created.
                validatedDoc = validator.Validate(logsList)
                Dim amount As Decimal = validatedDoc.Paid
                Dim receiptId As Integer = 0, receiptNumber As String = String.Empty
                If amount > 0 Then
                    ' The receipt number is the current receipt count plus one, padded to six
                    ' digits. For example, a count of 41 gives "CO000042".
                    Dim thisReceiptNumber As Integer = GetReceiptCount(sqlDestConnection) + 1
                    receiptNumber = "CO" & thisReceiptNumber.ToString().PadLeft(6, "0")

                    Dim newReceipt As New Domain.Receipt() With {.ReceiptNumber = receiptNumber, .ReceiptDateTime = validatedDoc.RecordDateTime, .CreateDateTime = Now, .Amount = amount}
                    ' The receipt must be stored before GetNewRecordID reads its ID, because that
                    ' ID is set on the document before the insert.
                    DataController.receipt.StoreReceipt(newReceipt)

                    receiptId = GetNewRecordID(sqlDestConnection, "Receipts")
                    validatedDoc.ReceiptID = receiptId

                End If

                ' Every later step needs the new document ID, so it runs only when the insert
                ' reports at least one affected row.
                If (InsertDocRecord(sqlDestConnection, validatedDoc)) > 0 Then

                    docId = GetNewRecordID(sqlDestConnection, "Documents")

                    ' The key ties the destination document ID to the source ID and the department
                    ' used.
                    Dim conversionKey = New Domain.ConversionKey() With {.DocID = docId, .DocumentID = instID.ToString(), .Department = deptId.ToString(), .AttachmentID = String.Empty}
                    DataController.ConversionKeyProvider.StoreConversionKey(conversionKey)

                    ' The instrument record can only be built now, because it needs the document
                    ' ID just read.
                    Dim docInstrument = validator.ValidateDocInstrument(docId)
                    DataController.DocumentInstruments.StoreDocumentInstrument(docInstrument)

                    'Document Events
                    InsertEventLogs(sqlDestConnection, docId, log.DocNumber, EventType.Insert_Record, 0)

                    ' The fee row reuses the receipt ID and amount from above, so it exists only
                    ' when a receipt was created.
                    If amount > 0 Then
                        'Record an additional fee record for the filing fee.
                        InsertFees(sqlDestConnection, receiptId, docId, docInstrument.InstrumentId, deptId, amount)
                    End If
                End If
            Else
                ' Logged directly rather than through logsList, so these rows are not stamped with
                ' a document ID.
                WriteConversionLog(Nothing, log.DocNumber, sBaseInst, sInstCodeFromDoc, "Unexpected Doc Type", "Unexpected Doc Type, Document Not Converted", "Unexpected Doc Type, Document Not Converted", ConversionSections.AcclaimDocuments.ToString(), EventType.Unexpected_DocType.ToString())
            End If

            ' docId is still 0 here when no document was inserted, so the logs are stored against
            ' 0.
            If logsList.Any() Then
                For Each logItem In logsList
                    logItem.DocID = docId
                Next
                DataController.ConversionLogProvider.StoreConversionLogs(logsList)
                ' The list is cleared after saving so the next row does not store these entries
                ' again.
                logsList.Clear()

            End If

        Catch ex As Exception

            ' Any failure, including the data-format throws above, is logged with the inner
            ' exception text as detail.
            WriteConversionLog(0, log.DocNumber, sBaseInst, sInstCodeFromDoc, ex.Message,
                               If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()),
                               "Exception occurred creating document record", ConversionSections.AcclaimDocuments.ToString(),
                               EventType.Exception.ToString())
            ' docId holds the inserted document's ID if the failure came after the insert, and 0
            ' otherwise.
            For Each logItem In logsList
                logItem.DocID = docId
            Next
            DataController.ConversionLogProvider.StoreConversionLogs(logsList)
            logsList.Clear()
        End Try
    End Sub

End Module
