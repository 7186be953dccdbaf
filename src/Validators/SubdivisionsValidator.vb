' Fills one Subdivision, with the name cut to 255 characters and the code to 50 through
' CutToLength. When the caller marks a field required and it ends up empty, an Invalid_Entry entry
' is logged, but Validate still returns the object.
Imports ConversionStorage.Domain

''' <summary>
''' Builds a Subdivision; bRequired logs an empty name or code.
''' </summary>
Public Class SubdivisionsValidator

    Private mSubdivision As New Subdivision()

    Public Sub setSubdivisionName(ByVal sName As String, ByVal bRequired As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mSubdivision.SubdivisionName = CutToLength(sName, 255, "Subdivision name", logs, logTemplate)
        ' The test is on the cleaned value, so input that cleaning leaves empty is logged too,
        ' with the raw input as the original value.
        If bRequired AndAlso mSubdivision.SubdivisionName = String.Empty Then LogChange(logs, logTemplate, "Subdivision name is empty", sName, String.Empty, EventType.Invalid_Entry)
    End Sub

    Public Sub setSubdivisionCode(ByVal sCode As String, ByVal bRequired As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mSubdivision.SubdivisionCode = CutToLength(sCode, 50, "Subdivision code", logs, logTemplate)
        If bRequired AndAlso mSubdivision.SubdivisionCode = String.Empty Then LogChange(logs, logTemplate, "Subdivision code is empty", sCode, String.Empty, EventType.Invalid_Entry)
    End Sub

    Public Function Validate() As Subdivision
        Return mSubdivision
    End Function

End Class
