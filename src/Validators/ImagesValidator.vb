Imports ConversionStorage.Domain

''' <summary>
''' Builds an Image (one page of a document).
''' </summary>
Public Class ImagesValidator

    Private mImage As New Image()

    Public Sub setDocID(ByVal iDocID As Integer)
        mImage.DocID = iDocID
    End Sub

    Public Sub setPageNumber(ByVal iPageNumber As Integer)
        mImage.PageNumber = iPageNumber
    End Sub

    Public Sub setFileName(ByVal sFileName As String)
        mImage.FileName = sFileName
    End Sub

    Public Sub setRelativePath(ByVal sRelativePath As String)
        mImage.RelativePath = sRelativePath
    End Sub

    ''' <summary>
    ''' 1 for a public page, 2 for a confidential one.
    ''' </summary>
    Public Sub setImageType(ByVal iImageType As Integer)
        mImage.ImageType = iImageType
    End Sub

    ''' <summary>
    ''' The image; Nothing without a document or a file name.
    ''' </summary>
    Public Function Validate() As Image
        If mImage.DocID <= 0 OrElse String.IsNullOrEmpty(mImage.FileName) Then Return Nothing
        Return mImage
    End Function

End Class
