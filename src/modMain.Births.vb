Imports System.Data.SqlClient
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController
Imports ConversionReview


Partial Module modMain

	''' <summary>
	''' Converts the legacy birth row at the reader's current position. It builds and validates the
	''' common document fields, then takes one of two paths: insert a new document with its
	''' conversion key and instrument, or update the existing document and instrument found by
	''' number and department. Last, it stores the person-specific birth record. Problems collected
	''' in logsList are stamped with the resulting docID and saved before the method returns.
	''' </summary>
	Public Sub ProcessBirth(dataReader As IDataReader, ByVal sqlDestConnection As SqlConnection, status As Status, logsList As List(Of ConversionLog))

		Dim docValidator As New DocumentsValidator
		Dim recValidator As New BirthAndDeathValidator
		Dim action As String = String.Empty
		Dim deptID As Integer = 0
		Dim docID As Integer = 0
		Dim birthRecord As ConversionStorage.Domain.BirthAndDeath
		Dim document As ConversionStorage.Domain.Document
		Dim existingDocument As ConversionStorage.Domain.Document
		Dim docInstrument As ConversionStorage.Domain.DocumentInstrument
		Dim docInstrumentID As Integer
		Dim newInstrument As ConversionStorage.Domain.DocumentInstrument
		Dim instrumentKey As ConversionStorage.Domain.ConversionKey
		Dim docConversionLog As ConversionStorage.Domain.ConversionLog
		Dim newBirthAndDeath As ConversionStorage.Domain.BirthAndDeath
		Dim ex As Exception
		Dim tempConvLog As ConversionStorage.Domain.ConversionLog
		' Every validator and parse call below receives this entry, so its DocNumber is the
		' context attached to each logged problem; "Unknown" remains if reading the number throws.
		Dim docConversionLog2 As New ConversionStorage.Domain.ConversionLog With {.DocNumber = "Unknown"}
		docConversionLog2.ConversionSection = GlobalMethods.ConversionSections.AcclaimAlphaIndex.ToString()

		Dim docNum As String
		Dim book As String
		Dim volCert As String
		Dim pageNum As String
		Dim recordingDateTime As DateTime
		Dim amountCharged As Decimal = 0.0

		' Both variables refer to the same object, so the DocNumber assignments below also change
		' docConversionLog2.
		docConversionLog = docConversionLog2

		'GET COMMON FIELDS TO ALL DocTypes

		If frmMain.radAddDocs.Checked Then
			' Both later branches compare against these exact strings; if one text changed without
			' its comparisons, every row would go down the insert path.
			action = "Add Records"
		Else
			action = "Update Records"
		End If

		Try

			'Get Dept ID for DB insert
			deptID = GlobalMethods.GetDepartmentID(sqlDestConnection, BIRTH_DEPT_NAME)
			' The same department ID later scopes GetDocID, so an update only matches documents in
			' the birth department.
			docValidator.setDepartmentID(deptID)

			'docnum
			docNum = GlobalMethods.GetDataField(dataReader, birthRecNumField)
			' The raw number is put on the log first so that problems raised by cleanText refer to
			' the uncleaned value; afterward the log switches to the cleaned number.
			docConversionLog.DocNumber = docNum
			docNum = Cleaner.cleanText(docNum, logsList, docConversionLog)
			docValidator.setDocNumber(docNum)
			docConversionLog.DocNumber = docNum

			status.UpdateStatus("Converting Birth Cerificate " & docNum)

			recordingDateTime = GlobalMethods.GetDataFieldAsDateTime(dataReader, birthDateEnteredField, logsList, docConversionLog)
			docValidator.setRecordingDateTime(recordingDateTime, DEFAULT_DATE_TIME, logsList, docConversionLog)

			' Set exempts and rerecords
			docValidator.setExempt(False, logsList, docConversionLog)
			' Birth certificates are converted as neither exempt nor charged, whatever the source
			' row holds.
			docValidator.setCharged(False, logsList, docConversionLog)

			' Notes
			docValidator.setNotes(GlobalMethods.GetDataField(dataReader, birthDocCommentsField), logsList, docConversionLog)
			' Three separate setNotes calls carry the free comments, the labelled document type
			' and the labelled certificate number.
			docValidator.setNotes("DOCUMENT: " & GlobalMethods.GetDataField(dataReader, birthDocTypeField), logsList, docConversionLog)
			docValidator.setNotes("CERTIFICATE NUMBER: " & GlobalMethods.GetDataField(dataReader, birthCertNumField), logsList, docConversionLog)

			' Document Instrument Type
			docValidator.setInstrumentName(sqlDestConnection, If(Not String.IsNullOrEmpty(GlobalMethods.GetDataField(dataReader, birthDocTypeField)), GlobalMethods.GetDataField(dataReader, birthDocTypeField), "BIRTH CERTIFICATE"), logsList, docConversionLog)

			' Book and Page
			Dim hasPageBook As Boolean = False
			book = GlobalMethods.GetDataField(dataReader, birthDocBookField)
			pageNum = GlobalMethods.GetDataField(dataReader, birthDocPageField)
			volCert = GlobalMethods.GetDataField(dataReader, birthDocVolCertField)
			' When hasPageBook is True, book, page and volume are set only if the volume or page
			' has a value. Otherwise book and page are always set and the volume is not.
			If hasPageBook Then
				If Not String.IsNullOrEmpty(volCert) Or Not String.IsNullOrEmpty(pageNum) Then
					docValidator.setBook(book, logsList, docConversionLog)
					docValidator.setPage(pageNum, logsList, docConversionLog)
					docValidator.setVolume(volCert, logsList, docConversionLog)
				End If
			Else
				docValidator.setBook(book, logsList, docConversionLog)
				docValidator.setPage(pageNum, logsList, docConversionLog)
			End If

			docValidator.setDateReturned(GlobalMethods.GetDataFieldAsDate(dataReader, birthDocReturnDateField, logsList, docConversionLog), logsList, docConversionLog)

			' The return name and address lines go to the validator field by field, each sharing
			' the same log entry.
			docValidator.setReturnTo(GlobalMethods.GetDataField(dataReader, birthDocReturnToField), logsList, docConversionLog)
			docValidator.setReturnAdd1(GlobalMethods.GetDataField(dataReader, birthDocReturnAddress1Field), logsList, docConversionLog)
			docValidator.setReturnAdd2(GlobalMethods.GetDataField(dataReader, birthDocReturnAddress2Field), logsList, docConversionLog)
			docValidator.setReturnCity(GlobalMethods.GetDataField(dataReader, birthDocReturnCityField), logsList, docConversionLog)
			docValidator.setReturnState(GlobalMethods.GetDataField(dataReader, birthDocReturnStateField), logsList, docConversionLog)
			docValidator.setReturnZip(GlobalMethods.GetDataField(dataReader, birthDocReturnZipField), logsList, docConversionLog)

			'Pages
			docValidator.setPages(GlobalMethods.GetDataFieldAsInteger(dataReader, birthDocPagesField, logsList, docConversionLog), logsList, docConversionLog)


			'Validate -- common fields for all doctypes
			document = docValidator.Validate(logsList)

			' Update mode looks up the document by its cleaned number within the birth department;
			' a docID of 0 or less means no match, and only a log entry is written.
			If action = "Update Records" Then
				status.UpdateStatus("Updating existing Birth doc " & docNum)
				docID = GlobalMethods.GetDocID(sqlDestConnection, docNum, deptID)
				If (docID > 0) Then

					' The instrument ID is read before the document is rewritten and is used below
					' to load the instrument to merge.
					docInstrumentID = GlobalMethods.GetDocInstrumentID(sqlDestConnection, docID)

					'get existing doc in DB for updating
					existingDocument = Documents.GetDocument(docNum, deptID)

					' The freshly validated document is merged into the loaded one, and that
					' merged object is what gets saved.
					existingDocument = GlobalMethods.UpdateExistingDocFields(existingDocument, document)

					Documents.UpdateDocument(existingDocument)

					' Prepare new document instrument
					newInstrument = docValidator.ValidateDocInstrument(docID)

					' Update the doc instrument fields
					newInstrument.Book = GlobalMethods.GetDataField(dataReader, birthDocBookField)
					newInstrument.Page = GlobalMethods.GetDataField(dataReader, birthDocPageField)
					newInstrument.VolCert = GlobalMethods.GetDataField(dataReader, birthDocVolCertField)

					docInstrument = DocumentInstruments.GetDocInstrument(docInstrumentID)
					docInstrument = GlobalMethods.UpdateExistingDocInstrumentFields(docInstrument, newInstrument)
					DocumentInstruments.UpdateDocumentInstrument(docInstrument)

					' Receipt items and transactions are touched only for a positive charge, using
					' the existing document's receipt and the new instrument's ID.
					If (amountCharged > 0) Then
						GlobalMethods.UpdateConvertedReceiptItems(sqlDestConnection, docID, existingDocument.ReceiptID, newInstrument.InstrumentId, amountCharged)
						GlobalMethods.UpdateConvertedTransactions(sqlDestConnection, docID, existingDocument.ReceiptID, amountCharged)
					End If

				Else
					' docID stays 0 on this path: no birth record is stored or updated for it, and
					' the final log flush stamps 0.
					GlobalMethods.WriteConversionLog(0, _
						docConversionLog.DocNumber, "", "", _
						"Unable to find existing docId", _
						"No DocID found", _
						"Unable to find document docId to do update", _
						GlobalMethods.ConversionSections.AcclaimDocuments.ToString, _
						GlobalMethods.EventType.Invalid_Entry.ToString)   'invalid entry- no doc found
				End If
			Else

				' Insert record only if DB insert is successful
				If InsertDocRecord(sqlDestConnection, document) > 0 Then

					' Get new doc ID for reference
					docID = GlobalMethods.GetNewRecordID(sqlDestConnection, "Documents")

					' Store the conversion keys so we can update later if needed
					instrumentKey = New ConversionStorage.Domain.ConversionKey
					' The key pairs the new database ID with the cleaned legacy number, tagged
					' with department "Birth" and no attachment.
					instrumentKey.DocID = docID
					instrumentKey.DocumentID = docConversionLog.DocNumber
					instrumentKey.Department = "Birth"
					instrumentKey.AttachmentID = String.Empty
					ConversionStorage.DataController.ConversionKeyProvider.StoreConversionKey(instrumentKey)


					'STORE EXTRA INSTRUMENT INFO
					newInstrument = docValidator.ValidateDocInstrument(docID)

					' The instrument built for the new docID is stored, then an event log row is
					' inserted for the new document.
					DocumentInstruments.StoreDocumentInstrument(newInstrument)
					GlobalMethods.InsertEventLogs(sqlDestConnection, docID, docConversionLog.DocNumber, GlobalMethods.EventType.Insert_Record, 0)

				End If

				' In add mode, logs gathered during document validation are flushed here, stamped
				' with the new docID, or 0 if the insert returned nothing. Clearing the list keeps
				' the final flush from saving them twice.
				If logsList.Any Then

					For Each tempConvLog In logsList
						tempConvLog.DocID = docID
					Next

					ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logsList)
					logsList.Clear()
				End If

			End If

			' Module Specific fields

			recValidator.setDocID(docID)

			' The docID set just above, from the insert or the lookup, is what links this birth
			' record to its document.
			recValidator.setRecordType("Birth", logsList, docConversionLog)

			'LastName
			recValidator.setLastName(GlobalMethods.GetDataField(dataReader, birthLastNameField), logsList, docConversionLog)

			'FirstName
			recValidator.setFirstName(GlobalMethods.GetDataField(dataReader, birthFirstNameField), logsList, docConversionLog)

			'MiddleI
			recValidator.setMiddleName(GlobalMethods.GetDataField(dataReader, birthMiddleNameField), logsList, docConversionLog)

			'Father's Name
			recValidator.setFatherName(GlobalMethods.GetDataField(dataReader, birthFatherNameField), logsList, docConversionLog)

			'Mother's Name
			recValidator.setMotherName(GlobalMethods.GetDataField(dataReader, birthMotherNameField), logsList, docConversionLog)

			'Sex
			recValidator.setGender(GlobalMethods.GetDataField(dataReader, birthSexField), logsList, docConversionLog)

			'BirthDate
			recValidator.setBirthDate(GlobalMethods.GetDataFieldAsDate(dataReader, birthDOBField, logsList, docConversionLog), logsList, docConversionLog)

			'DeathDate
			recValidator.setDeathDate(GlobalMethods.GetDataFieldAsDate(dataReader, birthDODField, logsList, docConversionLog), logsList, docConversionLog)

			'City
			recValidator.setCity(GlobalMethods.GetDataField(dataReader, birthCityField), logsList, docConversionLog)

			'County
			recValidator.setCounty(GlobalMethods.GetDataField(dataReader, birthCountyField), logsList, docConversionLog)

			'Validate -- Module Specific fields
			newBirthAndDeath = recValidator.Validate()


			' Update mode loads the birth record by docID and type "Birth", merges the new values
			' into it and saves the result. Add mode stores the newly validated record directly.
			' Without a docID (no document found, or the insert failed) neither is done.
			If action = "Update Records" AndAlso docID > 0 Then

				birthRecord = ConversionStorage.DataController.BirthAndDeath.GetBirthAndDeath(docID, "Birth")
				birthRecord = GlobalMethods.UpdateExistingBirthRecordFields(birthRecord, newBirthAndDeath)

				ConversionStorage.DataController.BirthAndDeath.UpdateBirthAndDeath(birthRecord)

			ElseIf docID > 0 Then

				ConversionStorage.DataController.BirthAndDeath.StoreBirthAndDeath(newBirthAndDeath)

			End If


		Catch ex
			' Any failure skips the rest of this row, but writes already made stay in the
			' database. The logged number is the cleaned one if cleaning finished, the raw one if
			' cleanText threw, and "Unknown" if reading the field failed.
			GlobalMethods.WriteConversionLog(0, _
											 docConversionLog.DocNumber, _
											 String.Empty, _
											 String.Empty, _
											 ex.Message, _
											 If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), _
											 "Exception occurred creating birth record", _
											 GlobalMethods.ConversionSections.AcclaimAlphaIndex.ToString, _
											 GlobalMethods.EventType.Exception.ToString)
		End Try

		' Final flush: logs from birth-record validation, and in update mode all logs, get this
		' row's docID and are stored. The list is then cleared, so it is empty when the method
		' returns.
		If logsList.Any Then

			For Each tempConvLog In logsList
				tempConvLog.DocID = docID
			Next

			ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logsList)
			logsList.Clear()
		End If


	End Sub

End Module
