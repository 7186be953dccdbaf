''' <summary>
''' The progress of a running job, shown in frmMain.lblStatus as "text  n of total". Each update
''' also lets the form handle its events, so Cancel can be clicked.
''' </summary>
Public Class Status

    Private iCount As Integer
    Private iTotal As Integer
    Private sText As String = String.Empty

    Public Sub New()
    End Sub

    Public Sub New(ByVal total As Integer)
        iTotal = total
    End Sub

    ''' <summary>
    ''' Counts one more item done.
    ''' </summary>
    Public Sub incrementCount()
        iCount += 1
        ShowStatus()
    End Sub

    ''' <summary>
    ''' Shows the text with the count; bWriteToLog also writes the text to ConversionLog.txt.
    ''' </summary>
    Public Sub UpdateStatus(ByVal sMessage As String, Optional ByVal bWriteToLog As Boolean = False)
        sText = sMessage
        ShowStatus()
        If bWriteToLog Then frmMain.WriteLogEntry(sMessage)
    End Sub

    ''' <summary>
    ''' Shows a closing message, and with bShowDialog also in a message box.
    ''' </summary>
    Public Sub UpdateMessage(ByVal sMessage As String, ByVal bShowDialog As Boolean)
        frmMain.lblStatus.Text = sMessage
        Application.DoEvents()
        If bShowDialog Then MessageBox.Show(sMessage)
    End Sub

    Private Sub ShowStatus()
        frmMain.lblStatus.Text = If(iTotal > 0, sText & "  " & iCount & " of " & iTotal, sText)
        Application.DoEvents()
    End Sub

End Class
