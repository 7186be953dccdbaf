Imports System.Reflection

Public Class StartTests

    ''' <summary>
    ''' Starts the program the way its application framework does (OnCreateMainForm) and shows the
    ''' main form it creates.
    ''' </summary>
    <Fact>
    Public Sub StartShowsMainFormWithItsControls()
        Dim appType = GetType(PriraRel.frmMain).Assembly.GetType("PriraRel.My.MyApplication")
        Dim app = Activator.CreateInstance(appType, True)
        appType.GetMethod("OnCreateMainForm", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(app, Nothing)
        Dim form = CType(appType.GetProperty("MainForm", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(app), PriraRel.frmMain)
        form.Show()
        Application.DoEvents()
        Assert.True(form.Visible)
        Assert.Equal("Convert", form.btnConvert.Text)
        Assert.Contains(form.mnuMain.Items.Cast(Of ToolStripItem)(), Function(i) i Is form.FileToolStripMenuItem1)
        form.Close()
    End Sub

End Class
