' Converts legal-description fields from Acclaim source rows into Legal records for documents that
' already exist in the destination database, and drives a row-by-row pass over the source
' documents table. ProcessAcclaimLaserficheLegalUpdates takes one reader row and finds the
' destination docid by instrument number and department. It fills a LegalsValidator field by field
' and stores the validated Legal with the next sort number. Validation messages gathered along the
' way are saved at the end. ConvertAcclaimLaserficheNoteAddressUpdates sizes a Status tracker from
' a row count, then streams the same rows through a reader and hands each one to
' ProcessAcclaimLaserficheNoteAddressUpdates.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.ApplicationServices
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController
Imports System.Deployment.Application
Partial Module modMain

    ''' <summary>
    ''' Handles the single row the reader is already positioned on. Exceptions are logged rather
    ''' than rethrown, so a caller's loop carries on to the next row.
    ''' </summary>
    Public Sub ProcessAcclaimLaserficheLegalUpdates(ByVal dataReader As Object, ByVal sqlDestConnection As SqlClient.SqlConnection, ByVal status As Status)

        Dim validator As New LegalsValidator
        Dim docId As Integer = 0
        ' Department defaults to 1. Only DocType "DP" switches the lookup to department 2, so a
        ' "DP" instrument is searched for in department 2 and every other type in department 1.
        Dim depID As Integer = 1
        Dim convLog As New ConversionLog With {.ConversionSection = GlobalMethods.ConversionSections.AcclaimLegals.ToString}
        Dim conversionLogs As New List(Of ConversionLog)
        Dim clw As New ConversionLogWriter(GlobalMethods.ConversionSections.AcclaimDocuments)
        Dim instrN As String = String.Empty
        Dim instrType As String = String.Empty
        Dim docIdCmd As New SqlClient.SqlCommand
        docIdCmd.Connection = sqlDestConnection

        Try
            instrN = GetDataField(dataReader, "InstrumentNumber")
            instrType = GetDataField(dataReader, "DocType")

            convLog.DocNumber = instrN
            status.UpdateStatus("Updating legals for doc#  " & instrN, False)

            If instrType.Equals("DP") Then
                depID = 2
            End If

            Dim documentIDSQL As String = "SELECT docid FROM Documents WHERE docnumber = @docnumber and departmentId = @departmentId"

            docIdCmd.CommandText = documentIDSQL
            ' A null instrument number is sent as an empty string, so the query still runs but
            ' matches only an empty docnumber.
            docIdCmd.Parameters.AddWithValue("@docnumber", If(instrN, String.Empty))
            docIdCmd.Parameters.AddWithValue("@departmentId", depID)
            ' When no row matches, ExecuteScalar returns Nothing, which converts to 0 here, so the
            ' legal branch below is skipped.
            docId = docIdCmd.ExecuteScalar

            If docId > 0 Then

                convLog.DocID = docId
                validator.setDocID(docId)

                ' The number is replaced with the destination's own docnumber, so the status text
                ' and the logs from here on show that value.
                instrN = GetDocNumber(sqlDestConnection, docId)
                status.UpdateStatus("Converting legals for doc#  " & instrN, False)
                convLog.DocNumber = instrN

                Dim subdivName As String = GetDataField(dataReader, legalSubdivisionField)
                ' This has its own Try, so a failed subdivision lookup is logged while block, lot
                ' and the other fields are still converted.
                Try
                    If Not String.IsNullOrWhiteSpace(subdivName) Then
                        Dim subID As Integer = GetSubIDByCode(sqlDestConnection, subdivName)
                        If subID > 0 Then
                            validator.setSubdivisionID(subID)
                        Else
                            ' An unmatched name is logged only if it contains "SUBDIV" or "CONDO"
                            ' (in any case) and is not "SECTION LAND". Other unmatched names are
                            ' dropped silently.
                            If subdivName <> "SECTION LAND" Then
                                If subdivName.ToUpper.Contains("SUBDIV") Or subdivName.ToUpper.Contains("CONDO") Then
                                    ConversionLogWriter.logErrorMessages("Subdivision", EventType.Invalid_Subdivision.ToString.Replace("_", " "), "Invalid Subdivision Name", "Unable to find subdivsion in the subdivision lookup table", subdivName, "", conversionLogs, convLog)
                                End If
                            End If
                        End If
                    End If

                Catch ex As Exception
                    ConversionLogWriter.LogException(docId, instrN, GlobalMethods.ConversionSections.AcclaimLegals, "Exception occurred while writing legal record", ex, EventType.Exception)
                End Try

                validator.setBlock(GetDataField(dataReader, legalBlockField), conversionLogs, convLog)
                validator.setLot(GetDataField(dataReader, legalLotField), conversionLogs, convLog)
                validator.setNotes(GetDataField(dataReader, legalDescField))
                Dim twp As String = GetDataField(dataReader, legalTwpField)
                ' Everything from the first "(" onward is cut off and the rest is trimmed. For
                ' example, "12 (N)" becomes "12", and a value starting with "(" becomes empty.
                If twp.Contains("(") Then
                    twp = twp.Substring(0, twp.IndexOf("(")).Trim
                End If
                validator.setTwp(twp, conversionLogs, convLog)

                Dim rng As String = GetDataField(dataReader, legalRgeField)
                If rng.Contains("(") Then
                    rng = rng.Substring(0, rng.IndexOf("(")).Trim
                End If
                validator.setRange(rng, conversionLogs, convLog)


                validator.setSection(GetDataField(dataReader, legalSecField), conversionLogs, convLog)
                validator.setCustom1(GetDataField(dataReader, legalDistrictField), conversionLogs, convLog)
                validator.setCustom2(GetDataField(dataReader, legalUnitField), conversionLogs, convLog)
                validator.setPage(GetDataFieldAsInteger(dataReader, legalPageField, conversionLogs, convLog))
                Dim existingLegalSort As Integer = GetLegalSort(sqlDestConnection, docId)
                ' The new legal is placed one after the value GetLegalSort returns. For example,
                ' if it returns 2, this legal gets sort 3.
                validator.setLegalSort(existingLegalSort + 1)
                Dim legalRecord As Legal = validator.Validate()
                legals.StoreLegal(legalRecord)
            End If

        Catch ex As Exception
            ConversionLogWriter.LogException(docId, instrN, GlobalMethods.ConversionSections.AcclaimLegals, "Exception occurred while writing legal record", ex, EventType.Exception)
        End Try

        ' Messages collected before the docid was known are stamped with it here. If the lookup
        ' failed, they carry 0.
        If conversionLogs.Any Then
            For Each logEntry As ConversionLog In conversionLogs
                logEntry.DocID = docId
            Next
            ConversionLogProvider.StoreConversionLogs(conversionLogs)
            conversionLogs.Clear()
        End If

    End Sub


    ''' <summary>
    ''' conSrc is late-bound and is used as the Connection of OleDb commands, so it must be an open
    ''' OleDb connection.
    ''' </summary>
    Public Sub ConvertAcclaimLaserficheNoteAddressUpdates(ByVal conSrc As Object, ByVal sqlDestConnection As SqlClient.SqlConnection)

        Dim cmdSrc As Object
        Dim cmdCount As Object
        Dim adpSrc As Object

        Dim dt As New DataTable
        Dim cmd As New SqlClient.SqlCommand

        Dim convLog As New ConversionLog
        Dim convLogs As New List(Of ConversionLog)

        Dim sourceTable As String = String.Empty

        cmdSrc = New OleDb.OleDbCommand
        cmdCount = New OleDb.OleDbCommand
        adpSrc = New OleDb.OleDbDataAdapter

        cmdSrc.Connection = conSrc

        cmdCount.Connection = conSrc

        cmd.Connection = sqlDestConnection

        Dim deptValue As String = frmMain.cboDeptImageList.Text

        Dim sql As String
        sourceTable = documentsTable

        Dim numrows As Integer = 0

        cmdSrc.Connection = conSrc
        cmd.Connection = sqlDestConnection

        ' The count query below must keep this same WHERE clause, or the tracker total will not
        ' match the rows the reader returns.
        sql = "SELECT * FROM " & sourceTable & " WHERE RecordDate < '09/24/2012' And IsExpunged = 0 and IsSealed = 0 and instrumentNumber is not null " & _
            "ORDER BY RecordDate, instrumentnumber"
        cmdSrc.CommandText = sql
        ' Counts with COUNT(*) when network-deployed or when the data-table box is unchecked.
        ' Otherwise the whole result is loaded into a DataTable with no timeout, only to take its
        ' row count.
        If ApplicationDeployment.IsNetworkDeployed Or frmMain.chkDataTable.Checked = False Then
            sql = "SELECT COUNT(*) FROM " & sourceTable & " WHERE RecordDate < '09/24/2012' And IsExpunged = 0 and IsSealed = 0 and instrumentNumber is not null "
            cmdCount.CommandText = sql
            ' Appending "" before Val turns a null result into 0 instead of an error.
            numrows = Val(cmdCount.ExecuteScalar & "")
        Else
            adpSrc.SelectCommand = cmdSrc
            adpSrc.SelectCommand.CommandTimeout = 0
            adpSrc.Fill(dt)
            numrows = dt.Rows.Count
        End If

        Dim statusTracker As New Status(numrows)
        Dim dataReader As OleDb.OleDbDataReader = cmdSrc.executeReader
        ' The cancel box is checked on every pass, so the loop stops after the row in progress.
        While dataReader.Read And Not frmMain.CheckBoxCancel.Checked
            statusTracker.incrementCount()
            ' Each row goes to the note/address processor, not to the legal routine above.
            ProcessAcclaimLaserficheNoteAddressUpdates(dataReader, sqlDestConnection, statusTracker)
        End While

        dataReader.Close()
        cmdSrc.Dispose()

        cmd.Dispose()
        cmdCount.Dispose()
    End Sub


End Module
