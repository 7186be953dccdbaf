' Hands one marriage license's party data to a bride step and then a groom step, giving both the
' same source readers, destination connection, document id, log template and shared log list.
Imports ConversionStorage.Domain
Imports System.Collections.Generic
Imports System.Data.SqlClient

Imports System.Reflection


Partial Module modMain

#Region "Marriage License Conversion"

    ''' <summary>
    ''' The groom step runs only after the bride step returns, so an exception in the bride step
    ''' skips the groom step; licenseId may be Nothing and is forwarded unchanged.
    ''' </summary>
    Public Sub ProcessMarriagePartiesFromMainData(marriageLicenseDataReader As Object, transItemDataReader As Object, _
                                                  sqlDestConnection As SqlConnection, iDocID As Integer, docNumToLog As String, _
                                                  logTemplate As ConversionLog, logsList As List(Of ConversionLog), licenseId As Integer?)


        'First party is BRIDE.
        processBridePartyOneData(marriageLicenseDataReader, transItemDataReader, sqlDestConnection, iDocID, docNumToLog, logTemplate, logsList, licenseId)
        'Second party is GROOM.
        processGroomPartyTwoData(marriageLicenseDataReader, transItemDataReader, sqlDestConnection, iDocID, docNumToLog, logTemplate, logsList, licenseId)

    End Sub

#End Region

End Module
