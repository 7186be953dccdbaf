Imports System.Data.SqlClient
Imports System.IO
Imports ConversionStorage
Imports ConversionStorage.Domain

''' <summary>
''' Shared helpers of the conversion: source row readers, destination look-ups and writes, logging
''' and the mappings used by the sections. Every look-up runs on the connection it is given.
''' </summary>
Partial Public Module GlobalMethods

    Public Enum ConversionSections
        AcclaimAlphaIndex
        AcclaimDocuments
        AcclaimImages
        AcclaimLegals
        AcclaimMarriageLic
        AcclaimNoDateMarriage
        AcclaimParties
        AcclaimRelated
        Brands
        Conversion
        Customers
        Death
        ImageSplits
        Instruments
        LFDailyRecordings
        LFDeaths
        LFDepositPlats
        LFGrantorGranteeIndex
        LFImages
        LFLegals
        LFLoadVolumeData
        LFMarriageApps
        LFMarriageLics
        LFMilitary
        LFMiscIndex
        LFOldMarrIndex
        LFOldMarriageLics
        LFParties
        LFPlats
        LFPropValData
        LFReceptionBooks
        LFWO29891
        Lookups
        MarriageParties
        Related
        Subdivisions
    End Enum

    ''' <summary>
    ''' Event types of the ConversionLog rows. Insert_Record is 1, the event type that
    ''' InsertEventLogs stores.
    ''' </summary>
    Public Enum EventType
        Start_Conversion
        Insert_Record
        Doc_Numbers_With_Spaces
        Duplicate_Doc_Numbers
        End_Conversion
        End_Section
        Exception
        File_Not_Found
        Invalid_Date
        Invalid_Entry
        Invalid_Subdivision
        No_Marriage_License_Found
        Old_Marriage_License_Name_Mismatch
        Start_Section
        Unexpected_DocType
    End Enum

    Public Enum CopyOrMoveImage
        Move
        CopySkip
        CopyOverwrite
    End Enum

    ''' <summary>
    ''' Raised when a source value has a form the conversion cannot take.
    ''' </summary>
    Public Class DataFormatException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ' Text logs opened and closed by frmMain.Convert.
    Public mLogFileFileStream As FileStream
    Public mLogFileStreamWriter As StreamWriter
    Public mDailyRecLogFileFileStream As FileStream
    Public mDailyRecLogFileStreamWriter As StreamWriter
    Public mDailyRecExistingLogFileFileStream As FileStream
    Public mDailyRecExistingLogFileStreamWriter As StreamWriter
    Public mWarning As Boolean

#Region "Source row readers"

    ''' <summary>
    ''' The field's value as read by name from any data reader; Nothing for DBNull or no field name.
    ''' </summary>
    Private Function GetDataValue(ByVal reader As Object, ByVal fieldName As String) As Object
        If String.IsNullOrEmpty(fieldName) Then Return Nothing
        Dim value As Object = CType(reader, IDataRecord).Item(fieldName)
        If IsDBNull(value) Then Return Nothing
        Return value
    End Function

    ''' <summary>
    ''' The field's value as text; "" for DBNull and for an empty field name.
    ''' </summary>
    Public Function GetDataField(ByVal reader As Object, ByVal fieldName As String) As String
        Dim value As Object = GetDataValue(reader, fieldName)
        If value Is Nothing Then Return String.Empty
        Return value.ToString()
    End Function

    ''' <summary>
    ''' Adds a log built from logTemplate for a value that could not be read, when a list is given.
    ''' </summary>
    Private Sub LogInvalidValue(ByVal logsList As List(Of ConversionLog), ByVal logTemplate As ConversionLog, ByVal eType As EventType,
                                ByVal sFieldName As String, ByVal sValue As String)
        LogChange(logsList, logTemplate, eType.ToString().Replace("_", " ") & " in field " & sFieldName, sValue, String.Empty, eType)
    End Sub

    ''' <summary>
    ''' The field as an Integer; 0 when empty or not a whole number (then logged). "12.00" is 12.
    ''' </summary>
    Public Function GetDataFieldAsInteger(ByVal reader As Object, ByVal fieldName As String, Optional ByVal logsList As List(Of ConversionLog) = Nothing,
                                          Optional ByVal logTemplate As ConversionLog = Nothing) As Integer
        Dim sValue As String = GetDataField(reader, fieldName).Trim()
        Dim dValue As Decimal = 0
        If sValue <> String.Empty AndAlso Not (Decimal.TryParse(sValue, dValue) AndAlso dValue = Decimal.Truncate(dValue)) Then
            LogInvalidValue(logsList, logTemplate, EventType.Invalid_Entry, fieldName, sValue)
            Return 0
        End If
        Return CInt(dValue)
    End Function

    ''' <summary>
    ''' The field as a Decimal; 0 when empty or not a number (then logged).
    ''' </summary>
    Public Function GetDataFieldAsDecimal(ByVal reader As Object, ByVal fieldName As String, Optional ByVal logsList As List(Of ConversionLog) = Nothing,
                                          Optional ByVal logTemplate As ConversionLog = Nothing) As Decimal
        Dim sValue As String = GetDataField(reader, fieldName).Trim()
        Dim dValue As Decimal = 0
        If sValue <> String.Empty AndAlso Not Decimal.TryParse(sValue, Globalization.NumberStyles.Any, Nothing, dValue) Then
            LogInvalidValue(logsList, logTemplate, EventType.Invalid_Entry, fieldName, sValue)
        End If
        Return dValue
    End Function

    ''' <summary>
    ''' The field as a Boolean: Y/YES/T/TRUE/1/-1 are True; empty, N/NO/F/FALSE/0 are False; anything
    ''' else is logged and False.
    ''' </summary>
    Public Function GetDataFieldAsBoolean(ByVal reader As Object, ByVal fieldName As String, Optional ByVal logsList As List(Of ConversionLog) = Nothing,
                                          Optional ByVal logTemplate As ConversionLog = Nothing) As Boolean
        Dim sValue As String = GetDataField(reader, fieldName).Trim()
        Select Case sValue.ToUpper()
            Case "Y", "YES", "T", "TRUE", "1", "-1"
                Return True
            Case "", "N", "NO", "F", "FALSE", "0"
                Return False
        End Select
        LogInvalidValue(logsList, logTemplate, EventType.Invalid_Entry, fieldName, sValue)
        Return False
    End Function

    ''' <summary>
    ''' The field as a date and time; Nothing when empty or not a date (then logged). sFormat, when
    ''' given, is the exact format of a text value.
    ''' </summary>
    Public Function GetDataFieldAsDateTime(ByVal reader As Object, ByVal fieldName As String, Optional ByVal logsList As List(Of ConversionLog) = Nothing,
                                           Optional ByVal logTemplate As ConversionLog = Nothing, Optional ByVal sFormat As String = "") As Date
        Dim value As Object = GetDataValue(reader, fieldName)
        If TypeOf value Is Date Then Return CDate(value)
        Return ParseDate(If(value, "").ToString(), fieldName, logsList, logTemplate, sFormat).GetValueOrDefault()
    End Function

    ''' <summary>
    ''' The field as a date without its time; Nothing when empty or not a date (then logged).
    ''' </summary>
    Public Function GetDataFieldAsDate(ByVal reader As Object, ByVal fieldName As String, Optional ByVal logsList As List(Of ConversionLog) = Nothing,
                                       Optional ByVal logTemplate As ConversionLog = Nothing, Optional ByVal sFormat As String = "") As Date
        Return GetDataFieldAsDateTime(reader, fieldName, logsList, logTemplate, sFormat).Date
    End Function

    ''' <summary>
    ''' Parses sText as a date (exactly as sFormat when one is given). Returns Nothing for empty
    ''' text, and for text that is not a date, which is also logged as an invalid date of sFieldName.
    ''' </summary>
    Public Function ParseDate(ByVal sText As String, ByVal sFieldName As String, ByVal logsList As List(Of ConversionLog),
                              ByVal logTemplate As ConversionLog, Optional ByVal sFormat As String = "") As Date?
        Dim dtValue As Date
        If String.IsNullOrWhiteSpace(sText) Then Return Nothing
        If String.IsNullOrEmpty(sFormat) Then
            If Date.TryParse(sText.Trim(), dtValue) Then Return dtValue
        ElseIf Date.TryParseExact(sText.Trim(), sFormat, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtValue) Then
            Return dtValue
        End If
        LogInvalidValue(logsList, logTemplate, EventType.Invalid_Date, sFieldName, sText)
        Return Nothing
    End Function

#End Region

#Region "Destination look-ups and writes"

    ''' <summary>
    ''' Runs sSql on con with the parameters given as name, value pairs; returns the first column
    ''' of the first row, or Nothing when there is no row or it is NULL.
    ''' </summary>
    Private Function QueryValue(ByVal con As SqlConnection, ByVal sSql As String, ByVal ParamArray nameValuePairs() As Object) As Object
        Dim cmd As New SqlCommand(sSql, con)
        For i As Integer = 0 To nameValuePairs.Length - 1 Step 2
            cmd.Parameters.AddWithValue(CStr(nameValuePairs(i)), If(nameValuePairs(i + 1), DBNull.Value))
        Next
        Dim result As Object = cmd.ExecuteScalar()
        cmd.Dispose()
        If IsDBNull(result) Then Return Nothing
        Return result
    End Function

    ''' <summary>
    ''' True when the destination has a table of this name.
    ''' </summary>
    Public Function HasConversionTable(ByVal con As SqlConnection, ByVal sTableName As String) As Boolean
        Return CInt(QueryValue(con, "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @tableName", "@tableName", sTableName)) > 0
    End Function

    ''' <summary>
    ''' Sets an option of the destination (table Options), adding it when missing.
    ''' </summary>
    Public Sub SetOption(ByVal sKey As String, ByVal sValue As String, ByVal con As SqlConnection)
        If CInt(QueryValue(con, "SELECT COUNT(*) FROM Options WHERE OptionKey = @key", "@key", sKey)) = 0 Then
            QueryValue(con, "INSERT INTO Options (OptionKey, OptionValue) VALUES (@key, @value)", "@key", sKey, "@value", sValue)
        Else
            QueryValue(con, "UPDATE Options SET OptionValue = @value WHERE OptionKey = @key", "@key", sKey, "@value", sValue)
        End If
    End Sub

    ''' <summary>
    ''' The id of the department with this name; the department is created when missing.
    ''' </summary>
    Public Function GetDepartmentID(ByVal con As SqlConnection, ByVal sDeptName As String) As Integer
        Dim iDeptID As Integer = CInt(QueryValue(con, "SELECT MIN(DepartmentID) FROM Departments WHERE DepartmentName = @name", "@name", sDeptName))
        If iDeptID = 0 Then
            iDeptID = CInt(QueryValue(con, "INSERT INTO Departments (DepartmentName) VALUES (@name); SELECT SCOPE_IDENTITY()", "@name", sDeptName))
        End If
        Return iDeptID
    End Function

    ''' <summary>
    ''' The department of an instrument; 0 when it has none.
    ''' </summary>
    Public Function GetDepartmentIDFromInstrument(ByVal con As SqlConnection, ByVal iInstID As Integer) As Integer
        Return CInt(QueryValue(con, "SELECT DepartmentID FROM Instruments WHERE InstrumentID = @instID", "@instID", iInstID))
    End Function

    ''' <summary>
    ''' The id of the instrument with this code; 0 when there is none.
    ''' </summary>
    Public Function GetInstID(ByVal con As SqlConnection, ByVal sCode As String) As Integer
        Return CInt(QueryValue(con, "SELECT MIN(InstrumentID) FROM Instruments WHERE Code = @code", "@code", sCode))
    End Function

    ''' <summary>
    ''' The name of a department; "" when there is none.
    ''' </summary>
    Public Function GetDeptName(ByVal con As SqlConnection, ByVal iDeptID As Integer) As String
        Return QueryValue(con, "SELECT DepartmentName FROM Departments WHERE DepartmentID = @deptID", "@deptID", iDeptID) & ""
    End Function

    ''' <summary>
    ''' The DocID of the document with this number in this department; 0 when there is none.
    ''' </summary>
    Public Function GetDocID(ByVal con As SqlConnection, ByVal sDocNumber As String, ByVal iDeptID As Integer) As Integer
        Return CInt(QueryValue(con, "SELECT MIN(DocID) FROM Documents WHERE DocNumber = @docNumber AND DepartmentID = @deptID",
                               "@docNumber", sDocNumber, "@deptID", iDeptID))
    End Function

    ''' <summary>
    ''' The DocInstrumentID of a document's instrument link; 0 when there is none.
    ''' </summary>
    Public Function GetDocInstrumentID(ByVal con As SqlConnection, ByVal iDocID As Integer) As Integer
        Return CInt(QueryValue(con, "SELECT MIN(DocInstrumentID) FROM DocumentInstruments WHERE DocID = @docID", "@docID", iDocID))
    End Function

    ''' <summary>
    ''' The number of a document; "" when there is none.
    ''' </summary>
    Public Function GetDocNumber(ByVal con As SqlConnection, ByVal iDocID As Integer) As String
        Return QueryValue(con, "SELECT DocNumber FROM Documents WHERE DocID = @docID", "@docID", iDocID) & ""
    End Function

    ''' <summary>
    ''' The recording date of a document; Nothing when there is none.
    ''' </summary>
    Public Function GetRecordDate(ByVal con As SqlConnection, ByVal iDocID As Integer) As Date
        Return CDate(QueryValue(con, "SELECT RecordDateTime FROM Documents WHERE DocID = @docID", "@docID", iDocID))
    End Function

    ''' <summary>
    ''' The number of page images stored for a document.
    ''' </summary>
    Public Function GetDocPages(ByVal con As SqlConnection, ByVal iDocID As Integer) As Integer
        Return CInt(QueryValue(con, "SELECT COUNT(*) FROM Images WHERE DocID = @docID", "@docID", iDocID))
    End Function

    ''' <summary>
    ''' Sets the page count of a document.
    ''' </summary>
    Public Sub UpdateDocPages(ByVal con As SqlConnection, ByVal iDocID As Integer, ByVal iPages As Integer)
        QueryValue(con, "UPDATE Documents SET Pages = @pages WHERE DocID = @docID", "@pages", iPages, "@docID", iDocID)
    End Sub

    ''' <summary>
    ''' The identity last inserted into the table; 0 when the table has none.
    ''' </summary>
    Public Function GetNewRecordID(ByVal con As SqlConnection, ByVal sTableName As String) As Integer
        Return CInt(QueryValue(con, "SELECT IDENT_CURRENT(@tableName)", "@tableName", sTableName))
    End Function

    ''' <summary>
    ''' The destination DocID converted from this source key (table ConversionKey); 0 when none.
    ''' </summary>
    Public Function GetKeyId(ByVal con As SqlConnection, ByVal sSourceKey As String) As Integer
        Return CInt(QueryValue(con, "SELECT MIN(DocID) FROM ConversionKey WHERE DocumentID = @documentID", "@documentID", sSourceKey))
    End Function

    ''' <summary>
    ''' The number of receipts stored.
    ''' </summary>
    Public Function GetReceiptCount(ByVal con As SqlConnection) As Integer
        Return CInt(QueryValue(con, "SELECT COUNT(*) FROM Receipts"))
    End Function

    ''' <summary>
    ''' The highest sort order of the document's parties of this type; 0 when it has none.
    ''' </summary>
    Public Function GetPartySort(ByVal con As SqlConnection, ByVal iDocID As Integer, ByVal iPartyType As Integer) As Integer
        Return CInt(QueryValue(con, "SELECT MAX(SortOrder) FROM Parties WHERE DocID = @docID AND PartyType = @partyType",
                               "@docID", iDocID, "@partyType", iPartyType))
    End Function

    ''' <summary>
    ''' The highest legal sort of the document's legals; 0 when it has none.
    ''' </summary>
    Public Function GetLegalSort(ByVal con As SqlConnection, ByVal iDocID As Integer) As Integer
        Return CInt(QueryValue(con, "SELECT MAX(LegalSort) FROM Legals WHERE DocID = @docID", "@docID", iDocID))
    End Function

    ''' <summary>
    ''' The id of the subdivision with this code; 0 when there is none.
    ''' </summary>
    Public Function GetSubIDByCode(ByVal con As SqlConnection, ByVal sCode As String) As Integer
        Return CInt(QueryValue(con, "SELECT MIN(SubdivisionID) FROM Subdivisions WHERE SubdivisionCode = @code", "@code", sCode))
    End Function

    ''' <summary>
    ''' The id of the state with this abbreviation; 0 when there is none.
    ''' </summary>
    Public Function GetStateCodeFromAbbrev(ByVal con As SqlConnection, ByVal sAbbrev As String) As Integer
        Return CInt(QueryValue(con, "SELECT MIN(StateID) FROM States WHERE Abbreviation = @abbrev", "@abbrev", sAbbrev))
    End Function

    ''' <summary>
    ''' The id of the custom field group with this name; 0 when there is none.
    ''' </summary>
    Public Function GetCustomFieldGroupID(ByVal con As SqlConnection, ByVal sGroupName As String) As Integer
        Return CInt(QueryValue(con, "SELECT MIN(GroupID) FROM CustomFieldGroups WHERE GroupName = @name", "@name", sGroupName))
    End Function

    ''' <summary>
    ''' The id of the custom field with this name in the group; 0 when there is none.
    ''' </summary>
    Public Function GetCustomFieldID(ByVal con As SqlConnection, ByVal iGroupID As Integer, ByVal sFieldName As String) As Integer
        Return CInt(QueryValue(con, "SELECT MIN(FieldID) FROM CustomFields WHERE GroupID = @groupID AND FieldName = @name",
                               "@groupID", iGroupID, "@name", sFieldName))
    End Function

    ''' <summary>
    ''' True when the document already has an image for this page.
    ''' </summary>
    Public Function ImageExists(ByVal con As SqlConnection, ByVal iDocID As Integer, ByVal iPageNumber As Integer) As Boolean
        Return CInt(QueryValue(con, "SELECT COUNT(*) FROM Images WHERE DocID = @docID AND PageNumber = @page",
                               "@docID", iDocID, "@page", iPageNumber)) > 0
    End Function

    ''' <summary>
    ''' Records an event of a document (table EventLogs), e.g. its insertion by the conversion.
    ''' </summary>
    Public Sub InsertEventLogs(ByVal con As SqlConnection, ByVal iDocID As Integer, ByVal sDocNumber As String, ByVal iEventType As Integer, ByVal iUserID As Integer)
        QueryValue(con, "INSERT INTO EventLogs (DocID, DocNumber, EventType, EventDateTime, UserID) VALUES (@docID, @docNumber, @eventType, GETDATE(), @userID)",
                   "@docID", iDocID, "@docNumber", sDocNumber, "@eventType", iEventType, "@userID", iUserID)
    End Sub

    ''' <summary>
    ''' Records the filing fee of a document on its receipt: a receipt item and its payment transaction.
    ''' </summary>
    Public Sub InsertFees(ByVal con As SqlConnection, ByVal iReceiptID As Integer, ByVal iDocID As Integer, ByVal iInstrumentID As Integer,
                          ByVal iDeptID As Integer, ByVal dAmount As Decimal)
        QueryValue(con, "INSERT INTO ReceiptItems (ReceiptID, DocID, InstrumentID, DepartmentID, Amount) VALUES (@receiptID, @docID, @instrumentID, @deptID, @amount)",
                   "@receiptID", iReceiptID, "@docID", iDocID, "@instrumentID", iInstrumentID, "@deptID", iDeptID, "@amount", dAmount)
        QueryValue(con, "INSERT INTO Transactions (ReceiptID, DocID, Amount) VALUES (@receiptID, @docID, @amount)",
                   "@receiptID", iReceiptID, "@docID", iDocID, "@amount", dAmount)
    End Sub

    ''' <summary>
    ''' Sets the instrument and amount of the document's items on this receipt.
    ''' </summary>
    Public Sub UpdateConvertedReceiptItems(ByVal con As SqlConnection, ByVal iDocID As Integer, ByVal iReceiptID As Integer, ByVal iInstrumentID As Integer, ByVal dAmount As Decimal)
        QueryValue(con, "UPDATE ReceiptItems SET InstrumentID = @instrumentID, Amount = @amount WHERE DocID = @docID AND ReceiptID = @receiptID",
                   "@instrumentID", iInstrumentID, "@amount", dAmount, "@docID", iDocID, "@receiptID", iReceiptID)
    End Sub

    ''' <summary>
    ''' Sets the amount of the document's transactions on this receipt.
    ''' </summary>
    Public Sub UpdateConvertedTransactions(ByVal con As SqlConnection, ByVal iDocID As Integer, ByVal iReceiptID As Integer, ByVal dAmount As Decimal)
        QueryValue(con, "UPDATE Transactions SET Amount = @amount WHERE DocID = @docID AND ReceiptID = @receiptID",
                   "@amount", dAmount, "@docID", iDocID, "@receiptID", iReceiptID)
    End Sub

#End Region

    ''' <summary>
    ''' Writes one ConversionLog row (through DataController).
    ''' </summary>
    Public Sub WriteConversionLog(ByVal iDocID As Integer, ByVal sDocNumber As String, ByVal sOriginalValue As String, ByVal sNewValue As String,
                                  ByVal sException As String, ByVal sInnerException As String, ByVal sComment As String,
                                  ByVal sConversionSection As String, ByVal sEventType As String)
        Dim log As New ConversionLog With {.DocID = iDocID, .DocNumber = sDocNumber, .OriginalValue = sOriginalValue, .NewValue = sNewValue,
                                           .Exception = sException, .InnerException = sInnerException, .Comment = sComment,
                                           .ConversionSection = sConversionSection, .Type = sEventType}
        DataController.ConversionLogProvider.StoreConversionLogs(New List(Of ConversionLog) From {log})
    End Sub

#Region "Mappings and merges"

    ''' <summary>
    ''' Ceremony type code of a source value: "R" religious, "C" civil, "" otherwise.
    ''' </summary>
    Public Function GetCeremonyType(ByVal sValue As String) As String
        Select Case sValue.Trim().ToUpper()
            Case "R", "RELIGIOUS"
                Return "R"
            Case "C", "CIVIL"
                Return "C"
        End Select
        Return String.Empty
    End Function

    ''' <summary>
    ''' Proof type id of a proof-of-identity text: 1 driver's license, 2 birth certificate,
    ''' 3 passport, 4 other identification card; 0 otherwise.
    ''' </summary>
    Public Function GetProofID(ByVal sProof As String) As Integer
        Dim sText As String = sProof.ToUpper()
        If sText.Contains("DRIVER") OrElse sText.Trim() = "DL" Then Return 1
        If sText.Contains("BIRTH") Then Return 2
        If sText.Contains("PASSPORT") Then Return 3
        If sText.Contains("ID") Then Return 4
        Return 0
    End Function

    ''' <summary>
    ''' End reason id of a marital status text: 1 divorced, 2 widowed, 3 annulled; 0 otherwise.
    ''' </summary>
    Public Function GetMarriageEndID(ByVal sStatus As String) As Integer
        Dim sText As String = sStatus.ToUpper()
        If sText.Contains("DIVORC") Then Return 1
        If sText.Contains("WIDOW") OrElse sText.Contains("DEATH") OrElse sText.Contains("DECEASED") Then Return 2
        If sText.Contains("ANNUL") Then Return 3
        Return 0
    End Function

    ''' <summary>
    ''' Copies every property that is set on newRecord (not Nothing, "", 0, False or an empty date)
    ''' onto existingRecord, and returns existingRecord.
    ''' </summary>
    Private Function MergeFields(ByVal existingRecord As Object, ByVal newRecord As Object) As Object
        For Each prop As Reflection.PropertyInfo In existingRecord.GetType().GetProperties()
            Dim value As Object = prop.GetValue(newRecord, Nothing)
            If value Is Nothing OrElse value.Equals(String.Empty) Then Continue For
            If prop.PropertyType.IsValueType AndAlso value.Equals(Activator.CreateInstance(prop.PropertyType)) Then Continue For
            prop.SetValue(existingRecord, value, Nothing)
        Next
        Return existingRecord
    End Function

    ''' <summary>
    ''' The loaded document with the values set on the new one.
    ''' </summary>
    Public Function UpdateExistingDocFields(ByVal existingDoc As Document, ByVal newDoc As Document) As Document
        Return MergeFields(existingDoc, newDoc)
    End Function

    ''' <summary>
    ''' The loaded document instrument with the values set on the new one.
    ''' </summary>
    Public Function UpdateExistingDocInstrumentFields(ByVal existingInstrument As DocumentInstrument, ByVal newInstrument As DocumentInstrument) As DocumentInstrument
        Return MergeFields(existingInstrument, newInstrument)
    End Function

    ''' <summary>
    ''' The loaded birth record with the values set on the new one.
    ''' </summary>
    Public Function UpdateExistingBirthRecordFields(ByVal existingRecord As BirthAndDeath, ByVal newRecord As BirthAndDeath) As BirthAndDeath
        Return MergeFields(existingRecord, newRecord)
    End Function

    ''' <summary>
    ''' The loaded death record with the values set on the new one.
    ''' </summary>
    Public Function UpdateExistingDeathRecordFields(ByVal existingRecord As BirthAndDeath, ByVal newRecord As BirthAndDeath) As BirthAndDeath
        Return MergeFields(existingRecord, newRecord)
    End Function

    ''' <summary>
    ''' The loaded witness with the values set on the new one.
    ''' </summary>
    Public Function UpdateExistingMarriageWitnessFields(ByVal existingWitness As MarriageWitness, ByVal newWitness As MarriageWitness) As MarriageWitness
        Return MergeFields(existingWitness, newWitness)
    End Function

    ''' <summary>
    ''' Reads lot, block, tract and unit from a legal description such as "LOT 5 BLK 3 SUNSET ACRES":
    ''' each takes the word after its keyword (LOT/LOTS, BLK/BLOCK, TRACT, UNIT, any case). A keyword
    ''' with no word after it is logged.
    ''' </summary>
    Public Sub ParseLegal(ByVal sLegal As String, ByRef sLot As String, ByRef sBlock As String, ByRef sTract As String, ByRef sUnit As String,
                          ByVal logsList As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        Dim words() As String = sLegal.Split(New Char() {" "c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim i As Integer = 0
        While i < words.Length
            Dim sKeyword As String = words(i).TrimEnd(":"c).ToUpper()
            If {"LOT", "LOTS", "BLK", "BLOCK", "TRACT", "UNIT"}.Contains(sKeyword) Then
                If i + 1 >= words.Length Then
                    LogInvalidValue(logsList, logTemplate, EventType.Invalid_Entry, "Legal " & sKeyword, sLegal)
                Else
                    i += 1
                    Select Case sKeyword
                        Case "LOT", "LOTS" : sLot = words(i)
                        Case "BLK", "BLOCK" : sBlock = words(i)
                        Case "TRACT" : sTract = words(i)
                        Case "UNIT" : sUnit = words(i)
                    End Select
                End If
            End If
            i += 1
        End While
    End Sub

#End Region

    ''' <summary>
    ''' Loads the page images of one WO 29891 TOC entry for the document, as ProcessLaserficheImages
    ''' does for the other Laserfiche sections, then stores the logs gathered.
    ''' </summary>
    Public Sub LoadLaserficheWO29891Images(ByVal iDocID As Integer, ByVal reader As Object, ByVal conSrc As Object, ByVal sqlDestConnection As SqlConnection,
                                           ByVal cmdDest As SqlCommand, ByVal status As Status, ByVal logsList As List(Of ConversionLog))
        ProcessLaserficheImages(iDocID, reader, conSrc, sqlDestConnection, cmdDest, status, logsList)
        If logsList.Any() Then
            DataController.ConversionLogProvider.StoreConversionLogs(logsList)
            logsList.Clear()
        End If
    End Sub

End Module
