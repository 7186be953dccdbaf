' Converts Laserfiche index data read through an OLE DB source into the destination SQL Server
' document tables. ConvertLaserficheWO29891 reads every row of the LanteRixIndexData table in name
' order and looks up its reception number in the destination Documents table. Only numbers not
' found there go to ProcessLaserficheWO29891Data, which inserts the document, its instrument and
' event log, then its grantor and grantee parties, then its images.
' ConvertLaserficheReceptionBooks instead walks the TOC entries under the reception books folder
' and hands each to ProcessLaserfichePropValRecords. Each loop stops once the main form's cancel
' box is ticked, and conversion log entries travel in a shared list that each step stamps with a
' document id, stores and clears.
Imports System.Deployment.Application
Imports System.Drawing.Imaging
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports ConversionStorage
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain
Imports DocuProSecUtil

Partial Module modMain

#Region "Global methods"
    ''' <summary>
    ''' Selects the TOC rows whose parentID equals intReceptionBooksId, with the id concatenated
    ''' into the SQL text. Each row's lfTocIdField value goes to ProcessLaserfichePropValRecords,
    ''' and all rows share one log list.
    ''' </summary>
    Public Sub ConvertLaserficheReceptionBooks(ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection)

        Dim srcCmd, cntCmd, oleDbDA As Object

        Dim sqlCmd As New SqlClient.SqlCommand
        Dim tblData As New DataTable

        Dim logs As New List(Of ConversionLog)
        Dim log As New ConversionLog
        Dim reader As OleDb.OleDbDataReader
        Dim strSQL As String
        Dim tocId As Integer
        Dim childTocId As Integer
        Dim tableName As String = "TOC"

        Dim progressStatus As Status
        Dim recCnt As Integer = 0

        srcCmd = New OleDb.OleDbCommand
        cntCmd = New OleDb.OleDbCommand
        oleDbDA = New OleDb.OleDbDataAdapter

        'set the source OleDbconnection
        srcCmd.Connection = conSrc
        cntCmd.Connection = conSrc

        sqlCmd.Connection = sqlDestConnection

        tocId = intReceptionBooksId
        strSQL = "SELECT * FROM " & tableName & " WHERE parentID = " & tocId

        srcCmd.CommandText = strSQL

        'get cnt of records
        strSQL = "SELECT COUNT(*) FROM " & tableName
        ' The progress total counts every TOC row, not only the children selected above, so the
        ' total can be larger than the number of rows this loop visits.
        cntCmd.CommandText = strSQL
        ' Appending an empty string turns a null result into text, and Val then reads an empty
        ' string as 0.
        recCnt = Val(cntCmd.ExecuteScalar & "")

        progressStatus = New Status(recCnt)
        reader = srcCmd.executeReader()
        ' VB's And evaluates both operands, so Read advances the reader even on the pass where the
        ' cancel box ends the loop.
        Do While reader.Read() And Not frmMain.CheckBoxCancel.Checked
            progressStatus.incrementCount()
            childTocId = GetDataField(reader, lfTocIdField)
            ProcessLaserfichePropValRecords(childTocId, conSrc, sqlDestConnection, logs)
        Loop

        reader.Close()
        sqlCmd.Dispose()
        srcCmd.Dispose()
        cntCmd.Dispose()

    End Sub
    Public Sub ConvertLaserficheGrantorGranteeIndex(ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection)

    End Sub
    Public Sub ConvertLaserficheMiscellaneousIndex(ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection)

    End Sub
    Public Sub ConvertLaserficheOldMarriageIndex(ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection)

    End Sub
    ''' <summary>
    ''' Inserts LanteRixIndexData rows whose reception number is not yet in the destination
    ''' Documents table and logs a skip for each one that is.
    ''' </summary>
    Public Sub ConvertLaserficheWO29891(ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection)

        Dim srcCmd, cntCmd, oleDbDA As Object

        Dim sqlCmd As New SqlClient.SqlCommand
        Dim tblData As New DataTable

        Dim checkCmd As New SqlClient.SqlCommand

        Dim checkSql As String
        Dim existingDocCount As Integer = 0

        Dim logs As New List(Of ConversionLog)
        Dim log As New ConversionLog
        Dim reader As OleDb.OleDbDataReader
        Dim strSQL As String

        Dim LF_DATABASE As String = String.Empty

        Dim progressStatus As Status
        Dim recCnt As Integer = 0
        Dim strDocNum As String

        srcCmd = New OleDb.OleDbCommand
        cntCmd = New OleDb.OleDbCommand
        oleDbDA = New OleDb.OleDbDataAdapter

        LF_DATABASE = "LanteRixIndexData"

        srcCmd.Connection = conSrc
        cntCmd.Connection = conSrc

        'Need desconnection for getting the Document Number
        sqlCmd.Connection = sqlDestConnection
        checkCmd.Connection = sqlDestConnection

        strSQL = "SELECT * FROM " & LF_DATABASE & " ORDER BY name"
        srcCmd.CommandText = strSQL

        ' Sizes the progress bar in one of two ways. It uses a COUNT(*) query when network
        ' deployed or when the data-table box is unchecked. Otherwise it fills a DataTable with
        ' the full ordered select and uses its row count, which means the table is read once here
        ' and again by the reader below.
        If ApplicationDeployment.IsNetworkDeployed Or Not frmMain.chkDataTable.Checked Then
            'get cnt of records
            strSQL = "SELECT COUNT(*) FROM " & LF_DATABASE
            cntCmd.CommandText = strSQL
            recCnt = Val(cntCmd.ExecuteScalar & "")
        Else
            oleDbDA.SelectCommand = srcCmd
            ' A timeout of 0 makes the fill wait without limit.
            oleDbDA.SelectCommand.CommandTimeout = 0
            oleDbDA.Fill(tblData)

            recCnt = tblData.Rows.Count
        End If

        progressStatus = New Status(recCnt)
        reader = srcCmd.executeReader()
        Do While reader.Read() And Not frmMain.CheckBoxCancel.Checked
            progressStatus.incrementCount()
            'Match LF data to Access by document number. If access already has it, don't process LF data
            strDocNum = GetDataField(reader, "ReceptionNo")

            ' Rows with an empty ReceptionNo are passed over without a log entry.
            If Not String.IsNullOrEmpty(strDocNum) Then
                checkSql = "SELECT COUNT(*) FROM Documents where docNumber = @docNumber"
                checkCmd.CommandText = checkSql
                checkCmd.Parameters.Clear()
                checkCmd.Parameters.AddWithValue("@docNumber", strDocNum)

                existingDocCount = Val(checkCmd.ExecuteScalar & "")


                ' A count of 1 or more means the number already exists, so the row is skipped.
                ' Only a count of 0 leads to an insert.
                If existingDocCount = 0 Then
                    'No document with that number in Access, then add LF data
                    ProcessLaserficheWO29891Data(conSrc, reader, sqlDestConnection, sqlCmd, progressStatus, logs)

                Else
                    'Document already in Access, skip
                    frmMain.WriteLogEntry("Skipping existing reception number: " & strDocNum)
                End If
            End If

        Loop

        reader.Close()
        sqlCmd.Dispose()
        srcCmd.Dispose()
        cntCmd.Dispose()
    End Sub
    ''' <summary>
    ''' Builds and validates one Document from the current reader row, inserts it, and then adds its
    ''' instrument, event log, parties and images. Exceptions are caught here, so one bad row does
    ''' not stop the caller's loop.
    ''' </summary>
    Public Sub ProcessLaserficheWO29891Data(ByVal conSrc As Object, ByVal dataReader As Object, ByVal sqlDestConnection As SqlClient.SqlConnection, ByVal cmdDest As SqlClient.SqlCommand, ByVal status As Status, ByVal logsList As List(Of ConversionLog))
        Dim docValidator As New DocumentsValidator
        Dim docInstrument As DocumentInstrument
        Dim intDocID As Integer
        Dim intInstID As Integer
        Dim strDocNumber As Object
        Dim strInstCode, strOther As String
        Dim strName As Object
        Dim strDate As String
        Dim intDepartmentID As Integer

        Dim strGrantors, strGrantees As String
        Dim strBook, strPage As String

        Dim arrGrantor As String()
        Dim arrGrantee As String()

        ' DocNumber stays "Unknown" until a number is read, so an exception before that point is
        ' logged under that value.
        Dim log As New ConversionLog With {.DocNumber = "Unknown", _
                                                   .ConversionSection = ConversionSections.LFWO29891.ToString}

        strOther = String.Empty
        strInstCode = String.Empty

        intInstID = 0

        Try
            'Name, which is the reception number in access
            strName = GetDataField(dataReader, "Name")

            strDocNumber = GetDataField(dataReader, "ReceptionNo")
            ' Fallback chain: if ReceptionNo is empty and Name is "12345", the document number
            ' becomes "12345". If both are empty, it becomes the literal "Unknown".
            If String.IsNullOrEmpty(strDocNumber) Then
                strDocNumber = strName
                If String.IsNullOrEmpty(strDocNumber) Then
                    strDocNumber = "Unknown"
                End If
            End If
            ' The log keeps the raw number, taken before cleanText may change it.
            log.DocNumber = strDocNumber

            strDocNumber = Cleaner.cleanText(strDocNumber, logsList, log)

            docValidator.setDocNumber(strDocNumber)
            ' This module-level variable is overwritten for every document processed.
            sLFReceptNum = strDocNumber

            status.UpdateStatus("Processing doc " & strDocNumber, False)

            'Instrument
            strInstCode = "LF"

            docValidator.setInstrumentCode(sqlDestConnection, strInstCode, logsList, log)
            intInstID = GetInstID(sqlDestConnection, strInstCode)
            intDepartmentID = GetDepartmentIDFromInstrument(sqlDestConnection, intInstID)
            If intDepartmentID = 0 Then
                ' An instrument that maps to no department falls back to department 1.
                intDepartmentID = 1
            End If
            docValidator.setDepartmentID(intDepartmentID)


            'Date
            strDate = GetDataField(dataReader, "Date")
            If Not String.IsNullOrEmpty(strDate) Then
                dtLFRecDate = GetDataFieldAsDateTime(dataReader, "Date", logsList, log, "")
            Else
                ' Rows without a date get 1900-01-01. The date is parsed with the invariant
                ' culture, so the result does not depend on the machine's locale.
                dtLFRecDate = Date.ParseExact("01/01/1900", "dd/MM/yyyy", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            End If
            docValidator.setRecordingDateTime(dtLFRecDate, DEFAULT_DATE, logsList, log)

            'Pages
            docValidator.setPages(GetDataFieldAsInteger(dataReader, "Page Count", logsList, log), logsList, log)

            'Book & Page
            strBook = GetDataField(dataReader, "BookNo")
            strPage = GetDataField(dataReader, "PageNo")
            ' Once either value is present, both setters run, so an empty book or page still goes
            ' to its setter.
            If Not String.IsNullOrEmpty(strBook) Or Not String.IsNullOrEmpty(strPage) Then
                docValidator.setBook(strBook, logsList, log)
                docValidator.setPage(strPage, logsList, log)

            End If

            Dim docRecord As Document
            docRecord = docValidator.Validate(logsList)

            ' Not binds more loosely than <=, so this reads Not (result <= 0). A result of 1
            ' proceeds, while 0 or a negative value skips the instrument, event log, parties and
            ' images.
            If Not InsertDocRecord(sqlDestConnection, docRecord) <= 0 Then

                ' The new row's id is read back after the insert and keys every record created
                ' below.
                intDocID = GetNewRecordID(sqlDestConnection, "Documents")

                docInstrument = docValidator.ValidateDocInstrument(intDocID)

                DataController.DocumentInstruments.StoreDocumentInstrument(docInstrument)

                InsertEventLogs(sqlDestConnection, intDocID, log.DocNumber, EventType.Insert_Record, 0)

                'create parties
                'Grantors
                strGrantors = GetDataField(dataReader, "Grantors")
                If Not String.IsNullOrEmpty(strGrantors) Then
                    ' Splits on commas and does no trimming here. For example, "SMITH JOHN, DOE
                    ' JANE" yields "SMITH JOHN" and " DOE JANE" with its leading space. Two
                    ' adjacent commas yield an empty name.
                    arrGrantor = strGrantors.Split(",")
                    For Each Grantor In arrGrantor
                        ProcessWO29891Parties(intDocID, strDocNumber, PartiesValidator.PartyType.Grantor, Grantor, sqlDestConnection, status, logsList)
                    Next
                End If

                'Grantees
                strGrantees = GetDataField(dataReader, "Grantees")
                If Not String.IsNullOrEmpty(strGrantees) Then
                    arrGrantee = strGrantees.Split(",")
                    For Each Grantee In arrGrantee
                        ProcessWO29891Parties(intDocID, strDocNumber, PartiesValidator.PartyType.Grantee, Grantee, sqlDestConnection, status, logsList)
                    Next
                End If

                '============================================================================================================
                'Images
                '============================================================================================================
                ProcessLaserficheWO29891Images(intDocID, strName, conSrc, sqlDestConnection, status, logsList)

            End If

            'Save logs 
            If logsList.Any Then
                ' intDocID is still 0 when no insert happened, so in that case the entries are
                ' stored with DocID 0.
                For Each item In logsList
                    item.DocID = intDocID
                Next

                DataController.ConversionLogProvider.StoreConversionLogs(logsList)
                logsList.Clear()
            End If

        Catch ex As Exception
            ' The exception is written through WriteConversionLog with document id 0, separately
            ' from the list entries stored below.
            WriteConversionLog(0, log.DocNumber, strOther, strInstCode, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), "Exception occurred creating document record", ConversionSections.LFWO29891.ToString, EventType.Exception.ToString)
            ' The entries gathered before the failure are stored under this document and cleared.
            For Each item In logsList
                item.DocID = intDocID
            Next
            DataController.ConversionLogProvider.StoreConversionLogs(logsList)
            logsList.Clear()
        End Try

    End Sub
    ''' <summary>
    ''' Validates one grantor or grantee name and stores it as a Party with the next sort position
    ''' for that party type. Any exception becomes a log entry rather than propagating.
    ''' </summary>
    Public Sub ProcessWO29891Parties(ByVal iDocID As Integer, ByVal sDocument As String, ByVal partyType As PartiesValidator.PartyType, ByVal name As String, ByVal sqlDestConnection As SqlClient.SqlConnection, ByVal status As Status, ByVal logsList As List(Of ConversionLog))

        Dim partyValidator As New PartiesValidator
        ' Entries made here are tagged with the AcclaimParties section, not LFWO29891.
        Dim log As New ConversionLog With {.ConversionSection = ConversionSections.AcclaimParties.ToString}
        Dim maxPartySort As Integer
        Dim logEntry As ConversionLog

        Try

            ' With a document id of 0 or less, no party is written, but the log flush below still
            ' runs.
            If iDocID > 0 Then

                status.UpdateStatus("Converting Parties for doc# " & sDocument, False)

                log.DocID = iDocID
                log.DocNumber = sDocument

                partyValidator.setPartyName(name, logsList, log)

                maxPartySort = GetPartySort(sqlDestConnection, iDocID, partyType)
                ' The sort order continues the existing sequence for this type. If GetPartySort
                ' returns 2, the new party gets 3, so each name from the caller's comma loop gets
                ' the next position.
                partyValidator.setSortOrder(maxPartySort + 1, logsList, log)
                partyValidator.setPartyType(partyType)
                partyValidator.setDocID(iDocID)

                Dim entry As New Domain.Party

                entry = partyValidator.Validate

                ' Validate may return Nothing, and in that case nothing is stored.
                If Not entry Is Nothing Then

                    DataController.Parties.StoreParty(entry)

                End If

            End If

        Catch ex As Exception
            ' The exception goes into the shared list so that the flush below stores it along with
            ' the other entries.
            logEntry = New Domain.ConversionLog
            logEntry.DocID = iDocID
            logEntry.DocNumber = log.DocNumber
            logEntry.OriginalValue = String.Empty
            logEntry.NewValue = String.Empty
            logEntry.Exception = ex.Message
            logEntry.InnerException = String.Empty
            logEntry.Comment = "Exception occurred writing party record"
            logEntry.ConversionSection = ConversionSections.AcclaimParties.ToString
            logEntry.Type = EventType.Exception.ToString
            logsList.Add(logEntry)

        End Try

        ' Stores and then empties the shared list, so entries the caller added before this call
        ' are saved here too, stamped with the document's id.
        If logsList.Any Then
            For Each item In logsList
                item.DocID = iDocID
            Next
            DataController.ConversionLogProvider.StoreConversionLogs(logsList)
            logsList.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Finds the TOC rows under one fixed parent whose name equals the document's Name and loads
    ''' the images for each into the destination document.
    ''' </summary>
    Public Sub ProcessLaserficheWO29891Images(ByVal iDocID As Integer, ByVal name As String, ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection, ByVal status As Status, ByVal logsList As List(Of ConversionLog))
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim tblData As New DataTable

        Dim logs As New List(Of ConversionLog)
        Dim log As New ConversionLog
        Dim reader As OleDb.OleDbDataReader
        Dim strSQL As String
        Dim tableName As String = "TOC"
        Dim oleSrcCmd As Object
        Dim oleDA As Object

        oleSrcCmd = New OleDb.OleDbCommand
        oleDA = New OleDb.OleDbDataAdapter()

        'set the source OleDbconnection
        oleSrcCmd.Connection = conSrc

        'set the SqlClient Command
        'need a particular destination connection with valid DocNumber
        sqlCmd.Connection = sqlDestConnection

        'reset the parent TOC id list
        parentTocIdList.Clear()

        strSQL = "SELECT * FROM " & tableName & " WHERE parentID = " & 13549799 & " and name = ?"
        oleSrcCmd.CommandText = strSQL
        ' OLE DB parameters are positional, so the "@name" label is ignored and the value binds to
        ' the single ? placeholder.
        oleSrcCmd.Parameters.AddWithValue("@name", name)
        reader = oleSrcCmd.executeReader()

        ' The Finally closes the reader and commands also when an image load throws.
        Try
            Do While reader.Read() And Not frmMain.CheckBoxCancel.Checked
                ' Every matching row is handed to LoadLaserficheWO29891Images together with this
                ' method's own local log list.
                LoadLaserficheWO29891Images(iDocID, reader, conSrc, sqlDestConnection, sqlCmd, status, logs)
            Loop
        Finally
            reader.Close()
            sqlCmd.Dispose()

            oleSrcCmd.Dispose()
        End Try


    End Sub

#End Region

End Module
