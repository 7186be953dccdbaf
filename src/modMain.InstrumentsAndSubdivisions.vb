' Builds the lookup state that later image and record conversion relies on, then copies
' instruments, subdivisions and customers from an OLE DB source into storage through
' DataController. Either initializer must run before image work: each sets the module-wide image
' source path, copy/move mode and destination path, and reloads volumeDictionary with volume ids
' mapped to trimmed folder paths. Each Convert routine opens the source table twice, once filled
' into a DataTable only to count rows for the Status progress tracker and once as a reader
' streamed row by row. The routines stop early when the form's cancel checkbox is ticked, and
' anything already stored stays stored.
Imports System.Data.OleDb
Imports ConversionStorage
Imports System.Data.SqlClient

Partial Module modMain

    Public Sub InitializeLaserficheVariables(ByVal srcImageLocation As String, ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection)
        Dim cmdSrc As Object
        Dim cmdDest As Object
        Dim rsSrc As OleDbDataReader
        Dim conversionLogList As New List(Of ConversionStorage.Domain.ConversionLog)
        ' This entry and conversionLogList are passed to GetDataFieldAsInteger while vol_id is
        ' read, so any entry it creates is tagged with the LFLoadVolumeData section.
        Dim emptyLogEntry As New ConversionStorage.Domain.ConversionLog With {.DocNumber = "Unknown", .ConversionSection = GlobalMethods.ConversionSections.LFLoadVolumeData.ToString}
        Dim conversionLog = emptyLogEntry
        Dim sSql As String
        Dim iVolId As Integer
        Dim sFixPath As String
        Dim iEdmsTextIndex As Integer
        Dim sVolName As String

        sImageLocation = srcImageLocation
        ' A trailing backslash is added so later code can append a file name straight onto the
        ' path. A null or empty location is left as it is.
        If Not String.IsNullOrEmpty(sImageLocation) AndAlso Not sImageLocation.EndsWith("\") Then
            sImageLocation += "\"
        End If

        ' Move takes precedence over CopySkip, and CopyOverwrite is the fallback when neither
        ' radio button is checked.
        If frmMain.radMove.Checked Then
            copyMoveType = GlobalMethods.CopyOrMoveImage.Move
        ElseIf frmMain.radCopySkip.Checked Then
            copyMoveType = GlobalMethods.CopyOrMoveImage.CopySkip
        Else
            copyMoveType = GlobalMethods.CopyOrMoveImage.CopyOverwrite
        End If

        Dim cmdSqlDest = New SqlCommand
        cmdSqlDest.Connection = sqlDestConnection
        ' This variant builds the destination from the form's text box, while the other
        ' initializer reads it from the Options table.
        sDestPath = frmMain.txtDestImages.Text & "\Images\"

        Dim iFolderCount As Integer = 0
        cmdSrc = New OleDbCommand
        cmdSrc.Connection = conSrc
        sSql = "SELECT COUNT(*) FROM VOL Where fixpath like '%RECORDER%' or fixpath like '%LPC GENERAL%'"
        cmdSrc.CommandText = sSql
        ' Concatenating with "" turns a null scalar into an empty string, which Val reads as 0.
        iFolderCount = Val(cmdSrc.ExecuteScalar & "")

        cmdDest = New OleDbCommand
        cmdDest.Connection = conSrc
        sSql = "SELECT * FROM VOL Where fixpath like '%RECORDER%' or fixpath like '%LPC GENERAL%'"
        cmdDest.CommandText = sSql
        ' The dictionary is emptied before the reload, so a second call replaces the volumes
        ' instead of adding to them.
        volumeDictionary.Clear()
        rsSrc = cmdDest.executeReader
        ' The cancel flag is checked after each row is read. Volumes loaded before cancelling stay
        ' in the dictionary.
        While (rsSrc.Read() And Not frmMain.CheckBoxCancel.Checked)
            sVolName = GlobalMethods.GetDataField(rsSrc, "vol_name")
            sFixPath = GlobalMethods.GetDataField(rsSrc, "fixpath")
            ' Trim the pre path
            iEdmsTextIndex = sFixPath.IndexOf("CLERK AND RECORDER")
            ' IndexOf returns -1 when the text is missing, which takes the Else branch, and 0 when
            ' the path starts with it, which keeps the whole path. For example,
            ' "X:\A\CLERK AND RECORDER\B" gives index 5 and keeps "CLERK AND RECORDER\B".
            If iEdmsTextIndex >= 0 And iEdmsTextIndex < sFixPath.Length Then
                sFixPath = sFixPath.Substring(iEdmsTextIndex)
            Else
                ' When the marker text is absent, only the first 13 characters of the path are
                ' dropped.
                sFixPath = sFixPath.Substring(13)
            End If
            iVolId = GlobalMethods.GetDataFieldAsInteger(rsSrc, "vol_id", conversionLogList, conversionLog)
            ' Keyed by vol_id, the value is the fix path cut to start at the marker, for example
            ' "CLERK AND RECORDER\B".
            volumeDictionary.Add(iVolId, sFixPath)
        End While
        rsSrc.Close()
        cmdDest.Dispose()
        cmdSrc.Dispose()
        cmdSqlDest.Dispose()
        ' The date lookup is reset and seeded with one entry, DEFAULT_DATE mapped to 0, before
        ' conversion starts.
        recDateDictionary.Clear()
        recDateDictionary.Add(DEFAULT_DATE, 0)
    End Sub

    ''' <summary>
    ''' Does the same setup as InitializeLaserficheVariables, but loads only volumes whose fixpath
    ''' contains "INFORMATION TECH". It also takes the destination root from the resource_path
    ''' option in the SQL destination instead of the form.
    ''' </summary>
    Public Sub InitializeLaserficheWO29891Variables(ByVal srcImageLocation As String, ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection)
        Dim cmdSrc As Object
        Dim cmdDest As Object
        Dim rsSrc As OleDbDataReader
        Dim conversionLogList As New List(Of ConversionStorage.Domain.ConversionLog)
        Dim emptyLogEntry As New ConversionStorage.Domain.ConversionLog With {.DocNumber = "Unknown", .ConversionSection = GlobalMethods.ConversionSections.LFLoadVolumeData.ToString}
        Dim conversionLog = emptyLogEntry
        Dim sSql As String
        Dim iVolId As Integer
        Dim sFixPath As String
        Dim iEdmsTextIndex As Integer
        Dim sVolName As String

        sImageLocation = srcImageLocation
        If Not String.IsNullOrEmpty(sImageLocation) AndAlso Not sImageLocation.EndsWith("\") Then
            sImageLocation += "\"
        End If

        If frmMain.radMove.Checked Then
            copyMoveType = GlobalMethods.CopyOrMoveImage.Move
        ElseIf frmMain.radCopySkip.Checked Then
            copyMoveType = GlobalMethods.CopyOrMoveImage.CopySkip
        Else
            copyMoveType = GlobalMethods.CopyOrMoveImage.CopyOverwrite
        End If

        Dim cmdSqlDest = New SqlCommand
        cmdSqlDest.Connection = sqlDestConnection
        sSql = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdSqlDest.CommandText = sSql
        ' If the option row is missing, the null result concatenates as empty text and sDestPath
        ' becomes just "\Images\".
        sDestPath = cmdSqlDest.ExecuteScalar & "\Images\"

        Dim iFolderCount As Integer = 0
        cmdSrc = New OleDbCommand
        cmdSrc.Connection = conSrc
        sSql = "SELECT COUNT(*) FROM VOL Where fixpath like '%INFORMATION TECH%'"
        cmdSrc.CommandText = sSql
        iFolderCount = Val(cmdSrc.ExecuteScalar & "")

        cmdDest = New OleDbCommand
        cmdDest.Connection = conSrc
        sSql = "SELECT * FROM VOL Where fixpath like '%INFORMATION TECH%'"
        cmdDest.CommandText = sSql
        volumeDictionary.Clear()
        rsSrc = cmdDest.executeReader
        While (rsSrc.Read() And Not frmMain.CheckBoxCancel.Checked)
            sVolName = GlobalMethods.GetDataField(rsSrc, "vol_name")
            sFixPath = GlobalMethods.GetDataField(rsSrc, "fixpath")
            ' Trim the pre path
            iEdmsTextIndex = sFixPath.IndexOf("INFORMATION TECH")
            ' Paths are trimmed to start at "INFORMATION TECH". Because the query only selects
            ' paths containing that text, rows matching the query take this branch.
            If iEdmsTextIndex >= 0 And iEdmsTextIndex < sFixPath.Length Then
                sFixPath = sFixPath.Substring(iEdmsTextIndex)
            Else
                sFixPath = sFixPath.Substring(13)
            End If
            iVolId = GlobalMethods.GetDataFieldAsInteger(rsSrc, "vol_id", conversionLogList, conversionLog)
            volumeDictionary.Add(iVolId, sFixPath)
        End While
        rsSrc.Close()
        cmdDest.Dispose()
        cmdSrc.Dispose()
        cmdSqlDest.Dispose()
        recDateDictionary.Clear()
        recDateDictionary.Add(DEFAULT_DATE, 0)
    End Sub

#Region "Instruments"

    ''' <summary>
    ''' Copies every row of instrumentsTable. The first pass fills a DataTable only to give Status
    ''' its total, and the reader then streams the same query so each row is validated and stored
    ''' one at a time.
    ''' </summary>
    Public Sub ConvertInstruments(ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection)
        Dim sqlDestCommand As SqlCommand
        Dim cmdOLe As Object
        Dim oleDataAdapter As Object
        Dim details As New DataTable
        Dim rs As OleDbDataReader
        Dim sTableName As String = String.Empty
        Dim sSql As String

        sqlDestCommand = New SqlCommand
        cmdOLe = New OleDbCommand
        oleDataAdapter = New OleDbDataAdapter

        sTableName = instrumentsTable
        cmdOLe.Connection = conSrc
        sqlDestCommand.Connection = sqlDestConnection
        sSql = "SELECT * FROM " & sTableName
        cmdOLe.CommandText = sSql
        oleDataAdapter.SelectCommand = cmdOLe
        oleDataAdapter.Fill(details)
        Dim iCount As Integer = details.Rows.Count
        Dim conversionStatus As New Status(iCount)
        rs = cmdOLe.executeReader
        While (rs.Read() And Not frmMain.CheckBoxCancel.Checked)
            ' The count is raised before processing, so the status reflects the row now being
            ' converted.
            conversionStatus.incrementCount()
            ProcessInstruments(rs, sqlDestConnection, conversionStatus)
        End While
        rs.Close()
        sqlDestCommand.Dispose()
        cmdOLe.Dispose()
    End Sub

    ''' <summary>
    ''' Reads one instrument row through a new validator and a new log list for that row. The name
    ''' is set first because setCode also takes the name, for its log entries.
    ''' </summary>
    Private Sub ProcessInstruments(ByVal dataReader As Object, ByVal sqlDestConnection As SqlConnection, ByVal conversionStatus As Status)
        Dim sCode As String
        Dim sInstrumentName As String
        Dim instrument As Domain.Instrument
        Dim conversionLogList As New List(Of ConversionStorage.Domain.ConversionLog)
        Dim validator As New InstrumentsValidator

        sInstrumentName = GlobalMethods.GetDataField(dataReader, instrumentNameField)
        validator.setInstrumentName(sInstrumentName, conversionLogList)
        conversionStatus.UpdateStatus("Converting Instruments: " & sInstrumentName)
        sCode = GlobalMethods.GetDataField(dataReader, instrumentCodeField)
        validator.setCode(sCode, sInstrumentName, conversionLogList)
        ' Validate assembles the Instrument from the values set above. The entries it and the
        ' setters add to conversionLogList are saved below only when there are any.
        instrument = validator.Validate()
        InsertInstrument(instrument)
        If conversionLogList.Any() Then
            DataController.ConversionLogProvider.StoreConversionLogs(conversionLogList)
        End If
    End Sub

    ''' <summary>
    ''' Any exception from storing is caught and written as a conversion log with the message and
    ''' inner exception text, so one failing instrument does not stop the loop in
    ''' ConvertInstruments.
    ''' </summary>
    Public Sub InsertInstrument(ByVal instrument As Domain.Instrument)
        Try
            DataController.Instruments.StoreInstrument(instrument)
        Catch ex As Exception
            GlobalMethods.WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), "Exception occurred writing instrument", GlobalMethods.ConversionSections.Instruments.ToString, GlobalMethods.EventType.Exception.ToString)
        End Try
    End Sub

#End Region

#Region "Subdivisions"

    Public Sub ConvertSubdivisions(ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection)
        Dim sqlDestCommand As SqlCommand
        Dim cmdOLe As Object
        Dim oleDataAdapter As Object
        Dim details As New DataTable
        Dim rs As OleDbDataReader

        sqlDestCommand = New SqlCommand
        cmdOLe = New OleDbCommand
        oleDataAdapter = New OleDbDataAdapter

        Dim sTableName As String = String.Empty
        Dim sSql As String = String.Empty

        sTableName = subdivisionsTable
        cmdOLe.Connection = conSrc
        sqlDestCommand.Connection = sqlDestConnection
        ' Only rows with LookupListId 60 are read. The count and the reader use the same query, so
        ' the Status total matches the rows processed.
        sSql = "SELECT * FROM " & sTableName & " WHERE LookupListId = 60"
        cmdOLe.CommandText = sSql
        oleDataAdapter.SelectCommand = cmdOLe
        oleDataAdapter.Fill(details)
        Dim iCount As Integer = details.Rows.Count
        Dim conversionStatus As New Status(iCount)
        rs = cmdOLe.executeReader
        While (rs.Read() And Not frmMain.CheckBoxCancel.Checked)
            conversionStatus.incrementCount()
            ProcessSubdivisions(rs, sqlDestConnection, conversionStatus)
        End While
        rs.Close()
        sqlDestCommand.Dispose()
        cmdOLe.Dispose()
    End Sub

    ''' <summary>
    ''' Reads one subdivision row. The name and code setters share one log list and one template
    ''' entry tagged with the Subdivisions section and a blank DocNumber.
    ''' </summary>
    Public Sub ProcessSubdivisions(ByVal dr As Object, ByVal sqlDestConnection As SqlConnection, ByVal conversionStatus As Status)
        Dim conversionLogList As New List(Of ConversionStorage.Domain.ConversionLog)
        Dim emptyLogEntry As New ConversionStorage.Domain.ConversionLog With {.DocNumber = "", .ConversionSection = GlobalMethods.ConversionSections.Subdivisions.ToString}
        Dim conversionLog = emptyLogEntry
        Dim subdivision As Domain.Subdivision
        Dim inputValue As String
        Dim origValue As String
        Dim validator As New SubdivisionsValidator

        inputValue = GlobalMethods.GetDataField(dr, subdivNameField)
        validator.setSubdivisionName(inputValue, True, conversionLogList, conversionLog)
        ' The status text shows the raw name read from the source, not the validated value.
        conversionStatus.UpdateStatus("Converting Subdivisions: " & inputValue)

        origValue = GlobalMethods.GetDataField(dr, subdivCodeField)
        validator.setSubdivisionCode(origValue, True, conversionLogList, conversionLog)

        subdivision = validator.Validate()
        ' Insertion runs before the logs are stored, so a failure caught in InsertSubdivision is
        ' logged separately from the validator's entries.
        InsertSubdivision(subdivision)
        If conversionLogList.Any Then
            DataController.ConversionLogProvider.StoreConversionLogs(conversionLogList)
        End If
    End Sub

    ''' <summary>
    ''' Like InsertInstrument, this catches storage exceptions and logs them under the Subdivisions
    ''' section, so the caller keeps going.
    ''' </summary>
    Public Sub InsertSubdivision(ByVal subdivision As Domain.Subdivision)
        Try
            DataController.Subdivisions.StoreSubdivision(subdivision)
        Catch ex As Exception
            GlobalMethods.WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), "Exception occurred writing subdivision", GlobalMethods.ConversionSections.Subdivisions.ToString, GlobalMethods.EventType.Exception.ToString)
        End Try
    End Sub

#End Region

#Region "Customers"

    ''' <summary>
    ''' Copies every row of customersTable using the same count-then-stream pattern as the other
    ''' Convert routines.
    ''' </summary>
    Public Sub ConvertCustomers(ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection)
        Dim sqlDestCommand As SqlCommand
        Dim details As New DataTable
        Dim cmdOle As Object
        Dim oleDataAdapter As Object
        Dim rs As OleDbDataReader
        Dim sTableName As String = String.Empty
        Dim sSql As String = String.Empty
        ' Unlike the instrument and subdivision paths, one log list is created here and shared by
        ' every ProcessCustomers call, so entries build up across rows.
        Dim conversionLogList As New List(Of ConversionStorage.Domain.ConversionLog)
        sqlDestCommand = New SqlCommand
        cmdOle = New OleDbCommand
        oleDataAdapter = New OleDbDataAdapter


        sTableName = customersTable
        cmdOle.Connection = conSrc
        sqlDestCommand.Connection = sqlDestConnection
        sSql = "SELECT * FROM " & sTableName
        cmdOle.CommandText = sSql
        oleDataAdapter.SelectCommand = cmdOle
        oleDataAdapter.Fill(details)
        Dim iCount As Integer = details.Rows.Count
        Dim conversionStatus As New Status(iCount)
        rs = cmdOle.executeReader
        While (rs.Read() And Not frmMain.CheckBoxCancel.Checked)
            conversionStatus.incrementCount()
            ProcessCustomers(rs, sqlDestConnection, conversionStatus, conversionLogList)
        End While
        rs.Close()
        cmdOle.Dispose()
        sqlDestCommand.Dispose()
    End Sub

#End Region

End Module
