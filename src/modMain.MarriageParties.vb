' Converts marriage application records from a source OleDb/ODBC database into the destination
' store, together with the parties and their parents. Each routine reads one source row through a
' reader, passes every column to a validator setter, calls Validate to get a domain object and
' hands that object to a DataController store method. Conversion problems go into a shared
' logsList, which each party routine writes through ConversionLogProvider and then clears, so the
' caller's list is emptied as a side effect. ConvertAcclaimMarriageApplications drives the
' application loop: it resolves an instrument number per row, creates the document and then links
' or creates the matching MarriageLicenses row under that number.
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Math
Imports Microsoft.Office.Interop
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController
Imports System.Transactions
Imports ConversionReview
Imports MarriagePartiesValidator

Partial Module modMain

#Region "Marriage Application Fields"

    'Marriage party fields

    ' Marriage party mother fields

    ' Marriage party father fields
#End Region

    ''' <summary>
    ''' Builds and stores one marriage party from the current reader row and returns the new
    ''' MarriageParties record ID, or 0 after an exception. The reader must already be positioned on
    ''' a row, because every field is read from it without calling Read.
    ''' </summary>
    Function ProcessMarriageParties(ByVal odbcDataReader As OdbcDataReader, ByVal sqlDestConnection As SqlClient.SqlConnection, ByVal count As Integer, ByVal total As Integer, _
                              ByVal logsList As List(Of ConversionLog), ByVal licenseId As Integer?, ByVal type As MarriagePartiesValidator.Type) As Integer

        ' LicenseNo and DocID are not changed anywhere in this function, so the exception log
        ' below always records a DocID of 0 and an empty document number.
        Dim LicenseNo As String = String.Empty
        Dim DocID As Integer = 0

        ' This one log object serves as a template for every setter call below; its section is
        ' AcclaimMarriageLic, while the exception entry uses the MarriageParties section.
        Dim MarriagePartiesConversionLog As New ConversionLog()
        MarriagePartiesConversionLog.ConversionSection = [Enum].GetName(GetType(ConversionSections), ConversionSections.AcclaimMarriageLic)

        Dim pValidator As New MarriagePartiesValidator()

        Try
            ' licenseId is nullable and is passed on unchanged; nothing here checks it for Nothing
            ' before storing.
            pValidator.setLicenseID(licenseId)
            pValidator.setType(type)
            ' Text columns are read raw with GetDataField; each setter also gets the shared log
            ' list and template so it can add entries of its own.
            pValidator.setFirstName(GetDataField(odbcDataReader, marriagePartyFirstNameField), logsList, MarriagePartiesConversionLog)
            pValidator.setMiddleName(GetDataField(odbcDataReader, marriagePartyMiddleNameField), logsList, MarriagePartiesConversionLog)
            pValidator.setLastName(GetDataField(odbcDataReader, marriagePartyLastNameField), logsList, MarriagePartiesConversionLog)
            pValidator.setSuffix(GetDataField(odbcDataReader, marriagePartySuffixNameField), logsList, MarriagePartiesConversionLog)
            pValidator.setAltFirstName(GetDataField(odbcDataReader, marriagePartyAltFirstNameField), logsList, MarriagePartiesConversionLog)
            pValidator.setAltMiddleName(GetDataField(odbcDataReader, marriagePartyAltMiddleNameField), logsList, MarriagePartiesConversionLog)
            pValidator.setAltLastName(GetDataField(odbcDataReader, marriagePartyAltLastNameField), logsList, MarriagePartiesConversionLog)
            pValidator.setSSN(GetDataField(odbcDataReader, marriagePartySSNField), logsList, MarriagePartiesConversionLog)
            pValidator.setBirthName(GetDataField(odbcDataReader, marriagePartyBirthNameField), logsList, MarriagePartiesConversionLog)
            pValidator.setMaidenName(GetDataField(odbcDataReader, marriagePartyMaidenNameField), logsList, MarriagePartiesConversionLog)
            ' A blank place-of-birth value gives 0; a non-numeric one gives 0 and is logged.
            pValidator.setPOB(GetDataFieldAsInteger(odbcDataReader, marriagePartyPOBStateField, logsList, MarriagePartiesConversionLog), logsList, MarriagePartiesConversionLog)
            pValidator.setBirthplace(GetDataField(odbcDataReader, marriagePartyBirthplaceCityField), logsList, MarriagePartiesConversionLog)
            pValidator.setStreet(GetDataField(odbcDataReader, marriagePartyStreetField), logsList, MarriagePartiesConversionLog)
            pValidator.setCity(GetDataField(odbcDataReader, marriagePartyCityField), logsList, MarriagePartiesConversionLog)
            pValidator.setZip(GetDataField(odbcDataReader, marriagePartyZipField), logsList, MarriagePartiesConversionLog)
            pValidator.setResidenceCounty(GetDataField(odbcDataReader, marriagePartyResidenceCountyField), logsList, MarriagePartiesConversionLog)
            pValidator.setPrevMarriageLocation(GetDataField(odbcDataReader, marriagePartyPrevMarriageLocationField), logsList, MarriagePartiesConversionLog)
            pValidator.setApproximateEndDate(GetDataField(odbcDataReader, marriagePartyApproximateEndDateField), logsList, MarriagePartiesConversionLog)
            pValidator.setFelonyLocation(GetDataField(odbcDataReader, marriagePartyFelonyLocationField), logsList, MarriagePartiesConversionLog)
            pValidator.setCourtType(GetDataField(odbcDataReader, marriagePartyCourtTypeField), logsList, MarriagePartiesConversionLog)
            pValidator.setProofDescription(GetDataField(odbcDataReader, marriagePartyProofDescriptionField), logsList, MarriagePartiesConversionLog)
            pValidator.setBirthCounty(GetDataField(odbcDataReader, marriagePartyBirthCountyField), logsList, MarriagePartiesConversionLog)
            pValidator.setBirthCity(GetDataField(odbcDataReader, marriagePartyBirthCityField), logsList, MarriagePartiesConversionLog)
            pValidator.setTelephoneNumber(GetDataField(odbcDataReader, marriagePartyTelephoneField), logsList, MarriagePartiesConversionLog)
            pValidator.setEmailAddress(GetDataField(odbcDataReader, marriagePartyEmailAddressField), logsList, MarriagePartiesConversionLog)
            pValidator.setPreviousPartner(GetDataField(odbcDataReader, marriagePartyPreviousPartnerField), logsList, MarriagePartiesConversionLog)
            ' setState alone among the party setters receives the destination connection, and its
            ' value is read as an integer rather than text.
            pValidator.setState(GetDataFieldAsInteger(odbcDataReader, marriagePartyStateField, logsList, MarriagePartiesConversionLog), sqlDestConnection, logsList, MarriagePartiesConversionLog)
            pValidator.setProofTypeID(GetDataFieldAsInteger(odbcDataReader, marriagePartyProofTypeIDField, logsList, MarriagePartiesConversionLog), logsList, MarriagePartiesConversionLog)
            ' setRaceID, setMarriageCount, setCollege and setEducation take no log list, so for
            ' these fields only the integer read itself can add a log entry.
            pValidator.setRaceID(GetDataFieldAsInteger(odbcDataReader, marriagePartyRaceIDField, logsList, MarriagePartiesConversionLog))
            pValidator.setEndReasonID(GetDataFieldAsInteger(odbcDataReader, marriagePartyMaritalStatusField, logsList, MarriagePartiesConversionLog), logsList, MarriagePartiesConversionLog)
            pValidator.setMarriageCount(GetDataFieldAsInteger(odbcDataReader, marriagePartyMarriageCountField, logsList, MarriagePartiesConversionLog))
            pValidator.setCollege(GetDataFieldAsInteger(odbcDataReader, marriagePartyCollegeField, logsList, MarriagePartiesConversionLog))
            pValidator.setEducation(GetDataFieldAsInteger(odbcDataReader, marriagePartyEducationField, logsList, MarriagePartiesConversionLog))
            pValidator.setGender(GetDataField(odbcDataReader, marriagePartyGenderField), logsList, MarriagePartiesConversionLog)
            pValidator.setProofAge(GetDataFieldAsInteger(odbcDataReader, marriagePartyProofAgeField, logsList, MarriagePartiesConversionLog), logsList, MarriagePartiesConversionLog)
            pValidator.setClassification(GetDataFieldAsInteger(odbcDataReader, marriagePartyClassificationField, logsList, MarriagePartiesConversionLog), logsList, MarriagePartiesConversionLog)
            ' Dates come from GetDataFieldAsDate, which logs through the template; setDOB and
            ' setDateEnded themselves take no log list.
            pValidator.setDOB(GetDataFieldAsDate(odbcDataReader, marriagePartyDOBField, logsList, MarriagePartiesConversionLog))
            pValidator.setDateEnded(GetDataFieldAsDate(odbcDataReader, marriagePartyDateEndedField, logsList, MarriagePartiesConversionLog))
            ' Flag columns go through GetDataFieldAsBoolean. Every boolean setter except
            ' setHasFelonyConviction also receives the log list.
            pValidator.setHasFelonyConviction(GetDataFieldAsBoolean(odbcDataReader, marriagePartyHasFelonyConvictionField, logsList, MarriagePartiesConversionLog))
            pValidator.setIsFirstMarriage(GetDataFieldAsBoolean(odbcDataReader, marriagePartyIsFirstMarriageField, logsList, MarriagePartiesConversionLog), logsList, MarriagePartiesConversionLog)
            pValidator.setOtherNotMarried(GetDataFieldAsBoolean(odbcDataReader, marriagePartyOtherMarriedField, logsList, MarriagePartiesConversionLog), logsList, MarriagePartiesConversionLog)
            pValidator.setVoluntaryContribution(GetDataFieldAsBoolean(odbcDataReader, marriagePartyVoluntaryContributionField, logsList, MarriagePartiesConversionLog), logsList, MarriagePartiesConversionLog)
            pValidator.setEitherMarried(GetDataFieldAsBoolean(odbcDataReader, marriagePartyEitherMarriedField, logsList, MarriagePartiesConversionLog), logsList, MarriagePartiesConversionLog)
            pValidator.setRelatedToApplicant(GetDataFieldAsBoolean(odbcDataReader, marriagePartyRelatedToApplicantField, logsList, MarriagePartiesConversionLog), logsList, MarriagePartiesConversionLog)
            pValidator.setDelinquentSupport(GetDataFieldAsBoolean(odbcDataReader, marriagePartyDelinquentSupportField, logsList, MarriagePartiesConversionLog), logsList, MarriagePartiesConversionLog)
            pValidator.setDivorcedLast30(GetDataFieldAsBoolean(odbcDataReader, marriagePartyDivorcedLast30Field, logsList, MarriagePartiesConversionLog), logsList, MarriagePartiesConversionLog)

            ' The instance created by New is immediately replaced by the object Validate returns,
            ' so only the validator's result is stored.
            Dim pParty As New Domain.MarriageParty
            pParty = pValidator.Validate()

            ' If storing throws, the Catch below logs the message and no record ID is returned.
            DataController.MarriageParty.StoreMarriageParties(pParty)


            ' The ID is read from the MarriageParties table after the store. Returning from inside
            ' Try skips the log flush below, so entries the setters added on success stay in
            ' logsList until a later flush.
            Return GetNewRecordID(sqlDestConnection, "MarriageParties")

        Catch ex As Exception
            ' A fresh log replaces the template so field values set by the setters are not carried
            ' into the exception entry; only ex.Message is kept, and the inner exception is left
            ' empty.
            MarriagePartiesConversionLog = New ConversionLog()
            MarriagePartiesConversionLog.DocID = DocID
            MarriagePartiesConversionLog.DocNumber = LicenseNo
            MarriagePartiesConversionLog.OriginalValue = String.Empty
            MarriagePartiesConversionLog.NewValue = String.Empty
            MarriagePartiesConversionLog.Exception = ex.Message
            MarriagePartiesConversionLog.InnerException = String.Empty
            MarriagePartiesConversionLog.Comment = "Exception occurred writing party record"
            MarriagePartiesConversionLog.ConversionSection = [Enum].GetName(GetType(ConversionSections), ConversionSections.MarriageParties)
            MarriagePartiesConversionLog.Type = [Enum].GetName(GetType(EventType), EventType.Exception)
            logsList.Add(MarriagePartiesConversionLog)
        End Try

        ' Runs only after an exception, because the success path has already returned. It writes
        ' every pending entry, including those left by setters, and clears the caller's list.
        If logsList.Any() Then
            ConversionLogProvider.StoreConversionLogs(logsList)
            logsList.Clear()
        End If

        ' Reached only through the Catch path, so a caller can treat 0 as "no party stored".
        Return 0
    End Function

    ''' <summary>
    ''' Builds a mother and a father record for one party from the current reader row and stores
    ''' both in a single call. partyID must be the ID of an existing party, since both parents are
    ''' tied to it.
    ''' </summary>
    Sub ProcessMarriagePartiesParents(ByVal odbcDataReader As OdbcDataReader, ByVal sqlDestConnection As SqlClient.SqlConnection, ByVal count As Integer, ByVal total As Integer, _
                                  ByVal logsList As List(Of ConversionLog), ByVal partyID As Integer)

        Dim LicenseNo As String = String.Empty
        Dim DocID As Integer = 0

        Dim MarriagePartiesConversionLog As New ConversionLog()
        MarriagePartiesConversionLog.ConversionSection = [Enum].GetName(GetType(ConversionSections), ConversionSections.AcclaimMarriageLic)

        Dim parentsList As New List(Of Domain.MarriagePartyParent)

        Try
            'we need to store the parents now.
            Dim motherValidator As New MarriagePartyParentsValidator

            ' Both validators receive the same partyID; only the Type value and the source columns
            ' differ between mother and father.
            motherValidator.setPartyID(partyID)
            motherValidator.setType(MarriagePartyParentsValidator.Type.Mother)
            motherValidator.setFullName(GetDataField(odbcDataReader, marriagePartyMotherFullNameField), logsList, MarriagePartiesConversionLog)
            motherValidator.setFirstName(GetDataField(odbcDataReader, marriagePartyMotherFirstNameField), logsList, MarriagePartiesConversionLog)
            motherValidator.setMiddleName(GetDataField(odbcDataReader, marriagePartyMotherMiddleNameField), logsList, MarriagePartiesConversionLog)
            motherValidator.setLastName(GetDataField(odbcDataReader, marriagePartyMotherLastNameField), logsList, MarriagePartiesConversionLog)
            motherValidator.setMaidenName(GetDataField(odbcDataReader, marriagePartyMotherMaidenNameField), logsList, MarriagePartiesConversionLog)
            ' Unlike the party's place of birth, a parent's POB and state are passed as text
            ' together with the destination connection.
            motherValidator.setPOB(GetDataField(odbcDataReader, marriagePartyMotherPOBField), sqlDestConnection, logsList, MarriagePartiesConversionLog)
            motherValidator.setLocation(GetDataField(odbcDataReader, marriagePartyMotherLocationField), logsList, MarriagePartiesConversionLog)
            motherValidator.setAddress(GetDataField(odbcDataReader, marriagePartyMotherAddressField), logsList, MarriagePartiesConversionLog)
            motherValidator.setCity(GetDataField(odbcDataReader, marriagePartyMotherCityField), logsList, MarriagePartiesConversionLog)
            motherValidator.setState(GetDataField(odbcDataReader, marriagePartyMotherStateField), sqlDestConnection, logsList, MarriagePartiesConversionLog)
            motherValidator.setZip(GetDataField(odbcDataReader, marriagePartyMotherZipField), logsList, MarriagePartiesConversionLog)

            ' Validate's result replaces the New instance; the mother is added to the list before
            ' the father.
            Dim mother As New Domain.MarriagePartyParent
            mother = motherValidator.Validate()
            parentsList.Add(mother)

            ' The father is built exactly like the mother, from the father columns, through a
            ' separate validator instance.
            Dim fatherValidator As New MarriagePartyParentsValidator

            fatherValidator.setPartyID(partyID)
            fatherValidator.setType(MarriagePartyParentsValidator.Type.Father)
            fatherValidator.setFullName(GetDataField(odbcDataReader, marriagePartyFatherFullNameField), logsList, MarriagePartiesConversionLog)
            fatherValidator.setFirstName(GetDataField(odbcDataReader, marriagePartyFatherFirstNameField), logsList, MarriagePartiesConversionLog)
            fatherValidator.setMiddleName(GetDataField(odbcDataReader, marriagePartyFatherMiddleNameField), logsList, MarriagePartiesConversionLog)
            fatherValidator.setLastName(GetDataField(odbcDataReader, marriagePartyFatherLastNameField), logsList, MarriagePartiesConversionLog)
            fatherValidator.setMaidenName(GetDataField(odbcDataReader, marriagePartyFatherMaidenNameField), logsList, MarriagePartiesConversionLog)
            fatherValidator.setPOB(GetDataField(odbcDataReader, marriagePartyFatherPOBField), sqlDestConnection, logsList, MarriagePartiesConversionLog)
            fatherValidator.setLocation(GetDataField(odbcDataReader, marriagePartyFatherLocationField), logsList, MarriagePartiesConversionLog)
            fatherValidator.setAddress(GetDataField(odbcDataReader, marriagePartyFatherAddressField), logsList, MarriagePartiesConversionLog)
            fatherValidator.setCity(GetDataField(odbcDataReader, marriagePartyFatherCityField), logsList, MarriagePartiesConversionLog)
            fatherValidator.setState(GetDataField(odbcDataReader, marriagePartyFatherStateField), sqlDestConnection, logsList, MarriagePartiesConversionLog)
            fatherValidator.setZip(GetDataField(odbcDataReader, marriagePartyFatherZipField), logsList, MarriagePartiesConversionLog)

            Dim father As New Domain.MarriagePartyParent
            father = fatherValidator.Validate()
            ' Both parents are collected before anything is stored, so an exception while building
            ' either one leaves neither parent stored.
            parentsList.Add(father)

            'now store those parents.
            DataController.MarriagePartyParent.StoreMarriagePartyParents(parentsList)

        Catch ex As Exception
            ' Same exception entry as for a party, with a parent-specific comment; DocID and
            ' DocNumber stay at 0 and empty.
            MarriagePartiesConversionLog = New ConversionLog()
            MarriagePartiesConversionLog.DocID = DocID
            MarriagePartiesConversionLog.DocNumber = LicenseNo
            MarriagePartiesConversionLog.OriginalValue = String.Empty
            MarriagePartiesConversionLog.NewValue = String.Empty
            MarriagePartiesConversionLog.Exception = ex.Message
            MarriagePartiesConversionLog.InnerException = String.Empty
            MarriagePartiesConversionLog.Comment = "Exception occurred writing party parent record"
            MarriagePartiesConversionLog.ConversionSection = [Enum].GetName(GetType(ConversionSections), ConversionSections.MarriageParties)
            MarriagePartiesConversionLog.Type = [Enum].GetName(GetType(EventType), EventType.Exception)
            logsList.Add(MarriagePartiesConversionLog)
        End Try

        ' Because this Sub has no early return, pending log entries are written and the list
        ' cleared on both the success and the exception path.
        If logsList.Any Then
            ConversionLogProvider.StoreConversionLogs(logsList)
            logsList.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Converts the selected marriage application rows: counts them for progress, then creates a
    ''' document for each row and links or creates the MarriageLicenses row whose LicenseNumber
    ''' equals the resolved instrument number. conSrc must be an open OleDb connection, because
    ''' ExecuteScalar and ExecuteReader do not open it.
    ''' </summary>
    Public Sub ConvertAcclaimMarriageApplications(ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection)
        Dim dt As New DataTable
        'initiate connection objects
        Dim sQry As String = String.Empty
        Dim oCmd As New SqlClient.SqlCommand
        Dim sLicNumber As String = String.Empty, deptImageList As String

        Dim InstrumentsDBDictionary As Dictionary(Of Integer, String)

        ' Declared without a type, these variables are Object, so calls on them are late-bound at
        ' run time; they are assigned OleDb objects below.
        Dim oCmdGetMaCount

        Dim NewDocID As Integer
        Dim totalCount As Integer = 0
        Dim status As Status
        deptImageList = frmMain.cboDeptImageList.Text

        Dim MarriageLicConversionLog As New ConversionLog()

        Dim odbcDataReader As OleDbDataReader
        Dim odbcCommand, instrNoCommand
        Dim odbcAdapter

        Dim logsList As New List(Of ConversionLog)

        ' The instrument lookup is loaded once from the source before the loop and passed to every
        ' per-row call.
        InstrumentsDBDictionary = loadInstrumentsFromDocTypeTable(conSrc)
        odbcCommand = New OleDbCommand
        instrNoCommand = New OleDbCommand
        oCmdGetMaCount = New OleDbCommand
        odbcAdapter = New OleDbDataAdapter

        ' All three source commands share conSrc, so the count query, the main reader and the
        ' per-row instrument lookups run on the same connection.
        odbcCommand.Connection = conSrc
        instrNoCommand.Connection = conSrc
        oCmdGetMaCount.Connection = conSrc


        oCmd.Connection = sqlDestConnection

        ' The bulk checkbox selects a fixed older date range; otherwise only rows recorded from a
        ' later date onward are taken. Both forms skip expunged and sealed items, splice the
        ' doc-type list into the IN clause and order by TransactionItemId.
        If frmMain.chkBulkConversion.Checked Then
            sQry = "SELECT * FROM tblTransactionItem " & _
        " Where RecordDate >= '09/24/2012' and RecordDate < '01/01/2016' " & _
        " And IsExpunged = 0 and IsSealed = 0 and DocTypeId in (" + acclaimMarrAppDocTypesToConvert + ") " & _
        " ORDER BY TransactionItemId "
        Else
            sQry = "SELECT * FROM tblTransactionItem " & _
        " Where RecordDate >= '01/01/2016' " & _
        " And IsExpunged = 0 and IsSealed = 0 and DocTypeId in (" + acclaimMarrAppDocTypesToConvert + ") " & _
        " ORDER BY TransactionItemId "
        End If
        ' The main query is fixed here and reused for both the DataTable count and the reader
        ' below.
        odbcCommand.CommandText = sQry


        ' The total comes from a COUNT(*) with the same filter when the app is network-deployed or
        ' the DataTable option is off; otherwise it is the row count of a fully loaded DataTable.
        If Deployment.Application.ApplicationDeployment.IsNetworkDeployed Or frmMain.chkDataTable.Checked = False Then
            If frmMain.chkBulkConversion.Checked Then
                sQry = "SELECT COUNT(*) FROM tblTransactionItem " & _
                " Where RecordDate >= '09/24/2012' and RecordDate < '01/01/2016' " & _
                " And IsExpunged = 0 and IsSealed = 0 and DocTypeId in (" + acclaimMarrAppDocTypesToConvert + ") "
            Else
                sQry = "SELECT COUNT(*) FROM tblTransactionItem " & _
                " Where RecordDate >= '01/01/2016' " & _
                " And IsExpunged = 0 and IsSealed = 0 and DocTypeId in (" + acclaimMarrAppDocTypesToConvert + ") "
            End If
            oCmdGetMaCount.CommandText = sQry
            ' Concatenating with an empty string before Val turns a Nothing or DBNull result into
            ' 0 instead of throwing.
            totalCount = Val(oCmdGetMaCount.ExecuteScalar & "")
        Else
            odbcAdapter.SelectCommand = odbcCommand
            ' A CommandTimeout of 0 removes the time limit. The table is loaded only for its row
            ' count; the reader below runs the same query again.
            odbcAdapter.SelectCommand.CommandTimeout = 0
            odbcAdapter.Fill(dt)

            totalCount = dt.Rows.Count
        End If

        ' Status is sized with the total and advanced once for each row read, which drives the
        ' progress display.
        status = New Status(totalCount)

        odbcDataReader = odbcCommand.executeReader

        Dim instrNo As String, documentType As String
        Dim transactionId As Integer, transItemId As Integer
        Dim NewLicenseID As Integer
        ' The cancel checkbox is checked before every row. Because VB's And does not
        ' short-circuit, Read is still called on the row where cancel is first seen.
        While (odbcDataReader.Read() = True) And frmMain.CheckBoxCancel.Checked = False
            status.incrementCount()
            ' This two-argument overload reads the IDs without any log list.
            transItemId = GetDataFieldAsInteger(odbcDataReader, sTransactionItemIdField)
            transactionId = GetDataFieldAsInteger(odbcDataReader, sTransactionIdField)
            ' This finds an instrument number from any item in
            ' the same transaction. The SQL <> '' test also excludes nulls. When several items
            ' match, ExecuteScalar takes the first row.
            sQry = "SELECT instrumentNumber FROM tblTransactionItem WHERE transactionId = " & transactionId & " And instrumentNumber <> '' "
            instrNoCommand.CommandText = sQry

            instrNo = instrNoCommand.ExecuteScalar()
            ' With no instrument number in the transaction, a fallback is built from the item ID
            ' and the DocType prefix: item 42 with a DocType starting with "CU" gives "CU-42", and
            ' any other DocType gives "ML-42".
            If String.IsNullOrEmpty(instrNo) Then
                documentType = GetDataField(odbcDataReader, "DocType")
                If documentType.StartsWith("CU") Then
                    instrNo = "CU" & "-" & transItemId
                Else
                    instrNo = "ML" & "-" & transItemId
                End If
            End If
            ' A returned document ID of 0 or less skips all license linking for this row.
            NewDocID = ProcessAcclaimMarriageApplications(odbcDataReader, instrNo, sqlDestConnection, status, logsList, InstrumentsDBDictionary)

            If NewDocID > 0 Then
                Dim oCmd1 As New SqlClient.SqlCommand
                oCmd1.Connection = sqlDestConnection
                Dim licenseSql As String
                ' The instrument number doubles as the license number, and it is passed as a
                ' parameter rather than concatenated into the SQL.
                licenseSql = "select LicenseID from MarriageLicenses Where LicenseNumber = @LicenseNumber"

                oCmd1.CommandText = licenseSql
                oCmd1.Parameters.AddWithValue("@LicenseNumber", instrNo)

                ' Val of the scalar joined with an empty string yields 0 when no license matches.
                NewLicenseID = Val(oCmd1.ExecuteScalar & String.Empty)

                ' An existing license keeps its data and is only pointed at the new document. Both
                ' values are integers concatenated into the SQL.
                If NewLicenseID > 0 Then
                    licenseSql = "Update MarriageLicenses set DocId = " & NewDocID & " Where LicenseID = " & NewLicenseID
                    oCmd1.CommandText = licenseSql
                    oCmd1.ExecuteNonQuery()
                Else
                    ' With no matching license, a new one is built from this row's columns and
                    ' tied to the new document and instrument number.
                    Dim licenseValidator As New MarriageLicensesValidator
                    licenseValidator.setDocID(NewDocID)
                    licenseValidator.setLicenseNumber(instrNo)
                    ' The record date fills both the recorded date and the application date.
                    Dim recDate As Date = GetDataFieldAsDate(odbcDataReader, recordDateField, logsList, MarriageLicConversionLog)
                    licenseValidator.setRecordedDate(recDate, logsList, MarriageLicConversionLog)
                    licenseValidator.setApplicationDate(recDate, logsList, MarriageLicConversionLog)
                    licenseValidator.setMailToStreet(GetDataField(odbcDataReader, marriageMailtoStreetField), logsList, MarriageLicConversionLog)
                    licenseValidator.setMailToCity(GetDataField(odbcDataReader, marriageMailToCityField), logsList, MarriageLicConversionLog)

                    ' The mail-to state is read as an abbreviation and converted to a numeric code
                    ' on the destination connection before it reaches the validator.
                    Dim state As String = GetDataField(odbcDataReader, marriageMailToStateField)
                    Dim stateCode As Integer = GetStateCodeFromAbbrev(sqlDestConnection, state)
                    licenseValidator.setMailToState(stateCode, sqlDestConnection, logsList, MarriageLicConversionLog)
                    licenseValidator.setMailToZip(GetDataField(odbcDataReader, marriageMailToZipField), logsList, MarriageLicConversionLog)
                    ' The raw marriage type column is mapped through GetCeremonyType before
                    ' validation; setMaritalStatus below receives the raw status with no log list.
                    Dim marriageType As String = GetCeremonyType(GetDataField(odbcDataReader, marriageTypeField))
                    licenseValidator.setMarriageType(marriageType, logsList, MarriageLicConversionLog)
                    licenseValidator.setMaritalStatus(GetDataField(odbcDataReader, marriageStatusField))

                    Dim newLicense As New Domain.MarriageLicense
                    newLicense = licenseValidator.Validate()
                    DataController.MarriageLicense.StoreLicense(newLicense)
                End If
                ' A new command is created and disposed for each row, so the @LicenseNumber
                ' parameter never builds up across iterations.
                oCmd1.Dispose()
            End If
        End While

        ' The reader is closed before its command is disposed; conSrc and sqlDestConnection stay
        ' open for the caller.
        odbcDataReader.Close()
        odbcCommand.Dispose()
        oCmd.Dispose()
    End Sub
End Module
