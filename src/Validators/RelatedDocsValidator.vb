Imports ConversionStorage.Domain

''' <summary>
''' Builds a RelatedDocument; the caller fills in the related document.
''' </summary>
Public Class RelatedDocsValidator

    Private mRelatedDoc As New RelatedDocument()

    Public Sub setDocID(ByVal iDocID As Integer)
        mRelatedDoc.DocID = iDocID
    End Sub

    Public Function Validate() As RelatedDocument
        Return mRelatedDoc
    End Function

End Class
