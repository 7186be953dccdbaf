Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController

Partial Module modMain

    ''' <summary>
    ''' Builds one MarriageLicensesValidator from the current legacy row by reading each field with
    ''' a GetDataField helper and handing the value to a matching setter. Most helpers and setters
    ''' receive logsList and logTemplate, so problems found while reading or checking a field are
    ''' added to one shared list. Once every field is set, the gathered logs are stamped with the
    ''' document ID, stored in one call, and the list is cleared so the caller can reuse it for the
    ''' next record.
    ''' </summary>
    Function ProcessMainMarriageValidator(ByVal dataReader As Object, ByVal iDocID As Integer, _
                               ByVal licenseNumber As String, ByVal marriageDate As DateTime, ByVal sqlDestConnection As SqlConnection, _
                               ByVal logTemplate As ConversionStorage.Domain.ConversionLog, ByVal logsList As List(Of ConversionLog)) As MarriageLicensesValidator
        Dim marriageData As New MarriageLicensesValidator
        ' The document ID and license number are set first, and their setters take no log list.
        marriageData.setDocID(iDocID)
        marriageData.setLicenseNumber(licenseNumber)
        ' This integer is passed together with sqlDestConnection. The same happens for ceremony
        ' state, residence state, mail-to state and returned-by.
        marriageData.setRecordedBy(GetDataFieldAsInteger(dataReader, marriageRecordedByField, logsList, logTemplate), sqlDestConnection, logsList, logTemplate)
        marriageData.setRecordedByTitle(GetDataField(dataReader, marriageRecordedByTitleField), logsList, logTemplate)
        marriageData.setApplicationDate(GetDataFieldAsDate(dataReader, marriageAppDateField, logsList, logTemplate), logsList, logTemplate)
        ' The marriage date comes from the caller rather than from dataReader, and DEFAULT_DATE is
        ' passed along with it.
        marriageData.setMarriageDate(marriageDate, DEFAULT_DATE, logsList, logTemplate)
        marriageData.setCeremonyPerformedBy(GetDataField(dataReader, marriagePerformedByField), logsList, logTemplate)
        marriageData.setCeremonyCounty(GetDataField(dataReader, marriageCeremonyCountyField), logsList, logTemplate)
        marriageData.setCeremonyCity(GetDataField(dataReader, marriageCeremonyCityField), logsList, logTemplate)
        ' Ceremony state is read as text, while residence state and mail-to state below are read
        ' as integers.
        marriageData.setCeremonyState(GetDataField(dataReader, marriageCeremonyStateField), sqlDestConnection, logsList, logTemplate)
        marriageData.setMarriageType(GetDataField(dataReader, marriageTypeField), logsList, logTemplate)
        marriageData.setMarriageLocation(GetDataField(dataReader, marriageLocationField), logsList, logTemplate)
        marriageData.setIssueDate(GetDataFieldAsDate(dataReader, marriageIssuedDateField, logsList, logTemplate), logsList, logTemplate)
        marriageData.setIssuedByCounty(GetDataField(dataReader, marriageIssuedByCountyField), logsList, logTemplate)
        marriageData.setIssuedByTitle(GetDataField(dataReader, marriageIssuedByTitleField), logsList, logTemplate)
        marriageData.setResidenceStreet(GetDataField(dataReader, marriageResidenceStreetField), logsList, logTemplate)
        marriageData.setResidenceCity(GetDataField(dataReader, marriageResidenceCityField), logsList, logTemplate)
        marriageData.setResidenceState(GetDataFieldAsInteger(dataReader, marriageResidenceStateField, logsList, logTemplate), sqlDestConnection, logsList, logTemplate)
        marriageData.setResidenceZip(GetDataField(dataReader, marriageResidenceZipField), logsList, logTemplate)
        marriageData.setMailToStreet(GetDataField(dataReader, marriageMailtoStreetField), logsList, logTemplate)
        marriageData.setMailToCity(GetDataField(dataReader, marriageMailToCityField), logsList, logTemplate)
        marriageData.setMailToState(GetDataFieldAsInteger(dataReader, marriageMailToStateField, logsList, logTemplate), sqlDestConnection, logsList, logTemplate)
        marriageData.setMailToZip(GetDataField(dataReader, marriageMailToZipField), logsList, logTemplate)
        marriageData.setReturnedDate(GetDataFieldAsDate(dataReader, marriageReturnedDateField, logsList, logTemplate), logsList, logTemplate)
        marriageData.setReturnedBy(GetDataFieldAsInteger(dataReader, marriageReturnedByField, logsList, logTemplate), sqlDestConnection, logsList, logTemplate)
        marriageData.setReturnedByTitle(GetDataField(dataReader, marriageReturnedByTitleField), logsList, logTemplate)
        marriageData.setMaritalStatus(GetDataField(dataReader, marriageStatusField), logsList, logTemplate)
        ' The five-day waiver and counseling setters take no log list, so for these two fields
        ' only the boolean read can add a log.
        marriageData.setFiveDayWaiver(GetDataFieldAsBoolean(dataReader, marriageFiveDayWaiverField, logsList, logTemplate))
        marriageData.setHadCounseling(GetDataFieldAsBoolean(dataReader, marriageHadCounselingField, logsList, logTemplate))
        marriageData.setAreApplicantsRelated(GetDataFieldAsBoolean(dataReader, marriageAreApplicantsRelatedField, logsList, logTemplate), logsList, logTemplate)
        marriageData.setHowRelated(GetDataField(dataReader, marriageHowRelatedField), logsList, logTemplate)

        ' Logs are stored once per record, after every field has been read and set. Each log gets
        ' DocID = iDocID, which replaces any value it already held.
        If logsList.Any Then
            For Each log As ConversionLog In logsList
                log.DocID = iDocID
            Next
            ConversionLogProvider.StoreConversionLogs(logsList)
            ' Clearing after the store keeps this record's logs from being stored again with the
            ' next record. When no log was added, nothing is stored and the list is left
            ' untouched.
            logsList.Clear()
        End If

        ' The validator is returned whether or not problems were logged, so the return value alone
        ' does not show that any field failed its checks.
        Return marriageData
    End Function

End Module
