' Converts one marriage-license record from a source reader into a destination document row, using
' the passed license number as the document number. Each field is pushed through a
' DocumentsValidator, whose Validate call builds the Document. When the document has a paid
' amount, a receipt is stored first so its ID can be set on the document before insert. After a
' successful insert the new document ID is tied to the source key, instrument, event log and fees,
' and the collected conversion logs are stamped with it and flushed. Errors are written to the
' conversion log instead of being rethrown.
Imports System.Data.SqlClient
Imports ConversionReview.CopyData
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports DocuProSecUtil.SecUtil


Partial Module modMain

    ''' <summary>
    ''' Returns the new Documents ID, or 0 when the doc type is not in instMap, the insert returns 0
    ''' or less, or an exception occurs before the ID is read. logsList is shared with the caller
    ''' and is emptied here only on the non-exception path.
    ''' </summary>
    Function CreateAcclaimNoDateMarriageDocument(ByVal dataReader As Object, ByVal sLicenseNum As String,
                                    ByVal sqlDestConnection As SqlConnection,
                                    ByVal status As Status, logsList As List(Of ConversionLog),
                                    ByVal instMap As Dictionary(Of Integer, String)) As Integer

        ' Section for logs raised while reading fields; the failure entries written below use the
        ' AcclaimDocuments section instead.
        Dim convLog As New ConversionLog()
        convLog.ConversionSection = GlobalMethods.ConversionSections.AcclaimMarriageLic.ToString()
        Dim deptId As Integer = 0
        Dim validator As New DocumentsValidator
        Dim instCode As String = String.Empty
        Dim instType As String = String.Empty
        Dim instrumentID As Integer = 0
        Dim documentID As Integer


        Try

            ' The source key is kept so it can be stored in the conversion key after the insert.
            Dim acclaimDocId As Integer = GlobalMethods.GetDataFieldAsInteger(dataReader, sDocLinkKeyField, logsList, convLog)
            Dim docTypeID As Integer = GlobalMethods.GetDataFieldAsInteger(dataReader, "DocTypeId", logsList, convLog)
            Dim docType As String = GlobalMethods.GetDataField(dataReader, "DocType")

            Dim sDocNumber As String = sLicenseNum
            ' The log keeps the license number as passed, before cleanText alters it.
            convLog.DocNumber = sDocNumber
            sDocNumber = Cleaner.cleanText(sDocNumber, logsList, convLog)

            validator.setDocNumber(sDocNumber)

            status.UpdateStatus("Processing Acclaim doc " & sDocNumber, False)

            ' instType first holds the source type ID as text; when instMap has that ID it is
            ' replaced by the mapped instrument code, otherwise the record goes to the Unexpected
            ' Doc Type branch.
            instType = GlobalMethods.GetDataFieldAsInteger(dataReader, docTypeIdField, logsList, convLog)
            If instMap.ContainsKey(instType) Then

                instType = instMap(instType)
                ' The "MLTEST SSM" mapping is converted under the "ML" code.
                If instType = "MLTEST SSM" Then
                    instType = "ML"
                End If

                validator.setInstrumentCode(sqlDestConnection, instType, logsList, convLog)
                instrumentID = GlobalMethods.GetInstID(sqlDestConnection, instType)


                deptId = GlobalMethods.GetDepartmentIDFromInstrument(sqlDestConnection, instrumentID)
                ' When the instrument or its department can't be resolved, the department falls
                ' back by source DocTypeId: 132, 187 or 192 use the marriage application
                ' department, and 53, 184 or 191 the marriage license department. Any other ID
                ' keeps deptId as returned, possibly 0.
                If (deptId = 0 Or instrumentID = 0) Then
                    If (docTypeID = 132 Or docTypeID = 187 Or docTypeID = 192) Then
                        deptId = GlobalMethods.GetDepartmentID(sqlDestConnection, MARRIAGE_APP_DEPT_NAME)
                    ElseIf (docTypeID = 53 Or docTypeID = 184 Or docTypeID = 191) Then
                        deptId = GlobalMethods.GetDepartmentID(sqlDestConnection, MARRIAGE_LICENSE_DEPT_NAME)
                    End If
                End If

                validator.setDepartmentID(deptId)



                ' The record date comes from the source CreateDate column, with DEFAULT_DATE
                ' passed to the validator alongside it.
                Dim recordDate As Date = GlobalMethods.GetDataFieldAsDateTime(dataReader, "CreateDate", logsList, convLog, "")
                validator.setRecordingDateTime(recordDate, DEFAULT_DATE, logsList, convLog)
                validator.setDocumentDate(GlobalMethods.GetDataFieldAsDate(dataReader, documentDateField, logsList, convLog, ""), logsList, convLog)


                validator.setReturnTo(GlobalMethods.GetDataField(dataReader, returnToField), logsList, convLog)
                validator.setReturnAdd1(GlobalMethods.GetDataField(dataReader, returnAdd1Field), logsList, convLog)
                validator.setReturnAdd2(GlobalMethods.GetDataField(dataReader, returnAdd2Field), logsList, convLog)
                validator.setReturnCity(GlobalMethods.GetDataField(dataReader, returnCityField), logsList, convLog)
                validator.setReturnState(GlobalMethods.GetDataField(dataReader, returnStateField), logsList, convLog)
                validator.setReturnZip(GlobalMethods.GetDataField(dataReader, returnZipField), logsList, convLog)


                validator.setPages(GlobalMethods.GetDataFieldAsInteger(dataReader, pagesField, logsList, convLog), logsList, convLog)

                validator.setFilingFee(GlobalMethods.GetDataFieldAsDecimal(dataReader, feeField, logsList, convLog), logsList, convLog)
                validator.setConsideration(GlobalMethods.GetDataFieldAsDecimal(dataReader, considerationField, logsList, convLog), logsList, convLog)

                validator.setCreateDateTime(GlobalMethods.GetDataFieldAsDateTime(dataReader, createDateTimeField, logsList, convLog), logsList, convLog)
                validator.setLastModDateTime(GlobalMethods.GetDataFieldAsDateTime(dataReader, modifiedDateTimeField, logsList, convLog), logsList, convLog)


                Dim isBook As Boolean = False

                '''''''''''''''''''''''''''''''
                ' BOOK/VOLUME/PAGE MAPPING
                ' Page maps to page
                ' Volume maps to volume
                ' Book maps to book
                '''''''''''''''''''''''''''''''
                Dim docBook As String = GlobalMethods.GetDataField(dataReader, docBookField)
                Dim docPage As String = GlobalMethods.GetDataField(dataReader, docPageField)
                Dim docVol As String = GlobalMethods.GetDataField(dataReader, docVolField)


                ' Only runs when at least one of book, volume or page has text. Any of them with a
                ' leading zero stops this record: book "012", volume "", page "07" yields
                ' "Book,Page have(has) leading zeroes...", and the thrown DataFormatException is
                ' logged by the Catch block, so no document is inserted.
                If (Not String.IsNullOrEmpty(docBook) Or Not String.IsNullOrEmpty(docVol) Or Not String.IsNullOrEmpty(docPage)) Then
                    If (docBook.StartsWith("0") Or docVol.StartsWith("0") Or docPage.StartsWith("0")) Then
                        Dim changeOrderText As String = ""
                        Dim prefix As [String] = ""
                        If (docBook.StartsWith("0")) Then
                            changeOrderText = "Book"
                            prefix = ","
                        End If
                        ' prefix is only set by an earlier match, so volume and page alone give
                        ' "Volume,Page" without a leading comma.
                        If (docVol.StartsWith("0")) Then
                            changeOrderText = changeOrderText & prefix & "Volume"
                            prefix = ","
                        End If
                        If (docPage.StartsWith("0")) Then
                            changeOrderText = changeOrderText & prefix & "Page"
                        End If
                        changeOrderText = changeOrderText & " have(has) leading zeroes and Change Order is needed to correct this."
                        Throw New GlobalMethods.DataFormatException(changeOrderText)
                    End If

                    ' isBook is False here, so only the Else branch runs: book and page are set
                    ' and the volume is not passed to the validator.
                    If (isBook) Then
                        If ((Not String.IsNullOrEmpty(docVol) Or Not String.IsNullOrEmpty(docPage))) Then
                            validator.setBook(docBook, logsList, convLog)
                            validator.setPage(docPage, logsList, convLog)
                            validator.setVolume(docVol, logsList, convLog)
                        End If
                    Else
                        validator.setBook(docBook, logsList, convLog)
                        validator.setPage(docPage, logsList, convLog)
                    End If
                End If

                ' Both note columns go to setNotes in turn; how the second call combines with the
                ' first is up to the validator.
                validator.setNotes(GlobalMethods.GetDataField(dataReader, docNotesField), logsList, convLog)
                validator.setNotes(GlobalMethods.GetDataField(dataReader, docNote1Field), logsList, convLog)
                validator.setReleasedBy(GlobalMethods.GetDataField(dataReader, releasedByField), logsList, convLog)


                Dim Doc As ConversionStorage.Domain.Document = validator.Validate(logsList)

                ' Paid on the validated Document decides whether a receipt and fees are created.
                Dim totalPaid As Decimal = Doc.Paid
                Dim receiptID As Integer = 0

                Dim receiptNumber As String = String.Empty

                If totalPaid > 0 Then
                    ' The receipt number is one more than the destination's receipt count,
                    ' zero-padded to six digits: a count of 41 gives "CO000042".
                    Dim receiptCount = GlobalMethods.GetReceiptCount(sqlDestConnection) + 1
                    receiptNumber = "CO" & receiptCount.ToString().PadLeft(6, "0"c)

                    Dim receiptData As New ConversionStorage.Domain.Receipt With {
                        .ReceiptNumber = receiptNumber,
                        .ReceiptDateTime = Doc.RecordDateTime,
                        .CreateDateTime = Now,
                        .Amount = totalPaid
                    }

                    DataController.receipt.StoreReceipt(receiptData)

                    ' The receipt ID is read back after storing and set on Doc before
                    ' InsertDocRecord, so the document row is written with its receipt link.
                    receiptID = GlobalMethods.GetNewRecordID(sqlDestConnection, "Receipts")

                    Doc.ReceiptID = receiptID
                End If

                If InsertDocRecord(sqlDestConnection, Doc) > 0 Then

                    ' The new ID is read only after a positive insert result; it keys the
                    ' conversion key, instrument, event log and fees that follow.
                    documentID = GlobalMethods.GetNewRecordID(sqlDestConnection, "Documents")

                    ' Maps the source document key to the new destination ID and department, both
                    ' stored as text.
                    Dim conversionKey As New ConversionStorage.Domain.ConversionKey With {
                        .DocID = documentID,
                        .DocumentID = acclaimDocId.ToString(),
                        .Department = deptId.ToString(),
                        .AttachmentID = String.Empty
                    }

                    DataController.ConversionKeyProvider.StoreConversionKey(conversionKey)

                    Dim docInstrument = validator.ValidateDocInstrument(documentID)
                    DataController.DocumentInstruments.StoreDocumentInstrument(docInstrument)

                    GlobalMethods.InsertEventLogs(sqlDestConnection, documentID, convLog.DocNumber, EventType.Insert_Record, 0)

                    ' Fees link the receipt, document, instrument and department created above,
                    ' for the same paid amount.
                    If totalPaid > 0 Then
                        'New multi code for CFF support.
                        GlobalMethods.InsertFees(sqlDestConnection, receiptID, documentID, docInstrument.InstrumentId, deptId,
                                                 totalPaid)
                    End If
                End If
            Else

                ' No document is created on this path; documentID stays 0.
                GlobalMethods.WriteConversionLog(0, convLog.DocNumber, instCode, instType,
                                                 "Unexpected Doc Type",
                                                 "Unexpected Doc Type, Document Not Converted",
                                                 "Unexpected Doc Type, Document Not Converted",
                                                 GlobalMethods.ConversionSections.AcclaimDocuments.ToString(),
                                                 GlobalMethods.EventType.Unexpected_DocType.ToString())
            End If

            ' Every collected log is stamped with the document ID (0 if none was created), stored,
            ' and cleared so entries don't carry over to the next record handled with the same
            ' list.
            If logsList.Any() Then
                For Each eLog As ConversionLog In logsList
                    eLog.DocID = documentID
                Next

                DataController.ConversionLogProvider.StoreConversionLogs(logsList)
                logsList.Clear()
            End If

        Catch ex As Exception
            ' Exceptions are logged, not rethrown; logsList is not stored or cleared on this path,
            ' so its entries remain with the caller.
            GlobalMethods.WriteConversionLog(0, convLog.DocNumber, instCode, instType,
                                             ex.Message,
                                             If(ex.InnerException Is Nothing, [String].Empty, ex.InnerException.ToString()),
                                             "Exception occurred creating document record",
                                             GlobalMethods.ConversionSections.AcclaimDocuments.ToString(),
                                             GlobalMethods.EventType.Exception.ToString())
        End Try

        Return documentID

    End Function
End Module
