Imports System.Globalization
Imports System.Text
Imports ConversionStorage.Domain

''' <summary>
''' Cleans source text before it goes to a destination field. A Module, so modMain can also call
''' cleanText unqualified.
''' </summary>
Public Module Cleaner

    ''' <summary>
    ''' The text trimmed, with tabs and line breaks turned into spaces and other control, format and
    ''' unassigned characters dropped. A change beyond the trim is logged (when logs is given).
    ''' </summary>
    Public Function cleanText(ByVal sText As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog) As String
        If sText Is Nothing Then Return String.Empty
        Dim sbClean As New StringBuilder()
        For Each c As Char In sText
            Select Case Char.GetUnicodeCategory(c)
                Case UnicodeCategory.Control, UnicodeCategory.LineSeparator, UnicodeCategory.ParagraphSeparator
                    If Char.IsWhiteSpace(c) Then sbClean.Append(" "c)
                Case UnicodeCategory.Format, UnicodeCategory.Surrogate, UnicodeCategory.PrivateUse, UnicodeCategory.OtherNotAssigned
                Case Else
                    sbClean.Append(c)
            End Select
        Next
        Dim sClean As String = sbClean.ToString().Trim()
        If sClean <> sText.Trim() Then
            LogChange(logs, logTemplate, "Non-printable characters removed", sText, sClean, GlobalMethods.EventType.Invalid_Entry)
        End If
        Return sClean
    End Function

End Module
