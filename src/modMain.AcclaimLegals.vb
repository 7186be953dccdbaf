' Converts legal-description rows from a source database into the destination store.
' ConvertAcclaimLaserficheLegalUpdates queries the source's legal rows and first works out a total
' row count for progress reporting. It then streams the rows through an OleDb reader, passing each
' one with a shared Status to ProcessAcclaimLaserficheLegalUpdates. ProcessAcclaimLegalRecords
' handles a single row from a reader: it resolves the destination document, fills a
' LegalsValidator from the row's fields, validates and stores the Legal, then writes any log
' events it collected.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Deployment.Application
Imports ConversionStorage
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain
Imports System.Math
Imports BrateNoSecUtil
Imports ConversionReview

Partial Module modMain

    ''' <summary>
    ''' Handles one source legal row. If the source document key does not resolve to a destination
    ''' document, nothing is stored, but any log events gathered so far are still written.
    ''' </summary>
    Public Sub ProcessAcclaimLegalRecords(ByVal dataReader As Object, ByVal sqlDestConnection As SqlConnection, ByVal status As Status)

        Dim mDocID As Integer
        Dim legalsValidator As New LegalsValidator()
        ' mDocID stays 0 if the key lookup fails or throws, so log events written at the end carry
        ' DocID 0 in that case.
        mDocID = 0
        Dim convLog As New Domain.ConversionLog With {.ConversionSection = GlobalMethods.ConversionSections.AcclaimLegals.ToString()}
        Dim logEvents As New List(Of Domain.ConversionLog)
        Dim UtilLog As New ConversionLogWriter(GlobalMethods.ConversionSections.AcclaimDocuments)
        Dim docNumber As String = String.Empty


        Try
            Dim docKey As Integer = GlobalMethods.GetDataFieldAsInteger(dataReader, legalDocKeyField, logEvents, convLog)

            ' GetKeyId maps the source document key to a destination document ID, and only a
            ' positive result lets the row proceed.
            mDocID = GetKeyId(sqlDestConnection, docKey.ToString())
            If mDocID > 0 Then
                Dim subdiv As String
                Dim subdivID As Integer

                legalsValidator.setDocID(mDocID)
                docNumber = GetDocNumber(sqlDestConnection, mDocID)
                status.UpdateStatus("Converting legals for doc#  " & docNumber, False)
                convLog.DocNumber = docNumber

                subdiv = GetDataField(dataReader, legalSubdivisionField)
                ' This inner Try keeps a failed subdivision lookup from abandoning the row. The
                ' exception is logged and the legal is still built and stored without a
                ' subdivision ID.
                Try
                    If Not String.IsNullOrWhiteSpace(subdiv) Then
                        subdivID = GetSubIDByCode(sqlDestConnection, subdiv)
                        If subdivID > 0 Then
                            legalsValidator.setSubdivisionID(subdivID)
                        Else
                            ' An unknown subdivision code is recorded as an Invalid Subdivision
                            ' event. The legal is still stored without a subdivision ID.
                            ConversionLogWriter.logErrorMessages("Subdivision", EventType.Invalid_Subdivision.ToString.Replace("_", " "), "Invalid Subdivision Name", "Unable to find subdivsion in the subdivision lookup table", subdiv, "", logEvents, convLog)
                        End If
                    End If
                Catch ex As Exception
                    ConversionLogWriter.LogException(mDocID, docNumber, GlobalMethods.ConversionSections.AcclaimLegals, "Exception occurred while writing legal record", ex, EventType.Exception)

                End Try

                ' These setters receive logEvents and convLog, so any field-level problems go into
                ' the same list that is flushed at the end of this sub.
                legalsValidator.setBlock(GlobalMethods.GetDataField(dataReader, legalBlockField), logEvents, convLog)
                legalsValidator.setLot(GlobalMethods.GetDataField(dataReader, legalLotField), logEvents, convLog)

                legalsValidator.setTwp(GlobalMethods.GetDataField(dataReader, legalTwpField), logEvents, convLog)
                legalsValidator.setRange(GlobalMethods.GetDataField(dataReader, legalRgeField), logEvents, convLog)
                legalsValidator.setSection(GlobalMethods.GetDataField(dataReader, legalSecField), logEvents, convLog)
                legalsValidator.setCustom1(GlobalMethods.GetDataField(dataReader, legalDistrictField), logEvents, convLog)
                legalsValidator.setCustom2(GlobalMethods.GetDataField(dataReader, legalUnitField), logEvents, convLog)
                legalsValidator.setNotes(GlobalMethods.GetDataField(dataReader, legalDescField))
                legalsValidator.setPage(GlobalMethods.GetDataFieldAsInteger(dataReader, legalPageField, logEvents, convLog))

                ' When a sort-order source field is configured, its value is used. Otherwise the
                ' sort is GetLegalSort's result plus one, so a result of 2 gives a sort of 3.
                If Not String.IsNullOrWhiteSpace(legalSortOrderField) Then
                    legalsValidator.setLegalSort(GlobalMethods.GetDataFieldAsInteger(dataReader, legalSortOrderField, logEvents, convLog))
                Else
                    Dim existingLegalCount As Integer = GetLegalSort(sqlDestConnection, mDocID)
                    legalsValidator.setLegalSort(existingLegalCount + 1)
                End If
                ' Validate builds the Legal from everything set above, and legals.StoreLegal
                ' writes it to the destination.
                Dim validatedLegal As Legal = legalsValidator.Validate()
                legals.StoreLegal(validatedLegal)

            End If
        Catch ex As Exception
            ' The outer catch covers the reader and lookup steps. It logs with whichever mDocID
            ' and docNumber had been reached, possibly 0 and empty.
            ConversionLogWriter.LogException(mDocID, docNumber, GlobalMethods.ConversionSections.AcclaimLegals, "Exception occurred while writing legal record", ex, EventType.Exception)
        End Try

        ' Events are stamped with mDocID only here, because early events such as a bad key read
        ' are logged before the ID is known. The list is then cleared.
        If logEvents.Any Then
            For Each logEvent In logEvents
                logEvent.DocID = mDocID
            Next
            ConversionLogProvider.StoreConversionLogs(logEvents)
            logEvents.Clear()
        End If


    End Sub
    ''' <summary>
    ''' Drives the whole legal update run for the department selected on the main form.
    ''' </summary>
    Public Sub ConvertAcclaimLaserficheLegalUpdates(ByVal conSrc As Object, ByVal sqlDestConnection As SqlConnection)

        Dim cmdCount
        Dim rs As New DataTable
        Dim cmdDest As New SqlCommand
        Dim cmdLegals, daLegals
        Dim drLegals As OleDbDataReader
        Dim strSQL As String
        Dim msg As String = String.Empty
        Dim dept As String = frmMain.cboDeptImageList.Text
        Dim convLog As New Domain.ConversionLog
        Dim totalCount As Integer = 0
        Dim logEvents As New List(Of Domain.ConversionLog)

        cmdLegals = New OleDbCommand
        cmdCount = New OleDbCommand
        daLegals = New OleDbDataAdapter

        cmdLegals.Connection = conSrc
        cmdCount.Connection = conSrc

        cmdDest.Connection = sqlDestConnection
        ' Resets the module-level warning flag before this run.
        mWarning = False

        Dim toTable As String = legalsTable

        cmdLegals.Connection = conSrc
        cmdDest.Connection = sqlDestConnection

        ' Selects non-deleted legal rows joined to their transaction item, excluding instrument
        ' numbers that start with '-' and limiting to a record-date cutoff. Ordering by record
        ' date, instrument and Sequence delivers each document's legals together and in sequence.
        strSQL = "SELECT tblDocLegal.TransactionItemId,tblTransactionItem.InstrumentNumber,Sequence" & _
                          " ,LegalDescription,Subdivision,LandLot,Lot,Unit,Block,District" & _
                          " ,PropertySection,Township,Range" & _
                          ", tblTransactionItem.DocType" & _
                          " FROM tblDocLegal" & _
                          " LEFT JOIN tblTransactionItem on tblDocLegal.TransactionItemId = tblTransactionItem.TransactionItemId" & _
                          " WHERE tblTransactionItem.RecordDate < '09/24/2012'" & _
                          " and tblTransactionItem.InstrumentNumber not like '-%'" & _
                          " and tblDocLegal.DeletedAfterVerify = 0" & _
                          " ORDER BY tblTransactionItem.RecordDate, tblTransactionItem.InstrumentNumber, Sequence"

        cmdLegals.CommandText = strSQL

        ' The COUNT(*) repeats the main query's filters so the count matches the rows read.
        ' Appending "" before Val turns a null scalar into 0.
        If ApplicationDeployment.IsNetworkDeployed Or Not frmMain.chkDataTable.Checked Then
            strSQL = "SELECT COUNT(*)" & _
                              " FROM tblDocLegal" & _
                              " LEFT JOIN tblTransactionItem on tblDocLegal.TransactionItemId = tblTransactionItem.TransactionItemId" & _
                              " WHERE tblTransactionItem.RecordDate < '09/24/2012'" & _
                              " and tblTransactionItem.InstrumentNumber not like '-%'" & _
                              " and tblDocLegal.DeletedAfterVerify = 0 "
            cmdCount.CommandText = strSQL
            totalCount = Val(cmdCount.ExecuteScalar & "")
        Else
            ' The alternative path fills a DataTable with the full query, with no command timeout,
            ' and counts its rows.
            daLegals.SelectCommand = cmdLegals
            daLegals.SelectCommand.CommandTimeout = 0
            daLegals.Fill(rs)
            totalCount = rs.Rows.Count
        End If

        ' Status is sized from totalCount so progress can be reported against it.
        Dim status As New Status(totalCount)
        drLegals = cmdLegals.executeReader
        ' The loop ends at the last row or as soon as the cancel checkbox on the main form is
        ' checked.
        While drLegals.Read And frmMain.CheckBoxCancel.Checked = False
            status.incrementCount()
            ProcessAcclaimLaserficheLegalUpdates(drLegals, sqlDestConnection, status)
        End While
        ' The reader is closed before the commands are disposed.
        drLegals.Close()
        cmdLegals.Dispose()
        cmdDest.Dispose()
        cmdCount.Dispose()
    End Sub


End Module
