Imports ConversionStorage
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain
Imports DocuProSecUtil

Partial Module modMain

    ''' <summary>
    ''' Converts one source death-certificate row into a document, its book and page instrument and
    ''' a death record in the destination database. Source fields are read through GetDataField and
    ''' fed to two validators, DocumentsValidator for the document and BirthAndDeathValidator for
    ''' the death details; every setter shares logsList and convLog, so any problem it records
    ''' carries this record's number. The form's radio button picks the mode: add inserts a new
    ''' document, conversion key, instrument and event logs, while update finds the existing
    ''' document by number and department and merges the new values into it. The death record is
    ''' built last, keyed by the resulting docIdNum. Any exception is caught and written as a single
    ''' conversion log entry rather than rethrown.
    ''' </summary>
    Public Sub ProcessDeath(ByVal dataReader As Object,
                            ByVal sqlDestConnection As SqlClient.SqlConnection,
                            ByVal status As Status,
                            ByVal logsList As List(Of ConversionLog))
        Dim docValidator As New DocumentsValidator()
        Dim docCol As Document
        Dim deathValidator As New BirthAndDeathValidator()
        Dim validDocInstrument As DocumentInstrument
        Dim receiptPrice As Decimal
        Dim newDocRecNumber As String
        Dim docIdNum As Integer = 0
        Dim deptID As Integer
        Dim newIdentifier As String
        Dim existingIdentifier As String
        ' convLog starts as "Unknown" so that a failure before the document number is read can
        ' still be logged under some number.
        Dim convLog As New ConversionLog With {
            .DocNumber = "Unknown",
            .ConversionSection = ConversionSections.Death.ToString()
        }
        Dim processMode As String

        deptID = 0

        existingIdentifier = String.Empty
        newIdentifier = String.Empty
        receiptPrice = 0D
        processMode = String.Empty

        ' The mode is read from the form once per record and then compared as text at 126 and 198,
        ' so all three strings must stay identical.
        If (frmMain.radAddDocs.Checked) Then
            processMode = "Add Records"
        Else
            processMode = "Update Records"
        End If

        Try
            ' The department is looked up by name for every record; the same deptID goes to the
            ' validator and to GetDocID in the update path, where it pairs with the document
            ' number to find the existing document.
            deptID = GetDepartmentID(sqlDestConnection, DEATH_DEPT_NAME)
            docValidator.setDepartmentID(deptID)

            ' convLog takes the raw source number before cleaning, so log entries show the value
            ' as it appears in the source, while the validator receives the cleaned one.
            newDocRecNumber = GetDataField(dataReader, deathDocNumField)
            convLog.DocNumber = newDocRecNumber
            newDocRecNumber = Cleaner.cleanText(newDocRecNumber, logsList, convLog)
            docValidator.setDocNumber(newDocRecNumber)

            status.UpdateStatus("Converting Death Certificate " & newDocRecNumber, False)

            docValidator.setRecordingDateTime(GetDataFieldAsDateTime(dataReader, deathRecDateField, logsList, convLog), DEFAULT_DATE_TIME, logsList, convLog)
            docValidator.setFileNumber(GetDataField(dataReader, deathCertNumField), logsList, convLog)
            ' Several source fields pass through setNotes with a label prefix, such as
            ' "Occupation: ", and how successive calls combine is decided inside the validator.
            docValidator.setNotes(GetDataField(dataReader, deathCommentsField), logsList, convLog)

            ' Each optional field is tested for emptiness first, so an empty value never reaches
            ' its setter or that setter's logging; GetDataField is called once for the test and
            ' again for the value.
            If (Not String.IsNullOrEmpty(GetDataField(dataReader, deathDocTypeField))) Then
                docValidator.setNotes("DOCUMENT: " & GetDataField(dataReader, deathDocTypeField), logsList, convLog)
            End If

            ' Place, cemetery, plot and informant go to deathValidator here, before docIdNum
            ' exists; they are held until Validate at 196.
            If (Not String.IsNullOrEmpty(GetDataField(dataReader, deathPlaceField))) Then
                deathValidator.setPlaceOfDeath(GetDataField(dataReader, deathPlaceField), logsList, convLog)
            End If

            If (Not String.IsNullOrEmpty(GetDataField(dataReader, deathCemeteryField))) Then
                deathValidator.setCemetery(GetDataField(dataReader, deathCemeteryField), logsList, convLog)
            End If

            If (Not String.IsNullOrEmpty(GetDataField(dataReader, deathPlotField))) Then
                deathValidator.setPlot(GetDataField(dataReader, deathPlotField), logsList, convLog)
            End If

            If (Not String.IsNullOrEmpty(GetDataField(dataReader, deathOccupationField))) Then
                docValidator.setNotes("Occupation: " & GetDataField(dataReader, deathOccupationField), logsList, convLog)
            End If

            If (Not String.IsNullOrEmpty(GetDataField(dataReader, deathAddressField))) Then
                docValidator.setNotes("Address: " & GetDataField(dataReader, deathAddressField), logsList, convLog)
            End If

            If (Not String.IsNullOrEmpty(GetDataField(dataReader, deathInformantField))) Then
                deathValidator.setInformant(GetDataField(dataReader, deathInformantField), logsList, convLog)
            End If

            If (Not String.IsNullOrEmpty(GetDataField(dataReader, deathMaidenNameField))) Then
                docValidator.setNotes("Maiden Name: " & GetDataField(dataReader, deathMaidenNameField), logsList, convLog)
            End If

            docValidator.setInstrumentName(sqlDestConnection, If(String.IsNullOrEmpty(GetDataField(dataReader, deathDocTypeField)), "DEATH CERTIFICATE", GetDataField(dataReader, deathDocTypeField)), logsList, convLog)

            ' With isMovingDocs False, the Else branch sets book and page and leaves volume unset.
            Dim isMovingDocs As Boolean = False

            Dim book_id As String = GetDataField(dataReader, deathDocBookField)
            Dim page_id As String = GetDataField(dataReader, deathDocPageField)
            Dim vol_id As String = GetDataField(dataReader, deathDocVolCertField)
            Dim hasVolume As Boolean

            If (isMovingDocs) Then
                ' A volume or a page alone is enough, e.g. vol_id "" and page_id "12" gives True.
                hasVolume = Not String.IsNullOrEmpty(vol_id) Or Not String.IsNullOrEmpty(page_id)
                If (hasVolume) Then
                    docValidator.setBook(book_id, logsList, convLog)
                    docValidator.setPage(page_id, logsList, convLog)
                    docValidator.setVolume(vol_id, logsList, convLog)
                End If
            Else
                docValidator.setBook(book_id, logsList, convLog)
                docValidator.setPage(page_id, logsList, convLog)
            End If

            docValidator.setDateReturned(GetDataFieldAsDate(dataReader, deathDocReturnDateField, logsList, convLog), logsList, convLog)
            docValidator.setReturnTo(GetDataField(dataReader, deathDocReturnToField), logsList, convLog)
            docValidator.setReturnAdd1(GetDataField(dataReader, deathDocReturnAddress1Field), logsList, convLog)
            docValidator.setReturnAdd2(GetDataField(dataReader, deathDocReturnAddress2Field), logsList, convLog)
            docValidator.setReturnCity(GetDataField(dataReader, deathDocReturnCityField), logsList, convLog)
            docValidator.setReturnState(GetDataField(dataReader, deathDocReturnStateField), logsList, convLog)
            docValidator.setReturnZip(GetDataField(dataReader, deathDocReturnZipField), logsList, convLog)
            docValidator.setPages(GetDataFieldAsInteger(dataReader, deathDocPagesField, logsList, convLog), logsList, convLog)

            docCol = docValidator.Validate(logsList) 'validate missing instrument
            If (processMode = "Update Records") Then
                status.UpdateStatus("Updating existing Death doc " & newDocRecNumber, False)
                ' A result above zero means the cleaned number was found in this department;
                ' otherwise nothing is updated and the miss is logged at 152.
                docIdNum = GetDocID(sqlDestConnection, newDocRecNumber, deptID)
                If (docIdNum > 0) Then
                    Dim docInstrumentID As Integer
                    Dim existingDoc As Document
                    docInstrumentID = GetDocInstrumentID(sqlDestConnection, docIdNum)
                    ' The stored document is fetched, merged with the freshly validated docCol,
                    ' and the merged object is what gets saved.
                    existingDoc = DataController.Documents.GetDocument(newDocRecNumber, deptID)
                    existingDoc = UpdateExistingDocFields(existingDoc, docCol)
                    DataController.Documents.UpdateDocument(existingDoc)

                    ' The instrument is rebuilt from the validator for the found document, then
                    ' its book, page and volume are set from the row before being merged into the
                    ' instrument stored under docInstrumentID.
                    validDocInstrument = docValidator.ValidateDocInstrument(docIdNum)
                    validDocInstrument.Book = GetDataField(dataReader, deathDocBookField)
                    validDocInstrument.Page = GetDataField(dataReader, deathDocPageField)
                    validDocInstrument.VolCert = GetDataField(dataReader, deathDocVolCertField)

                    Dim existingDocInstrument As DocumentInstrument
                    existingDocInstrument = DataController.DocumentInstruments.GetDocInstrument(docInstrumentID)
                    existingDocInstrument = UpdateExistingDocInstrumentFields(existingDocInstrument, validDocInstrument)
                    DataController.DocumentInstruments.UpdateDocumentInstrument(existingDocInstrument)

                    If (receiptPrice > 0D) Then
                        UpdateConvertedReceiptItems(sqlDestConnection, docIdNum, existingDoc.ReceiptID, validDocInstrument.InstrumentId, receiptPrice)
                        UpdateConvertedTransactions(sqlDestConnection, docIdNum, existingDoc.ReceiptID, receiptPrice)
                    End If
                Else
                    ' Document id 0 is logged because no document was found; existingIdentifier
                    ' and newIdentifier are still empty strings at this point.
                    WriteConversionLog(0, convLog.DocNumber, existingIdentifier, newIdentifier, "Unable to find existing docId", "No DocID found", "Unable to find document docId to do update", ConversionSections.AcclaimDocuments.ToString(), EventType.Invalid_Entry.ToString())
                End If
            Else
                ' A positive insert result counts as success, and the new id is read right after
                ' the insert on the same connection.
                If (InsertDocRecord(sqlDestConnection, docCol) > 0) Then
                    docIdNum = GetNewRecordID(sqlDestConnection, "Documents")

                    ' The conversion key links the new DocID to the raw source number under
                    ' department "Death".
                    Dim convDoc As New ConversionKey With {
                        .DocID = docIdNum,
                        .DocumentID = convLog.DocNumber,
                        .Department = "Death",
                        .AttachmentID = String.Empty
                    }
                    ConversionKeyProvider.StoreConversionKey(convDoc)

                    ' The instrument can only be built once the document exists, because it takes
                    ' the new docIdNum.
                    validDocInstrument = docValidator.ValidateDocInstrument(docIdNum)
                    DataController.DocumentInstruments.StoreDocumentInstrument(validDocInstrument)

                    'write doc event logs
                    InsertEventLogs(sqlDestConnection, docIdNum, convLog.DocNumber, EventType.Insert_Record, 0)
                End If
                ' Logs gathered so far are stamped with docIdNum (still 0 if the insert failed),
                ' saved, and cleared; the rest, and in update mode all of them, are stored by the
                ' final flush at the end.
                If (logsList.Any()) Then
                    For Each item In logsList
                        item.DocID = docIdNum
                    Next
                    ConversionLogProvider.StoreConversionLogs(logsList)
                    logsList.Clear()
                End If
            End If

            ' The death record is tied to the found id in update mode or the new id in add mode;
            ' if neither was obtained, docIdNum is still 0 and no death record is stored or updated.
            deathValidator.setDocID(docIdNum)
            deathValidator.setRecordType("Death", logsList, convLog)
            deathValidator.setLastName(GetDataField(dataReader, deathLastNameField), logsList, convLog)
            deathValidator.setFirstName(GetDataField(dataReader, deathFirstNameField), logsList, convLog)
            deathValidator.setMiddleName(GetDataField(dataReader, deathMiddleNameField), logsList, convLog)
            deathValidator.setFatherName(GetDataField(dataReader, deathFatherNameField), logsList, convLog)
            deathValidator.setMotherName(GetDataField(dataReader, deathMotherNameField), logsList, convLog)
            deathValidator.setGender(GetDataField(dataReader, deathSexField), logsList, convLog)
            deathValidator.setSSN(GetDataField(dataReader, deathSSNField), logsList, convLog)
            deathValidator.setBirthDate(GetDataFieldAsDate(dataReader, deathDOBField, logsList, convLog), logsList, convLog)
            deathValidator.setDeathDate(GetDataFieldAsDate(dataReader, deathDODField, logsList, convLog), logsList, convLog)
            deathValidator.setCity(GetDataField(dataReader, deathCityField), logsList, convLog)
            deathValidator.setCounty(GetDataField(dataReader, deathCountyField), logsList, convLog)

            Dim birthAndDeathCol As BirthAndDeath
            ' Validate combines everything given to deathValidator, including the place, cemetery,
            ' plot and informant set earlier.
            birthAndDeathCol = deathValidator.Validate()

            If (processMode = "Update Records" AndAlso docIdNum > 0) Then
                Dim existingDeathRecord As BirthAndDeath
                ' In update mode the existing death record is found by document id and record type
                ' "Death", merged with the new values and saved.
                existingDeathRecord = DataController.BirthAndDeath.GetBirthAndDeath(docIdNum, "Death")
                existingDeathRecord = UpdateExistingDeathRecordFields(existingDeathRecord, birthAndDeathCol)
                DataController.BirthAndDeath.UpdateBirthAndDeath(existingDeathRecord)
            ElseIf (docIdNum > 0) Then
                DataController.BirthAndDeath.StoreBirthAndDeath(birthAndDeathCol)
            End If
        Catch ex As Exception
            ' Any exception ends this record with one log entry: document id 0, section Death, and
            ' the inner exception text when there is one. Entries already in logsList are
            ' stored by the final flush below, and the caller proceeds normally.
            WriteConversionLog(0, convLog.DocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty), "Exception occurred creating death record", ConversionSections.Death.ToString(), EventType.Exception.ToString())
        End Try

        ' Final flush: the logs still in the list get this record's docIdNum and are stored, so
        ' none are lost or carried over to the next record.
        If (logsList.Any()) Then
            For Each item In logsList
                item.DocID = docIdNum
            Next
            ConversionLogProvider.StoreConversionLogs(logsList)
            logsList.Clear()
        End If
    End Sub

End Module
