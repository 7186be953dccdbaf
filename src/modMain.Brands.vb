Imports System.Data.SqlClient
Imports ConversionStorage.Domain
Imports Microsoft.VisualBasic.FileIO

Partial Module modMain
#Region "Brands"
    ''' <summary>
    ''' Converts the current brand row into the destination database, either adding a new document
    ''' or updating the one already stored under the same doc number and department. Row values are
    ''' passed into a DocumentsValidator, and its Validate call yields the Document that is then
    ''' inserted or merged into the stored copy. A positive paid amount also creates a receipt on
    ''' insert, or updates receipt items and transactions on update. Brand details are then stored
    ''' as custom field values against the resulting docID. Any exception ends work on this record
    ''' and is written to the conversion log instead of being rethrown.
    ''' </summary>
    Public Sub ProcessMarksNBrands(ByVal dataReader As Object, ByVal sqlDestConnection As SqlConnection, ByVal status As Status, ByVal logsList As List(Of ConversionLog))

        ' A new validator is created on every call, so values set for an earlier record cannot
        ' carry into this one.
        Dim docValidator As New DocumentsValidator()
        Dim sValidatorAction As String = String.Empty
        Dim paidAmount As Decimal
        Dim departmentID As Integer
        Dim docID As Integer
        ' The same log object is passed to the cleaner and to most validator setters, so problems
        ' they record are tied to this record's doc number.
        Dim log As New ConversionLog()

        ' Until the doc number is read, failures are logged under "Unknown". The Catch uses
        ' log.DocNumber, so an error in the department lookup is reported that way.
        log.DocNumber = "Unknown"
        ' The shared log object is tagged with the AcclaimDocuments section, while the Catch block
        ' below writes its entry under the Brands section.
        log.ConversionSection = ConversionSections.AcclaimDocuments.ToString()

        Dim sInstrumentTypeName As String = String.Empty

        Dim instrumentID As Integer
        Dim codeID As Integer
        Dim reference As String = String.Empty
        Dim receiptReference As String
        Dim receiptID As Integer
        Dim cmd As SqlCommand
        Dim brandID As String
        Dim book As String
        Dim page As String
        Dim docNumber As String
        Dim volcert As String
        Dim bIsDuplicated As Boolean
        Dim dtDateTimeRecorded As DateTime
        Dim phone As String
        Dim validationTime As String
        Dim validationStartDate As Date
        'obtain action type

        'Inializing variables for User Defined Fields
        Dim customFieldGroupID As Integer
        Dim customFieldID As Integer
        Dim sNameCustomFieldValue As String
        Dim numberCustomFieldValue As CustomFieldValue
        Dim sNumberCustomFieldValue As String
        Dim LetterCustomFieldValue As CustomFieldValue
        Dim sLetterCustomFieldValue As String
        Dim characterCustomFieldValue As CustomFieldValue
        Dim sCharacterCustomFieldValue As String
        Dim ranchCustomFieldValue As CustomFieldValue
        Dim sRanchCustomFieldValue As String
        Dim transferredToCustomFieldValue As CustomFieldValue
        Dim sTransferredToCustomFieldValue As String
        Dim transferredFromCustomFieldValue As CustomFieldValue
        Dim sTransferredFromCustomFieldValue As String
        Dim sFileDateCustomFieldValue As String
        Dim dateValue As Date
        Dim fileDateCustomFieldValue As CustomFieldValue
        Dim sTransferDateCustomFieldValue As String
        Dim dateTransferCustomFieldValue As CustomFieldValue
        Dim dateValue1 As Date
        Dim animalTypeCustomFieldValue As CustomFieldValue
        Dim sAnimalTypeCustomFieldValue As String
        Dim animalSexCustomFieldValue As CustomFieldValue
        Dim sAnimalSexCustomFieldValue As String
        Dim earMarkCustomFieldValue As CustomFieldValue
        Dim sEarMarkCustomFieldValue As String
        Dim side1CustomFieldValue As CustomFieldValue
        Dim sSide1CustomFieldValue As String
        Dim side2CustomFieldValue As CustomFieldValue
        Dim sSide2CustomFieldValue As String
        Dim location1CustomFieldValue As CustomFieldValue
        Dim sLocation1CustomFieldValue As String
        Dim location2CustomFieldValue As CustomFieldValue
        Dim sLocation2CustomFieldValue As String

        ' The radio button on the main form picks the mode for the whole record. Any state other
        ' than the add option means update, and the string set here is compared again after
        ' validation.
        If frmMain.radAddDocs.Checked = True Then
            sValidatorAction = "Add Records"
        Else
            sValidatorAction = "Update Records"
        End If

        Try

            'get deparment ID from department name
            departmentID = GetDepartmentID(sqlDestConnection, BRAND_DEPT_NAME)
            ' The department ID is given to the validator first and reused later to find an
            ' existing document. Both the validated document and the update lookup are therefore
            ' scoped to the department named by BRAND_DEPT_NAME.
            docValidator.setDepartmentID(departmentID)

            'get doc number
            brandID = GetDataField(dataReader, brandsIdField)
            ' The raw doc number is put into log ahead of cleaning. The cleaned value is the one
            ' used by the validator, the status text and the update lookup.
            docNumber = GetDataField(dataReader, brandsDocNumField)
            log.DocNumber = docNumber
            docNumber = Cleaner.cleanText(docNumber, logsList, log)
            docValidator.setDocNumber(docNumber)
            status.UpdateStatus("Converting Brands Doc " + docNumber)

            ' The file date column supplies the recording date and time, with DEFAULT_DATE_TIME
            ' passed to the same setter. The same column is read again near the end as a custom
            ' field value.
            docValidator.setRecordingDateTime(GetDataFieldAsDateTime(dataReader, brandsFileDateField, logsList, log), DEFAULT_DATE_TIME, logsList, log)


            'get book number
            bIsDuplicated = False
            book = GetDataField(dataReader, brandsBookField)
            page = GetDataField(dataReader, brandsPageField)
            volcert = GetDataField(dataReader, brandsVolCertField)

            If bIsDuplicated = True Then

                If String.IsNullOrEmpty(volcert) = False Or String.IsNullOrEmpty(page) = False Then

                    docValidator.setBook(book, logsList, log)
                    docValidator.setPage(page, logsList, log)
                    docValidator.setVolume(volcert, logsList, log)
                End If
            Else
                docValidator.setBook(book, logsList, log)
                docValidator.setPage(page, logsList, log)

            End If

            ' The document date and the validation date are handed to the validator as Date?
            ' values, each read through the typed date helper.
            docValidator.setDocumentDate(GetDataFieldAsDate(dataReader, brandsDocumentDateField, logsList, log), logsList, log)
            docValidator.setValidatedDate(GetDataFieldAsDate(dataReader, brandsValidationDateField, logsList, log), logsList, log)


            ' The owner name from the source row becomes the validator's received-from value.
            docValidator.setReceivedFrom(GetDataField(dataReader, brandsOwnerNameField), logsList, log)

            ' The return date, return-to name and address parts are copied across with one setter
            ' per source column.
            docValidator.setDateReturned(GetDataFieldAsDate(dataReader, brandsReturnDateField, logsList, log), logsList, log)
            docValidator.setReturnTo(GetDataField(dataReader, brandsReturnToField), logsList, log)
            docValidator.setReturnAdd1(GetDataField(dataReader, brandsReturnAdd1Field), logsList, log)
            docValidator.setReturnAdd2(GetDataField(dataReader, brandsReturnAdd2Field), logsList, log)
            docValidator.setReturnCity(GetDataField(dataReader, brandsReturnCityField), logsList, log)
            docValidator.setReturnState(GetDataField(dataReader, brandsReturnStateField), logsList, log)
            docValidator.setReturnZip(GetDataField(dataReader, brandsReturnZipField), logsList, log)

            ' The page count and the filing fee use the typed integer and decimal reader helpers,
            ' which take logsList and log, unlike the plain GetDataField reads.
            docValidator.setPages(GetDataFieldAsInteger(dataReader, brandsPagesField, logsList, log), logsList, log)

            docValidator.setFilingFee(GetDataFieldAsDecimal(dataReader, brandsFeeField, logsList, log), logsList, log)
            ' The local named phone is reused as a buffer for the phone, email, agent name and
            ' comments columns. Each non-empty value is passed to setNotes with its own label, in
            ' that order; empty values add nothing.
            phone = GetDataField(dataReader, brandsPhoneField)
            If String.IsNullOrEmpty(phone) = False Then docValidator.setNotes("PHONE: " & phone, logsList, log)

            phone = GetDataField(dataReader, brandsEmailField)
            If String.IsNullOrEmpty(phone) = False Then docValidator.setNotes("Email: " & phone, logsList, log)

            phone = GetDataField(dataReader, brandsAgentNameField)
            If String.IsNullOrEmpty(phone) = False Then docValidator.setNotes("AGENT NAME: " & phone, logsList, log)

            phone = GetDataField(dataReader, brandsCommentsField)
            If String.IsNullOrEmpty(phone) = False Then docValidator.setNotes("COMMENTS: " & phone, logsList, log)

            ' The instrument type is resolved by name against the destination connection. It uses
            ' brandsInstrumentTypeName for every record, not a value from the row.
            docValidator.setInstrumentName(sqlDestConnection, brandsInstrumentTypeName, logsList, log)


            ' Validate must come after every setter, because it builds the Document from what was
            ' set. The same validator is used again for ValidateDocInstrument in both branches.
            Dim objDoc As ConversionStorage.Domain.Document = docValidator.Validate(logsList)

            ' paidAmount decides all receipt work below. Only a value above zero creates a receipt
            ' on insert, or updates receipt items and transactions on update.
            paidAmount = objDoc.Paid

            If sValidatorAction = "Update Records" Then

                status.UpdateStatus("Updating existing Brand doc " & docNumber)
                ' The existing document is found by the cleaned doc number within the brand
                ' department. A result of zero or less is treated as not found.
                docID = GetDocID(sqlDestConnection, docNumber, departmentID)

                If docID > 0 Then

                    ' The instrument ID is read before the document is updated, so that the stored
                    ' instrument row can be loaded for merging afterwards.
                    instrumentID = GetDocInstrumentID(sqlDestConnection, docID)
                    ' The stored document is loaded in full and passed with objDoc to
                    ' UpdateExistingDocFields. The object saved is the one that call returns, not
                    ' objDoc itself.
                    Dim tmpDoc As ConversionStorage.Domain.Document = ConversionStorage.DataController.Documents.GetDocument(docNumber, departmentID)
                    tmpDoc = UpdateExistingDocFields(tmpDoc, objDoc)
                    ConversionStorage.DataController.Documents.UpdateDocument(tmpDoc)

                    ' A fresh instrument is built by the validator for this docID. Its book, page
                    ' and vol/cert are then set from the brand book, page and vol/cert columns.
                    Dim tmpDocInst As ConversionStorage.Domain.DocumentInstrument = docValidator.ValidateDocInstrument(docID)
                    tmpDocInst.Book = GetDataField(dataReader, brandsBookField)
                    tmpDocInst.Page = GetDataField(dataReader, brandsPageField)
                    tmpDocInst.VolCert = GetDataField(dataReader, brandsVolCertField)
                    Dim tmpfullDocInst As ConversionStorage.Domain.DocumentInstrument = ConversionStorage.DataController.DocumentInstruments.GetDocInstrument(instrumentID)
                    ' Same pattern as for the document: the stored instrument is loaded by ID and
                    ' combined with the fresh one through UpdateExistingDocInstrumentFields before
                    ' it is saved.
                    tmpfullDocInst = UpdateExistingDocInstrumentFields(tmpfullDocInst, tmpDocInst)
                    ConversionStorage.DataController.DocumentInstruments.UpdateDocumentInstrument(tmpfullDocInst)


                    If paidAmount > 0 Then

                        ' Receipt items and transactions are both updated for the same paid
                        ' amount. They use the receipt ID held by the merged document and the
                        ' instrument ID of the freshly built instrument.
                        UpdateConvertedReceiptItems(sqlDestConnection, docID, tmpDoc.ReceiptID, tmpDocInst.InstrumentId, paidAmount)
                        UpdateConvertedTransactions(sqlDestConnection, docID, tmpDoc.ReceiptID, paidAmount)

                    End If
                Else
                    ' When no document is found, a conversion log entry is written with the
                    ' Invalid_Entry event type and empty reference and instrument type values.
                    WriteConversionLog(0, log.DocNumber, reference, sInstrumentTypeName, "Unable to find existing docId", "No DocID found", "Unable to find document docId to do update", ConversionSections.AcclaimDocuments.ToString(), EventType.Invalid_Entry.ToString())
                End If

            Else

                'get receipt population for this doc
                status.UpdateStatus("Inserting new Brand doc " & docNumber)
                ' Both receipt values are reset for each record. objDoc.ReceiptID is assigned only
                ' when a receipt is actually created.
                receiptID = 0
                receiptReference = String.Empty

                If paidAmount > 0 Then

                    ' The receipt number is "CO" plus the receipt count plus one, zero-padded to
                    ' six digits. For example, a count of 41 gives "CO000042". PadLeft never
                    ' truncates, so a count of 999999 gives the seven-digit "CO1000000".
                    receiptReference = "CO" & (GetReceiptCount(sqlDestConnection) + 1).ToString().PadLeft(6, "0"c)

                    Dim objReceipt As New Receipt()
                    objReceipt.ReceiptNumber = receiptReference
                    ' The receipt carries the document's recording date and time and the full paid
                    ' amount.
                    objReceipt.ReceiptDateTime = objDoc.RecordDateTime
                    objReceipt.Amount = paidAmount

                    'insert receipt record
                    ConversionStorage.DataController.receipt.StoreReceipt(objReceipt)

                    ' The receipt must be stored before its new ID is read from Receipts and
                    ' placed on objDoc, so that the document inserted next points at it.
                    receiptID = GetNewRecordID(sqlDestConnection, "Receipts")
                    objDoc.ReceiptID = receiptID

                End If

                ' The conversion key, the instrument and the event log are created only when
                ' InsertDocRecord returns a positive value. Otherwise nothing further is written
                ' in this branch.
                If InsertDocRecord(sqlDestConnection, objDoc) > 0 Then

                    ' The new document's ID is read right after the insert. It drives every later
                    ' write for this record, including the custom field values.
                    docID = GetNewRecordID(sqlDestConnection, "Documents")

                    ' iLastDocID is module-level state, so the most recently inserted document ID
                    ' stays available outside this call.
                    iLastDocID = docID

                    ' The conversion key links the new docID to the doc number held in
                    ' log.DocNumber, under the "Brands" department and with an empty attachment
                    ' ID.
                    Dim objConversionKey As New ConversionKey()
                    objConversionKey.DocID = docID
                    objConversionKey.DocumentID = log.DocNumber
                    objConversionKey.Department = "Brands"
                    objConversionKey.AttachmentID = String.Empty
                    ConversionStorage.DataController.ConversionKeyProvider.StoreConversionKey(objConversionKey)

                    ' The instrument can only be built at this point, because
                    ' ValidateDocInstrument needs the docID that was just created.
                    Dim docInst As ConversionStorage.Domain.DocumentInstrument = docValidator.ValidateDocInstrument(docID)

                    ConversionStorage.DataController.DocumentInstruments.StoreDocumentInstrument(docInst)

                    ' Event logs for the new document are written last, after its conversion key
                    ' and instrument are stored.
                    InsertEventLogs(sqlDestConnection, docID, log.DocNumber, EventType.Insert_Record, 0)

                End If

            End If

            ' Custom field values belong to a document: without a docID (none found to update, or
            ' the insert failed) none are stored.
            If docID <= 0 Then Exit Try

            'Insert UDF's for Doc
            cmd = New SqlCommand()
            cmd.Connection = sqlDestConnection

            'Customer Name Field
            customFieldGroupID = GetCustomFieldGroupID(sqlDestConnection, brandsCustomFieldGroupName)
            ' The custom field group is looked up once per record by brandsCustomFieldGroupName.
            ' Each block below then looks up its own field ID inside that group.
            customFieldID = 0
            'UDF Customer Name Field
            If IsDBNull(dataReader.Item(brandsBrandNameField)) = False Then
                ' Every custom field block follows the same steps: skip a DBNull column, look up
                ' the field ID by name, read the value as a string, and store it against docID
                ' only if it is not empty. The brand name column is saved under
                ' brandsNameCustomFieldName.
                customFieldID = GetCustomFieldID(sqlDestConnection, customFieldGroupID, brandsNameCustomFieldName)
                sNameCustomFieldValue = GetDataField(dataReader, brandsBrandNameField)
                If String.IsNullOrEmpty(sNameCustomFieldValue) = False Then
                    'Construct the custom field
                    Dim numberCustomField As New CustomFieldValue()
                    numberCustomField.FieldID = customFieldID
                    numberCustomField.DocID = docID
                    numberCustomField.FieldValue = sNameCustomFieldValue
                    numberCustomFieldValue = numberCustomField
                    ConversionStorage.DataController.CustomFieldValue.StoreCustomFieldValue(numberCustomFieldValue)
                End If
            End If
            'UDF Customer Letter Custom Field
            If IsDBNull(dataReader.Item(brandsLetterFieldName)) = False Then
                ' The letter column is stored under brandsLetterCustomFieldName, with the same
                ' DBNull and empty checks as the other blocks.
                customFieldID = GetCustomFieldID(sqlDestConnection, customFieldGroupID, brandsLetterCustomFieldName)
                sLetterCustomFieldValue = GetDataField(dataReader, brandsLetterFieldName)
                If String.IsNullOrEmpty(sLetterCustomFieldValue) = False Then
                    'Construct the custom field value
                    Dim numberCustomField As New CustomFieldValue()
                    numberCustomField.FieldID = customFieldID
                    numberCustomField.DocID = docID
                    numberCustomField.FieldValue = sLetterCustomFieldValue
                    LetterCustomFieldValue = numberCustomField
                    ConversionStorage.DataController.CustomFieldValue.StoreCustomFieldValue(LetterCustomFieldValue)
                End If
            End If

            'UDF Number Custom Field
            If IsDBNull(dataReader.Item(brandsNumbersFieldName)) = False Then
                ' The numbers column is stored under brandsNumberCustomFieldName. A field ID is
                ' looked up only when the column is not DBNull, so null columns cost no lookup.
                customFieldID = GetCustomFieldID(sqlDestConnection, customFieldGroupID, brandsNumberCustomFieldName)
                sNumberCustomFieldValue = GetDataField(dataReader, brandsNumbersFieldName)
                If String.IsNullOrEmpty(sNumberCustomFieldValue) = False Then
                    'Construct the custom field value
                    Dim numberCustomField As New CustomFieldValue()
                    numberCustomField.FieldID = customFieldID
                    numberCustomField.DocID = docID
                    numberCustomField.FieldValue = sNumberCustomFieldValue
                    numberCustomFieldValue = numberCustomField
                    ConversionStorage.DataController.CustomFieldValue.StoreCustomFieldValue(numberCustomFieldValue)
                End If
            End If
            'UDF Character Custom Field
            If IsDBNull(dataReader.Item(brandsCharacterFieldName)) = False Then
                ' The character column is stored under brandsCharacterCustomFieldName, using the
                ' same group ID as every other block.
                customFieldID = GetCustomFieldID(sqlDestConnection, customFieldGroupID, brandsCharacterCustomFieldName)
                sCharacterCustomFieldValue = GetDataField(dataReader, brandsCharacterFieldName)
                If String.IsNullOrEmpty(sCharacterCustomFieldValue) = False Then
                    'Construct the custom field value
                    Dim numberCustomField As New CustomFieldValue()
                    numberCustomField.FieldID = customFieldID
                    numberCustomField.DocID = docID
                    numberCustomField.FieldValue = sCharacterCustomFieldValue
                    characterCustomFieldValue = numberCustomField
                    ConversionStorage.DataController.CustomFieldValue.StoreCustomFieldValue(characterCustomFieldValue)
                End If
            End If


            'UDF Ranch Custom Field
            If IsDBNull(dataReader.Item(brandsRanchFieldName)) = False Then
                ' The ranch column becomes its own custom field value, stored under
                ' brandsRanchCustomFieldName.
                customFieldID = GetCustomFieldID(sqlDestConnection, customFieldGroupID, brandsRanchCustomFieldName)
                sRanchCustomFieldValue = GetDataField(dataReader, brandsRanchFieldName)
                If String.IsNullOrEmpty(sRanchCustomFieldValue) = False Then
                    'Construct the custom field value
                    Dim numberCustomField As New CustomFieldValue()
                    numberCustomField.FieldID = customFieldID
                    numberCustomField.DocID = docID
                    numberCustomField.FieldValue = sRanchCustomFieldValue
                    ranchCustomFieldValue = numberCustomField
                    ConversionStorage.DataController.CustomFieldValue.StoreCustomFieldValue(ranchCustomFieldValue)
                End If
            End If
            'UDF TransferredTo Custom Field
            If IsDBNull(dataReader.Item(brandsTransferredToFieldName)) = False Then
                ' The transferred-to and transferred-from columns are stored as separate custom
                ' fields, so either one can be saved without the other.
                customFieldID = GetCustomFieldID(sqlDestConnection, customFieldGroupID, brandsTransferredToCustomFieldName)
                sTransferredToCustomFieldValue = GetDataField(dataReader, brandsTransferredToFieldName)
                If String.IsNullOrEmpty(sTransferredToCustomFieldValue) = False Then
                    'Construct the custom field value
                    Dim numberCustomField As New CustomFieldValue()
                    numberCustomField.FieldID = customFieldID
                    numberCustomField.DocID = docID
                    numberCustomField.FieldValue = sTransferredToCustomFieldValue
                    transferredToCustomFieldValue = numberCustomField
                    ConversionStorage.DataController.CustomFieldValue.StoreCustomFieldValue(transferredToCustomFieldValue)
                End If

            End If
            'UDF TransferredFrom Custom Field
            If IsDBNull(dataReader.Item(brandsTransferredFromFieldName)) = False Then
                ' The transferred-from value is written against the same docID as every other
                ' field of this record.
                customFieldID = GetCustomFieldID(sqlDestConnection, customFieldGroupID, brandsTransferredFromCustomFieldName)
                sTransferredFromCustomFieldValue = GetDataField(dataReader, brandsTransferredFromFieldName)
                If String.IsNullOrEmpty(sTransferredFromCustomFieldValue) = False Then
                    'Construct the custom field value
                    Dim numberCustomField As New CustomFieldValue()
                    numberCustomField.FieldID = customFieldID
                    numberCustomField.DocID = docID
                    numberCustomField.FieldValue = sTransferredFromCustomFieldValue
                    transferredFromCustomFieldValue = numberCustomField
                    ConversionStorage.DataController.CustomFieldValue.StoreCustomFieldValue(transferredFromCustomFieldValue)
                End If
            End If
            'UDF FileDate Custom Field
            If IsDBNull(dataReader.Item(brandsFileDateField)) = False Then
                ' The file date column feeds two places: the recording date set on the validator
                ' earlier, and this custom field.
                customFieldID = GetCustomFieldID(sqlDestConnection, customFieldGroupID, brandsFileDateCustomFieldName)
                sFileDateCustomFieldValue = GetDataField(dataReader, brandsFileDateField)
                ' Empty text, or text that is not a date, stores nothing here; the recording date
                ' read from this column above has already logged text that is not a date.
                If String.IsNullOrEmpty(sFileDateCustomFieldValue) = False AndAlso IsDate(sFileDateCustomFieldValue) Then
                    dateValue = CType(sFileDateCustomFieldValue, Date)
                    'Construct the custom field value
                    Dim numberCustomField As New CustomFieldValue()
                    numberCustomField.FieldID = customFieldID
                    numberCustomField.DocID = docID
                    ' The value stored is the Date converted back to text in the current culture's
                    ' format, not the source text. Source dates written in different ways are
                    ' therefore saved in one form.
                    numberCustomField.FieldValue = CType(dateValue, String)
                    fileDateCustomFieldValue = numberCustomField
                    ConversionStorage.DataController.CustomFieldValue.StoreCustomFieldValue(fileDateCustomFieldValue)
                End If
            End If
            'UDF TransferDate Custom Field
            If IsDBNull(dataReader.Item(brandsTransferDateField)) = False Then
                customFieldID = GetCustomFieldID(sqlDestConnection, customFieldGroupID, brandsTransferDateCustomField)
                sTransferDateCustomFieldValue = GetDataField(dataReader, brandsTransferDateField)
                ' The transfer date column goes through the same text-to-Date-to-text conversion
                ' as the file date. Empty text stores nothing; text that is not a date is logged by
                ' ParseDate and stores nothing.
                If String.IsNullOrEmpty(sTransferDateCustomFieldValue) = False AndAlso ParseDate(sTransferDateCustomFieldValue, brandsTransferDateField, logsList, log).HasValue Then
                    dateValue1 = CType(sTransferDateCustomFieldValue, Date)
                    'Construct the custom field value
                    Dim numberCustomField As New CustomFieldValue()
                    numberCustomField.FieldID = customFieldID
                    numberCustomField.DocID = docID
                    numberCustomField.FieldValue = CType(dateValue1, String)
                    dateTransferCustomFieldValue = numberCustomField
                    ConversionStorage.DataController.CustomFieldValue.StoreCustomFieldValue(dateTransferCustomFieldValue)
                End If
            End If
            'UDF AnimalType Custom Field
            If IsDBNull(dataReader.Item(brandsAnimalTypeField)) = False Then
                ' The animal type column is stored as text under brandsAnimalTypeCustomField,
                ' without any date or number conversion.
                customFieldID = GetCustomFieldID(sqlDestConnection, customFieldGroupID, brandsAnimalTypeCustomField)
                sAnimalTypeCustomFieldValue = GetDataField(dataReader, brandsAnimalTypeField)
                If String.IsNullOrEmpty(sAnimalTypeCustomFieldValue) = False Then
                    'Construct the custom field value
                    Dim numberCustomField As New CustomFieldValue()
                    numberCustomField.FieldID = customFieldID
                    numberCustomField.DocID = docID
                    numberCustomField.FieldValue = sAnimalTypeCustomFieldValue
                    animalTypeCustomFieldValue = numberCustomField
                    ConversionStorage.DataController.CustomFieldValue.StoreCustomFieldValue(animalTypeCustomFieldValue)
                End If
            End If
            'UDF AnimalSex Custom Field
            If IsDBNull(dataReader.Item(brandsAnimalSexField)) = False Then
                ' The animal sex column follows the same null and empty checks and is stored under
                ' brandsAnimalSexCustomField.
                customFieldID = GetCustomFieldID(sqlDestConnection, customFieldGroupID, brandsAnimalSexCustomField)
                sAnimalSexCustomFieldValue = GetDataField(dataReader, brandsAnimalSexField)
                If String.IsNullOrEmpty(sAnimalSexCustomFieldValue) = False Then
                    'Construct the custom field value
                    Dim numberCustomField As New CustomFieldValue()
                    numberCustomField.FieldID = customFieldID
                    numberCustomField.DocID = docID
                    numberCustomField.FieldValue = sAnimalSexCustomFieldValue
                    animalSexCustomFieldValue = numberCustomField
                    ConversionStorage.DataController.CustomFieldValue.StoreCustomFieldValue(animalSexCustomFieldValue)
                End If
            End If
            'UDF EarMark Custom Field
            If IsDBNull(dataReader.Item(brandsEarMarkField)) = False Then
                ' The ear mark column is stored under brandsEarMarkCustomField.
                customFieldID = GetCustomFieldID(sqlDestConnection, customFieldGroupID, brandsEarMarkCustomField)
                sEarMarkCustomFieldValue = GetDataField(dataReader, brandsEarMarkField)
                If String.IsNullOrEmpty(sEarMarkCustomFieldValue) = False Then
                    'Construct the custom field value
                    Dim numberCustomField As New CustomFieldValue()
                    numberCustomField.FieldID = customFieldID
                    numberCustomField.DocID = docID
                    numberCustomField.FieldValue = sEarMarkCustomFieldValue
                    earMarkCustomFieldValue = numberCustomField
                    ConversionStorage.DataController.CustomFieldValue.StoreCustomFieldValue(earMarkCustomFieldValue)
                End If
            End If
            ' UDF Side1 Custom Field
            If IsDBNull(dataReader.Item(brandsSide1Field)) = False Then
                ' The two side columns are stored as separate custom fields, Side1 here and Side2
                ' in the next block.
                customFieldID = GetCustomFieldID(sqlDestConnection, customFieldGroupID, brandsSide1CustomField)
                sSide1CustomFieldValue = GetDataField(dataReader, brandsSide1Field)
                If String.IsNullOrEmpty(sSide1CustomFieldValue) = False Then
                    'Construct the custom field value
                    Dim numberCustomField As New CustomFieldValue()
                    numberCustomField.FieldID = customFieldID
                    numberCustomField.DocID = docID
                    numberCustomField.FieldValue = sSide1CustomFieldValue
                    side1CustomFieldValue = numberCustomField
                    ConversionStorage.DataController.CustomFieldValue.StoreCustomFieldValue(side1CustomFieldValue)
                End If
            End If
            'UDF Side2 Custom Field
            If IsDBNull(dataReader.Item(brandsSide2Field)) = False Then
                customFieldID = GetCustomFieldID(sqlDestConnection, customFieldGroupID, brandsSide2CustomField)
                sSide2CustomFieldValue = GetDataField(dataReader, brandsSide2Field)
                If String.IsNullOrEmpty(sSide2CustomFieldValue) = False Then
                    'Construct the custom field value
                    Dim numberCustomField As New CustomFieldValue()
                    numberCustomField.FieldID = customFieldID
                    numberCustomField.DocID = docID
                    numberCustomField.FieldValue = sSide2CustomFieldValue
                    side2CustomFieldValue = numberCustomField
                    ConversionStorage.DataController.CustomFieldValue.StoreCustomFieldValue(side2CustomFieldValue)
                End If
            End If
            'UDF Location1 Custom Field
            If IsDBNull(dataReader.Item(brandsLocation1FieldName)) = False Then
                ' The two location columns are likewise stored as separate custom fields, each
                ' under its own custom field name.
                customFieldID = GetCustomFieldID(sqlDestConnection, customFieldGroupID, brandsLocation1CustomFieldName)
                sLocation1CustomFieldValue = GetDataField(dataReader, brandsLocation1FieldName)
                If String.IsNullOrEmpty(sLocation1CustomFieldValue) = False Then
                    'Construct the custom field value
                    Dim numberCustomField As New CustomFieldValue()
                    numberCustomField.FieldID = customFieldID
                    numberCustomField.DocID = docID
                    numberCustomField.FieldValue = sLocation1CustomFieldValue
                    location1CustomFieldValue = numberCustomField
                    ConversionStorage.DataController.CustomFieldValue.StoreCustomFieldValue(location1CustomFieldValue)
                End If
            End If
            'UDF Location2 Custom Field
            If IsDBNull(dataReader.Item(brandsLocation2FieldName)) = False Then
                ' Location2 is the last custom field written for the record. No value here depends
                ' on the ones stored before it.
                customFieldID = GetCustomFieldID(sqlDestConnection, customFieldGroupID, brandsLocation2CustomFieldName)
                sLocation2CustomFieldValue = GetDataField(dataReader, brandsLocation2FieldName)
                If String.IsNullOrEmpty(sLocation2CustomFieldValue) = False Then
                    'Construct the custom field value
                    Dim numberCustomField As New CustomFieldValue()
                    numberCustomField.FieldID = customFieldID
                    numberCustomField.DocID = docID
                    numberCustomField.FieldValue = sLocation2CustomFieldValue
                    location2CustomFieldValue = numberCustomField
                    ConversionStorage.DataController.CustomFieldValue.StoreCustomFieldValue(location2CustomFieldValue)
                End If
            End If

        Catch ex As Exception

            ' Any exception from the lookups, validator, data controllers or date conversions ends
            ' this record here. The message and the inner exception text are logged under the
            ' Brands section with the Exception event type. Nothing is rethrown, so the caller can
            ' move on to the next row.
            WriteConversionLog(0, log.DocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), "Exception occurred creating brand record", ConversionSections.Brands.ToString(), EventType.Exception.ToString())

        End Try

        ' The logs gathered for this record are stamped with its docID (0 if it has none), stored
        ' and cleared, so none are lost or carried over to the next record.
        If logsList.Any Then
            For Each item As ConversionLog In logsList
                item.DocID = docID
            Next
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logsList)
            logsList.Clear()
        End If

    End Sub
#End Region
End Module
