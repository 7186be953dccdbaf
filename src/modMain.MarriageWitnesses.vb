Imports System.Collections.Generic
Imports System.Linq
Imports ConversionStorage
Imports wcDataController = ConversionStorage.DataController

Partial Module modMain
    '::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::
    'VARIABLES:
    '::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::

    'Marriage Licenses

    'witnesses


    ''' <summary>
    ''' Builds up to three witness records (witness 1, witness 2 and the officient) from one source
    ''' row, then either updates matching existing records or inserts them all at once. Any
    ''' exception ends the whole method and adds one MarriageParties exception entry to logsList.
    ''' The logs are not stored here; the caller's list keeps them.
    ''' </summary>
    Public Sub ProcessWitnessData(ByVal dataReader As Object, ByVal sqlDestConnection As SqlClient.SqlConnection, ByVal iDocID As Integer, _
                                         ByVal docNumToLog As String, ByVal logTemplate As Domain.ConversionLog, _
                                         ByVal logsList As List(Of Domain.ConversionLog), ByVal licenseId As Integer?, _
                                                                                                               ByVal dataMode As String)
        Try
            Dim currWitness As Domain.MarriageWitness
            Dim groomWitness As Domain.MarriageWitness
            Dim brideWitness As Domain.MarriageWitness
            Dim officientWitness As Domain.MarriageWitness

            '-----------------------------------------------------------------------------
            'get and prepare data
            '-----------------------------------------------------------------------------
            Dim witnessesList As New List(Of Domain.MarriageWitness)

            '---------
            'witness 1
            '---------
            Dim witness1Validator As New MarriageWitnessesValidator
            ' licenseId is nullable and is passed through as it is; the same value is used later
            ' in update mode as part of the lookup key.
            witness1Validator.setLicenseID(licenseId)
            witness1Validator.setWitnessType(MarriageWitnessesValidator.Type.Witness)
            witness1Validator.setFullName(GlobalMethods.GetDataField(dataReader, marriageWitness1NameField), logsList, logTemplate)
            witness1Validator.setStreet(GlobalMethods.GetDataField(dataReader, marriageWitness1AddressField), logsList, logTemplate)
            witness1Validator.setCity(GlobalMethods.GetDataField(dataReader, marriageWitness1CityField), logsList, logTemplate)
            ' setState is the only setter given the destination connection, so state checks depend
            ' on data in the target database and not only on the source value.
            witness1Validator.setState(sqlDestConnection, GlobalMethods.GetDataField(dataReader, marriageWitness1StateField), logsList, logTemplate)
            witness1Validator.setZip(GlobalMethods.GetDataField(dataReader, marriageWitness1ZipField), logsList, logTemplate)
            groomWitness = New Domain.MarriageWitness()
            ' Validate may return Nothing, and the IsNothing check below handles that, so a
            ' witness that fails validation is left out of both the insert list and the update
            ' branch. The instance created on the line above is always replaced.
            groomWitness = witness1Validator.Validate()
            If Not IsNothing(groomWitness) Then
                witnessesList.Add(groomWitness)
            End If

            '---------
            'witness 2
            '---------
            Dim witness2Validator As New MarriageWitnessesValidator
            witness2Validator.setLicenseID(licenseId)
            witness2Validator.setWitnessType(MarriageWitnessesValidator.Type.Witness)
            witness2Validator.setFullName(GlobalMethods.GetDataField(dataReader, marriageWitness2NameField), logsList, logTemplate)
            witness2Validator.setStreet(GlobalMethods.GetDataField(dataReader, marriageWitness2AddressField), logsList, logTemplate)
            witness2Validator.setCity(GlobalMethods.GetDataField(dataReader, marriageWitness2CityField), logsList, logTemplate)
            ' Both plain witnesses get Type.Witness, so in update mode the name is the only part
            ' of the lookup key that tells witness 1 from witness 2.
            witness2Validator.setState(sqlDestConnection, GlobalMethods.GetDataField(dataReader, marriageWitness2StateField), logsList, logTemplate)
            witness2Validator.setZip(GlobalMethods.GetDataField(dataReader, marriageWitness2ZipField), logsList, logTemplate)
            brideWitness = New Domain.MarriageWitness()
            brideWitness = witness2Validator.Validate()
            If Not IsNothing(brideWitness) Then
                witnessesList.Add(brideWitness)
            End If

            '----------
            'Officient
            '----------
            Dim officientWitnessValidator As New MarriageWitnessesValidator
            officientWitnessValidator.setLicenseID(licenseId)
            officientWitnessValidator.setWitnessType(MarriageWitnessesValidator.Type.Officient)
            officientWitnessValidator.setFullName(GlobalMethods.GetDataField(dataReader, marriageOfficientNameField), logsList, logTemplate)
            officientWitnessValidator.setStreet(GlobalMethods.GetDataField(dataReader, marriageOfficientAddressField), logsList, logTemplate)
            officientWitnessValidator.setCity(GlobalMethods.GetDataField(dataReader, marriageOfficientCityField), logsList, logTemplate)
            officientWitnessValidator.setState(sqlDestConnection, GlobalMethods.GetDataField(dataReader, marriageOfficientStateField), logsList, logTemplate)
            officientWitnessValidator.setZip(GlobalMethods.GetDataField(dataReader, marriageOfficientZipField), logsList, logTemplate)
            ' setTitle is called after the address setters. It is the one field that a plain
            ' witness validator never receives.
            officientWitnessValidator.setTitle(GlobalMethods.GetDataField(dataReader, marriageOfficientTitleField), logsList, logTemplate)
            officientWitness = New Domain.MarriageWitness()
            officientWitness = officientWitnessValidator.Validate()
            If Not IsNothing(officientWitness) Then
                witnessesList.Add(officientWitness)
            End If

            '-----------------------------------------------------------------------------
            'now write the data
            '-----------------------------------------------------------------------------
            If witnessesList.Any() Then

                'update the existing records if running in update mode
                If dataMode = "Update Records" Then

                    'update the first (groom) witness
                    If Not IsNothing(groomWitness) Then
                        ' The existing row is found by license, name and type, and then the
                        ' validated values are merged into it. A witness whose name changed in the
                        ' source will therefore not match its earlier stored row.
                        currWitness = wcDataController.MarriageWitness.GetMarriageWitness(licenseId, groomWitness.Name, groomWitness.Type)
                        currWitness = GlobalMethods.UpdateExistingMarriageWitnessFields(currWitness, groomWitness)
                        wcDataController.MarriageWitness.UpdateMarriageWitness(currWitness)
                    End If

                    'update the second (bride) witness
                    If Not IsNothing(brideWitness) Then
                        currWitness = wcDataController.MarriageWitness.GetMarriageWitness(licenseId, brideWitness.Name, brideWitness.Type)
                        currWitness = GlobalMethods.UpdateExistingMarriageWitnessFields(currWitness, brideWitness)
                        wcDataController.MarriageWitness.UpdateMarriageWitness(currWitness)
                    End If

                    'update the third (officient) witness
                    If Not IsNothing(officientWitness) Then
                        currWitness = wcDataController.MarriageWitness.GetMarriageWitness(licenseId, officientWitness.Name, officientWitness.Type)
                        currWitness = GlobalMethods.UpdateExistingMarriageWitnessFields(currWitness, officientWitness)
                        wcDataController.MarriageWitness.UpdateMarriageWitness(currWitness)
                    End If

                Else
                    ' Insert mode stores every validated witness in one call, in the order witness
                    ' 1, witness 2, officient.
                    wcDataController.MarriageWitness.StoreMarriageWitnesses(witnessesList)
                End If

            End If

        Catch ex As Exception
            '--------------------------------------------------------------------
            'log the conversion error
            '--------------------------------------------------------------------
            Dim log = New Domain.ConversionLog()
            log.DocID = iDocID
            log.DocNumber = docNumToLog
            log.OriginalValue = String.Empty
            log.NewValue = String.Empty
            log.Exception = ex.Message
            log.InnerException = String.Empty
            log.Comment = "Exception occurred writing marriage witness data"
            log.ConversionSection = GlobalMethods.ConversionSections.MarriageParties.ToString
            log.Type = GlobalMethods.EventType.Exception.ToString
            logsList.Add(log)
        End Try

    End Sub

    ''' <summary>
    ''' For one license row, reads all matching bride rows and then all matching groom rows from the
    ''' source through ODBC, and sends each row to the party processing and then to the parent
    ''' processing. Whatever happens, any logs gathered so far, including those from earlier
    ''' callers, are stored and then cleared from the shared list when the method ends.
    ''' </summary>
    Public Sub ProcessMarriagePartiesFromDBTable(ByVal dataReader As Object, ByVal sqlDestConnection As SqlClient.SqlConnection, ByVal iDocID As Integer, _
                                          ByVal docNumToLog As String, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog), ByVal licenseId As Integer?)
        Try
            Dim sqlCommand As New Odbc.OdbcCommand
            Dim dataTable As New DataTable
            Dim dataAdapter As New Odbc.OdbcDataAdapter
            Dim partyReader As Odbc.OdbcDataReader
            Dim curSqlStmt As String
            Dim licenseNumber As String
            ' Passed to the reader and cleaner calls so their log entries carry this section. The
            ' exception entry in the Catch block sets its own MarriageParties section instead.
            Dim logTemplate As New ConversionStorage.Domain.ConversionLog With {.ConversionSection = GlobalMethods.ConversionSections.AcclaimMarriageLic.ToString}

            'iterators
            Dim iTotalRows As Integer
            Dim iIndex As Integer
            Dim iBrideIndex As Integer
            Dim iGroomIndex As Integer

            'get data from the reader
            licenseNumber = GlobalMethods.GetDataFieldAsInteger(dataReader, marriageLicenseNumberField, logs, logTemplate)
            ' The cleaned license number is the value bound to the placeholder in both queries
            ' below.
            licenseNumber = Cleaner.cleanText(licenseNumber, logs, logTemplate)

            'pass the license number as a parameter
            sqlCommand.Parameters.AddWithValue("@licenseNumber", licenseNumber)

            '------------------
            'get the brides
            '------------------
            'get the data from the table
            curSqlStmt = "SELECT * FROM " & marriageBrideTable & " WHERE " & marriageLicenseNumberField & " = ?"
            sqlCommand.CommandText = curSqlStmt
            dataAdapter.SelectCommand = sqlCommand
            ' The filled table is used only to count matching rows; the rows themselves are read
            ' again through the reader below.
            dataAdapter.Fill(dataTable)

            'init the data table iteration
            iTotalRows = dataTable.Rows.Count
            ' iIndex is counted from 1 inside the loop. For example, with three brides the calls
            ' get (1,3), (2,3) and (3,3).
            iIndex = 0
            ' This runs the same query a second time. Since the count comes from a separate
            ' execution, it is the row count at Fill time.
            partyReader = sqlCommand.ExecuteReader()

            'now loop each row
            While partyReader.Read()

                '------------------------------
                'process the bride
                '------------------------------
                iIndex = iIndex + 1

                'process the data
                iBrideIndex = ProcessMarriageParties(partyReader, sqlDestConnection, iIndex, iTotalRows, logs, licenseId, MarriagePartiesValidator.Type.Bride)

                'process the parent data
                ProcessMarriagePartiesParents(partyReader, sqlDestConnection, iIndex, iTotalRows, logs, iBrideIndex)
            End While

            'close the bride result set
            partyReader.Close()


            '------------------
            'get the grooms
            '------------------
            'get the data from the table
            curSqlStmt = "SELECT * FROM " & marriageGroomTable & " WHERE " & marriageLicenseNumberField & " = ?"
            ' The command object and its license-number parameter are reused; only the table name
            ' in the text changes.
            sqlCommand.CommandText = curSqlStmt
            dataAdapter.SelectCommand = sqlCommand
            ' Fill adds to rows that are already in the table, so without Clear the groom total
            ' would also count the bride rows.
            dataTable.Clear()
            dataAdapter.Fill(dataTable)

            'init the data table iteration
            iTotalRows = dataTable.Rows.Count
            iIndex = 0
            ' The bride reader was closed above; it must be closed before this second
            ' ExecuteReader on the same command.
            partyReader = sqlCommand.ExecuteReader()

            'now loop each row
            While partyReader.Read()

                '------------------------------
                'process the groom
                '------------------------------
                iIndex = iIndex + 1

                'process the data
                iGroomIndex = ProcessMarriageParties(partyReader, sqlDestConnection, iIndex, iTotalRows, logs, licenseId,
                                                                                              MarriagePartiesValidator.Type.Groom)

                'process the parent data
                ProcessMarriagePartiesParents(partyReader, sqlDestConnection, iIndex, iTotalRows, logs, iGroomIndex)
            End While


            'close the result set
            partyReader.Close()

            'clean up
            sqlCommand.Dispose()

        Catch ex As Exception
            '--------------------------------------------------------------------
            'log the conversion error
            '--------------------------------------------------------------------
            Dim log = New Domain.ConversionLog()
            ' An exception in either loop skips all remaining rows for this license, including
            ' every groom row if the failure happens during the brides.
            log.DocID = iDocID
            log.DocNumber = docNumToLog
            log.OriginalValue = String.Empty
            log.NewValue = String.Empty
            log.Exception = ex.Message
            log.InnerException = String.Empty
            log.Comment = "Exception occurred writing marraige party record"
            log.ConversionSection = GlobalMethods.ConversionSections.MarriageParties.ToString
            log.Type = GlobalMethods.EventType.Exception.ToString
            logs.Add(log)
        End Try

        '--------------------------------------------------------------------
        'log the errors
        '--------------------------------------------------------------------
        If logs.Any() Then
            wcDataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If

    End Sub

End Module
