' Builds one legal description row for a document. Text setters run through CutToLength with a
' column length, a label and the caller's logs. Notes go through cleanText, and ids and numbers
' are stored as given. Validate returns the row without further checks.
Imports ConversionStorage.Domain

''' <summary>
''' Builds a Legal (a legal description of a document); text is cleaned and cut to its column.
''' </summary>
Public Class LegalsValidator

    ''' <summary>
    ''' Created with the validator and never reset, so each legal description needs its own
    ''' validator.
    ''' </summary>
    Private mLegal As New Legal()

    Public Sub setDocID(ByVal iDocID As Integer)
        mLegal.DocID = iDocID
    End Sub

    ''' <summary>
    ''' SubdivisionID is stored as passed; this class does not look it up.
    ''' </summary>
    Public Sub setSubdivisionID(ByVal iSubdivisionID As Integer)
        mLegal.SubdivisionID = iSubdivisionID
    End Sub

    Public Sub setSection(ByVal sSection As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Section, township, range, lot and block share a 50 character column. Custom1, Custom2
        ' and Legal allow 255.
        mLegal.Section = CutToLength(sSection, 50, "Section", logs, logTemplate)
    End Sub

    Public Sub setTwp(ByVal sTwp As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLegal.Twp = CutToLength(sTwp, 50, "Township", logs, logTemplate)
    End Sub

    Public Sub setRange(ByVal sRange As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLegal.Range = CutToLength(sRange, 50, "Range", logs, logTemplate)
    End Sub

    Public Sub setCustom1(ByVal sCustom1 As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLegal.Custom1 = CutToLength(sCustom1, 255, "Custom1", logs, logTemplate)
    End Sub

    Public Sub setCustom2(ByVal sCustom2 As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLegal.Custom2 = CutToLength(sCustom2, 255, "Custom2", logs, logTemplate)
    End Sub

    Public Sub setLegal(ByVal sLegal As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLegal.Legal = CutToLength(sLegal, 255, "Legal", logs, logTemplate)
    End Sub

    Public Sub setLot(ByVal sLot As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLegal.Lot = CutToLength(sLot, 50, "Lot", logs, logTemplate)
    End Sub

    Public Sub setBlock(ByVal sBlock As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mLegal.Block = CutToLength(sBlock, 50, "Block", logs, logTemplate)
    End Sub

    Public Sub setNotes(ByVal sNotes As String)
        ' Notes are cleaned with no log list or template and are not cut to a length, unlike the
        ' other text fields.
        mLegal.Notes = cleanText(sNotes, Nothing, Nothing)
    End Sub

    Public Sub setPage(ByVal iPage As Integer)
        mLegal.Page = iPage
    End Sub

    ''' <summary>
    ''' Page and LegalSort are plain integers stored with no range check.
    ''' </summary>
    Public Sub setLegalSort(ByVal iLegalSort As Integer)
        mLegal.LegalSort = iLegalSort
    End Sub

    Public Function Validate() As Legal
        Return mLegal
    End Function

End Class
