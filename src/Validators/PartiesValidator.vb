Imports ConversionStorage.Domain

''' <summary>
''' Builds a Party (a grantor or grantee of a document).
''' </summary>
Public Class PartiesValidator

    Public Enum PartyType
        Grantor
        Grantee
    End Enum

    Private mParty As New Party()

    ''' <summary>
    ''' The name, cleaned and cut to its column; an empty name is logged and the party is not stored.
    ''' </summary>
    Public Sub setPartyName(ByVal sPartyName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.PartyName = CutToLength(sPartyName, 255, "Party name", logs, logTemplate)
        If mParty.PartyName = String.Empty Then LogChange(logs, logTemplate, "Empty party name, party not converted", sPartyName, String.Empty, EventType.Invalid_Entry)
    End Sub

    Public Sub setSortOrder(ByVal iSortOrder As Integer, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParty.SortOrder = iSortOrder
    End Sub

    Public Sub setPartyType(ByVal ePartyType As PartyType)
        mParty.PartyType = ePartyType
    End Sub

    Public Sub setDocID(ByVal iDocID As Integer)
        mParty.DocID = iDocID
    End Sub

    ''' <summary>
    ''' The party; Nothing when it has no name.
    ''' </summary>
    Public Function Validate() As Party
        If String.IsNullOrEmpty(mParty.PartyName) Then Return Nothing
        Return mParty
    End Function

End Class
