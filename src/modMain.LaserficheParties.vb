' Builds Laserfiche index values for one table-of-contents id and stores the parties found in
' them. ProcessLaserfichePropValRecords reads every PROPVAL row for the tocid from the OleDb
' source. Each row goes to processLaserfichePropValRecord, which copies its value into a
' module-level LF field chosen by prop_id. When no usable recording date arrives, a fallback date
' is derived. ProcessLaserficheGrantorsGrantees later reads the filled grantor, grantee, surveyor
' and company fields and hands each name to ProcessLaserficheParties. Conversion logs collect in a
' shared list that is flushed to storage and cleared along the way.
Imports System.Data
Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain
Imports ConversionStorage.Exceptions
Imports System.Collections.Generic

Partial Module modMain

#Region "Variable declarations"

#End Region

    ''' <summary>
    ''' Fills the module-level LF fields from the PROPVAL rows of one tocid, then sets dtLFRecDate
    ''' when no row supplied it: first from the free-text date, then from the year, then from a
    ''' rolling default date.
    ''' </summary>
    Public Sub ProcessLaserfichePropValRecords(ByVal tocId As Integer, ByVal conSrc As OleDb.OleDbConnection, ByVal sqlDestConnection As SqlConnection, _
                                               ByVal logsList As List(Of ConversionLog))

        Dim dTable As System.Data.DataTable = New DataTable
        Dim command As SqlCommand = New SqlCommand
        Dim logs As New List(Of ConversionLog)

        Dim logTemplate As New ConversionLog() With {.DocNumber = "Unknown", .ConversionSection = GlobalMethods.ConversionSections.LFPropValData.ToString}
        Dim sTableName As String = "PROPVAL"
        Dim docID As Integer = 0

        Dim cmdSource = New OleDb.OleDbCommand()
        Dim txtCmd = New OleDb.OleDbCommand()
        Dim daSource = New OleDb.OleDbDataAdapter()

        cmdSource.Connection = conSrc
        txtCmd.Connection = conSrc
        command.Connection = sqlDestConnection

        ' tocId is an Integer, so the concatenated filter holds only digits.
        Dim sCmd As String = "SELECT * FROM " & sTableName & " WHERE tocid = " & tocId

        cmdSource.CommandText = sCmd
        Dim dataReader As OleDb.OleDbDataReader = cmdSource.executeReader()

        clearLaserficheFields()

        ' The loop stops as soon as the cancel checkbox on the main form is checked, leaving any
        ' remaining rows unread.
        Do While dataReader.Read() And Not frmMain.CheckBoxCancel.Checked

            processLaserfichePropValRecord(dataReader, logTemplate, logsList)
        Loop

        dataReader.Close()
        command.Dispose()
        cmdSource.Dispose()
        txtCmd.Dispose()

        ' dtLFRecDate equals Nothing only when it still holds the DateTime default, so the text,
        ' year and default fallbacks run only if no date property set a value.
        If dtLFRecDate = Nothing Then
            If Not String.IsNullOrEmpty(sLFRecDateTxt) Then
                Try
                    Dim sLFRecDateTxt_array() As String
                    ' Collapses doubled slashes and drops brackets, e.g. "3//15/1987]" becomes
                    ' "3/15/1987".
                    If sLFRecDateTxt.Contains("//") Or sLFRecDateTxt.Contains("]") Then sLFRecDateTxt = sLFRecDateTxt.Replace("//", "/").Replace("]", "")

                    'Remove everything after comma
                    Dim tmpRecDate As String = sLFRecDateTxt
                    ' Keeps only the text before the first comma, e.g. "03/15/1987, 10:00" becomes
                    ' "03/15/1987".
                    If sLFRecDateTxt.Contains(",") Then
                        tmpRecDate = sLFRecDateTxt.Split(",")(0)
                    End If

                    sLFRecDateTxt_array = tmpRecDate.Split("/")

                    Dim mm As String = ""
                    Dim dd As String = ""
                    Dim yyyy As String = ""

                    ' With two parts and a four-character first part, that part is read as MMDD,
                    ' e.g. "0315/1987" becomes "03/15/1987". If neither shape matches, mm, dd and
                    ' yyyy stay empty and the rebuilt text is "//".
                    If sLFRecDateTxt_array.Length = 2 Then
                        If sLFRecDateTxt_array(0).Length = 4 Then
                            mm = sLFRecDateTxt_array(0).Substring(0, 2)
                            dd = sLFRecDateTxt_array(0).Substring(2)
                            yyyy = sLFRecDateTxt_array(1)

                        ElseIf sLFRecDateTxt_array(1).Length = 6 Then
                            ' A six-character second part is read as DDYYYY, e.g. "03/151987"
                            ' becomes "03/15/1987".
                            mm = sLFRecDateTxt_array(0)
                            dd = sLFRecDateTxt_array(1).Substring(0, 2)
                            yyyy = sLFRecDateTxt_array(1).Substring(2)
                        End If

                        tmpRecDate = mm & "/" & dd & "/" & yyyy
                        ' Re-splitting gives three parts, so the rebuilt date also goes through
                        ' the three-part clean-up below.
                        sLFRecDateTxt_array = tmpRecDate.Split("/")
                    ElseIf sLFRecDateTxt_array.Length = 4 Then
                        ' Keeps the first three parts, e.g. "03/15/1987/2" becomes "03/15/1987".
                        ' The array still has four parts, so the three-part block is skipped and
                        ' this text goes straight to ParseDate.
                        tmpRecDate = sLFRecDateTxt_array(0) & "/" & sLFRecDateTxt_array(1) & "/" & sLFRecDateTxt_array(2)
                    End If

                    ' Repairs common typing slips: month or day "00" becomes "01", and a
                    ' three-character day with a leading zero loses it ("015" becomes "15").
                    If sLFRecDateTxt_array.Length = 3 Then

                        mm = sLFRecDateTxt_array(0)
                        If mm = "00" Then mm = "01"

                        dd = sLFRecDateTxt_array(1)
                        If dd = "00" Then
                            dd = "01"
                        ElseIf dd.Length = 3 And dd.StartsWith("0") Then
                            dd = dd.Substring(1)
                        End If

                        yyyy = sLFRecDateTxt_array(2)
                        ' "0987" becomes "1987". A five-character year containing "190" has each
                        ' "190" replaced, e.g. "19087" becomes "1987". A year longer than five
                        ' characters is cut to four, e.g. "198712" becomes "1987".
                        If yyyy.StartsWith("09") Then
                            yyyy = "19" & yyyy.Substring(2)
                        ElseIf yyyy.Contains("190") And yyyy.Length = 5 Then
                            yyyy = yyyy.Replace("190", "19")
                        ElseIf yyyy.Length > 5 Then
                            yyyy = yyyy.Substring(0, 4)
                        End If

                        tmpRecDate = mm & "/" & dd & "/" & yyyy
                    End If

                    ' An exception from parsing or from the steps above is swallowed, so a bad
                    ' text date leaves dtLFRecDate unchanged and the year fallback below decides.
                    dtLFRecDate = GlobalMethods.ParseDate(tmpRecDate, "Date", logsList, logTemplate, "")

                Catch ex As Exception
                End Try
            End If

            If dtLFRecDate = Nothing Then
                ' The year is used only when "01/01/" plus the year passes IsDate.
                If Not String.IsNullOrEmpty(sLFYear) AndAlso IsDate("01/01/" & sLFYear) Then
                    ' Day and month are both 01, so the result is January 1 in either day/month
                    ' order. A year that makes no date, e.g. "19??", takes the default date below.
                    dtLFRecDate = DateValue("01/01/" & sLFYear)

                    Try
                        ' recDateDictionary counts how many records received each date. Here the
                        ' count for this January 1 is raised by one. If the lookup fails, as for a
                        ' date not yet counted, the Catch adds the date with count 1.
                        Dim exDateCount As Integer = recDateDictionary.Item(dtLFRecDate)
                        exDateCount = exDateCount + 1
                        recDateDictionary.Remove(dtLFRecDate)
                        recDateDictionary.Add(dtLFRecDate, exDateCount)
                    Catch ex As Exception
                        recDateDictionary.Add(dtLFRecDate, 1)
                    End Try

                Else
                    ' No Try here, so DEFAULT_DATE must already be a key in recDateDictionary when
                    ' this branch runs.
                    Dim exDateCount As Integer = recDateDictionary.Item(DEFAULT_DATE)
                    exDateCount = exDateCount + 1
                    ' Each default date takes fewer than 5000 records. Example: a stored count of
                    ' 4999 becomes 5000, which fails the test, so DEFAULT_DATE moves one year
                    ' later and that record starts the new date's count at 1.
                    If exDateCount < 5000 Then
                        recDateDictionary.Remove(DEFAULT_DATE)
                        recDateDictionary.Add(DEFAULT_DATE, exDateCount)
                    Else
                        DEFAULT_DATE = DateAdd(DateInterval.Year, 1, DEFAULT_DATE)
                        recDateDictionary.Add(DEFAULT_DATE, 1)
                    End If

                    dtLFRecDate = DEFAULT_DATE
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles one PROPVAL row. All five value columns are read on every row, but only the field
    ''' matching prop_id is set. Later rows with the same property overwrite earlier ones, so the
    ''' last row wins.
    ''' </summary>
    Public Sub processLaserfichePropValRecord(ByVal dataReader As Object, ByVal logTemplate As ConversionLog, ByVal logsList As List(Of ConversionLog))
        Dim tocId As Integer = 0

        Try
            tocId = GlobalMethods.GetDataFieldAsInteger(dataReader, lfTocIdField, logsList, logTemplate)
            Dim propId As Integer = GlobalMethods.GetDataFieldAsInteger(dataReader, "prop_id", logsList, logTemplate)
            Dim strVal As String = GlobalMethods.GetDataField(dataReader, "str_val").Trim()
            Dim dateVal As DateTime = GlobalMethods.GetDataFieldAsDate(dataReader, "date_val", logsList, logTemplate)
            Dim numVal As Integer = GlobalMethods.GetDataFieldAsInteger(dataReader, "num_val", logsList, logTemplate)

            'Check for the required property IDs
            If propId = intLFReceptNumPropId Or propId = intLFLicenseNoPropId Or propId = intLFLicenseNoPropId Then
                ' TrimStart removes leading zeros, e.g. "000123" becomes "123"; a value of only
                ' zeros becomes an empty string.
                sLFReceptNum = strVal.TrimStart("0")
            ElseIf propId = intLFBegReceptNoPropID Then
                sLFBegReceptNo = strVal
            ElseIf propId = intLFEndReceptNoPropID Then
                sLFEndReceptNo = strVal
            ElseIf propId = intLFIdNumPropId Then
                sLFIdNum = strVal
            ElseIf propId = intLFApplicationNumberPropId Then
                sLFApplicationNumber = strVal.TrimStart("0")
            ElseIf propId = intLFRecDatePropId Then
                ' A direct date property fills dtLFRecDate, which skips all the text and year
                ' fallbacks in the caller.
                dtLFRecDate = dateVal
            ElseIf propId = intLFRecDateTxtPropId Then
                sLFRecDateTxt = strVal
            ElseIf propId = intLFBookPropId Or propId = intLFBookNoPropId Then
                sLFBook = strVal
            ElseIf propId = intLFPagePropId Or propId = intLFPageNoPropId Then
                sLFPage = strVal
            ElseIf propId = intLFGrantorsPropId Or propId = intLFGroomPropId Then
                sLFGrantors = strVal
            ElseIf propId = intLFGranteesPropId Or propId = intLFBridePropId Then
                sLFGrantees = strVal
            ElseIf propId = intLFDocTypePropId Then
                sLFDocType = strVal
            ElseIf propId = intLFPVSEQPropId Then
                sLFPVSEQ = strVal
            ElseIf propId = intLFCommentsPropId Then
                sLFComments = strVal
            ElseIf propId = intLFPlatNoPropId Then
                sLFPlatNo = strVal.TrimStart("0")
            ElseIf propId = intLFQuarterSecPropId Then
                sLFQuarterSec = strVal
            ElseIf propId = intLFSectionPropId Then
                sLFSection = strVal
            ElseIf propId = intLFTownshipPropId Then
                sLFTownship = strVal
            ElseIf propId = intLFRangePropId Then
                sLFRange = strVal
            ElseIf propId = intLFSubDivisionOtherPropId Then
                sLFSubDivisionOther = strVal
            ElseIf propId = intLFSurveyorPropId Then
                sLFSurveyor = strVal
            ElseIf propId = intLFCompanyPropId Then
                sLFCompany = strVal
            ElseIf propId = intLFSecUPropId Then
                sLFSecU = strVal
            ElseIf propId = intLFMiscTypePropId Or propId = intLFGGTypePropId Or propId = intLFOMITypePropId Then
                sLFType = strVal
            ElseIf propId = intLFYearPropId Then
                sLFYear = strVal
            ElseIf propId = intLFAlphaPropId Then
                sLFAlpha = strVal
            ElseIf propId = intLFBegDatePropId Then
                sLFBegDate = strVal
            ElseIf propId = intLFEndDatePropId Or propId = intLFEndDate2PropId Then
                sLFEndDate = strVal
            ElseIf propId = intLFIndexNamePropId Then
                sLFIndexName = strVal
            End If

            'If any log added for LFPropVal data, set the record's DocID to 0 and store in DB
            If logsList.Any Then

                ' No document id exists yet at this stage, so every entry in the shared list is
                ' stamped 0, including entries added by the caller. The list is cleared after
                ' storing so nothing is written twice.
                For Each log As ConversionLog In logsList
                    log.DocID = 0
                Next

                ConversionLogProvider.StoreConversionLogs(logsList)
                logsList.Clear()
            End If
        Catch ex As Exception
            ' Failures are written straight to the log with doc id 0 rather than added to
            ' logsList. tocId is still 0 if reading the tocid field itself threw.
            GlobalMethods.WriteConversionLog(0, logTemplate.DocNumber, tocId, Nothing, ex.Message, _
                                           If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), _
                                           String.Empty), "Exception occurred processing PROPVAL records", GlobalMethods.ConversionSections.LFPropValData.ToString, _
                                           GlobalMethods.EventType.Exception.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Splits the grantor and grantee strings on commas and stores one party per piece. Pieces are
    ''' not trimmed, so "SMITH, JONES" passes " JONES" on with its leading space. The surveyor is
    ''' stored as a grantor and the company as a grantee, each as a single name.
    ''' </summary>
    Public Sub ProcessLaserficheGrantorsGrantees(ByVal iDocID As Integer, ByVal dataReader As Object, _
                                                  ByVal sqlDestConnection As SqlConnection, ByVal cmdDest As SqlCommand, _
                                                  ByVal status As Status, ByVal logsList As List(Of ConversionLog))


        Dim tocId As Integer = GlobalMethods.GetDataField(dataReader, lfTocIdField)


        'Process GRANTOR/GRANTEE name
        If Not String.IsNullOrEmpty(sLFGrantors) Then

            Dim arrGrantors As String()
            arrGrantors = sLFGrantors.Split(",")

            For Each sGrantor As String In arrGrantors
                ProcessLaserficheParties(iDocID, sGrantor, sqlDestConnection, PartiesValidator.PartyType.Grantor, logsList)
            Next
        End If
        If Not String.IsNullOrEmpty(sLFGrantees) Then

            Dim arrGrantees As String()
            arrGrantees = sLFGrantees.Split(",")

            For Each sGrantee As String In arrGrantees
                ProcessLaserficheParties(iDocID, sGrantee, sqlDestConnection, PartiesValidator.PartyType.Grantee, logsList)
            Next
        End If
        If Not String.IsNullOrEmpty(sLFSurveyor) Then
            ProcessLaserficheParties(iDocID, sLFSurveyor, sqlDestConnection, PartiesValidator.PartyType.Grantor, logsList)
        End If
        If Not String.IsNullOrEmpty(sLFCompany) Then
            ProcessLaserficheParties(iDocID, sLFCompany, sqlDestConnection, PartiesValidator.PartyType.Grantee, logsList)
        End If

    End Sub

    ''' <summary>
    ''' Validates one name and stores it as a party of the given type for iDocID. Any exception
    ''' becomes a log entry instead of stopping the caller's loop.
    ''' </summary>
    Public Sub ProcessLaserficheParties(ByVal iDocID As Integer, ByVal partyName As String, _
                                             ByVal sqlDestConnection As SqlConnection, _
                                             ByVal partyType As PartiesValidator.PartyType, _
                                             ByVal logsList As List(Of ConversionLog))

        Dim partiesValidator As New PartiesValidator
        Dim logTemplate As New ConversionLog() With {.ConversionSection = GlobalMethods.ConversionSections.LFParties.ToString}
        ' Log entries for parties carry the receipt number read from PROPVAL as their document
        ' number.
        logTemplate.DocNumber = sLFReceptNum

        Try
            ' Names longer than 70 characters are cut to their first 70.
            If partyName.Length > 70 Then
                partyName = partyName.Substring(0, 70)
            End If
            'Create a party structure
            partiesValidator.setPartyName(partyName, logsList, logTemplate)
            ' The sort order is one past the value GetPartySort returns for this document and
            ' party type. That value is read again for each name, so names stored in a loop get
            ' increasing orders.
            Dim iSortOrder As Integer = GlobalMethods.GetPartySort(sqlDestConnection, iDocID, partyType)
            partiesValidator.setSortOrder(iSortOrder + 1, logsList, logTemplate)
            partiesValidator.setPartyType(partyType)
            partiesValidator.setDocID(iDocID)

            '..Insert the party information into the database
            Dim party As New Party()
            party = partiesValidator.Validate()
            ' Validate returning Nothing means the party is not stored; nothing else is written
            ' here for that case.
            If Not party Is Nothing Then
                Parties.StoreParty(party)
            End If

        Catch ex As Exception
            'Write the exception to the log table
            Dim exceptionLog = New ConversionLog()
            With exceptionLog
                .DocID = iDocID
                .DocNumber = logTemplate.DocNumber
                .OriginalValue = String.Empty
                .NewValue = String.Empty
                .Exception = ex.Message
                .InnerException = String.Empty
                .Comment = "Exception occurred writing party record"
                .ConversionSection = GlobalMethods.ConversionSections.LFParties.ToString()
                .Type = GlobalMethods.EventType.Exception.ToString()
            End With

            ' The entry joins the shared list and is stored with this document's id by the flush
            ' below.
            logsList.Add(exceptionLog)

        End Try

        ' Also flushes the exception log added in the Catch above, and the entries the caller
        ' gathered for this document, all stamped with the document's id.
        If logsList.Any Then
            For Each log As ConversionLog In logsList
                log.DocID = iDocID
            Next
            ConversionLogProvider.StoreConversionLogs(logsList)
            logsList.Clear()
        End If

    End Sub


End Module
