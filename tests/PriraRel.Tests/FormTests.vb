Public Class FormTests

    ''' <summary>
    ''' Save Server Settings stores the boxes; a new form's Load puts them back and fills the
    ''' department lists.
    ''' </summary>
    <Fact>
    Public Sub SaveSettingsThenLoadRestoresTheFields()
        Dim saved As New PriraRel.frmMain()
        saved.txtDestSql.Text = "127.0.0.1,14330"
        saved.txtDestDatabase.Text = "Recorder"
        saved.txtLogFolder.Text = "/tmp/logs"
        saved.SaveSettings()
        PriraRel.My.MySettings.Default.Reload()

        Dim loaded As New PriraRel.frmMain()
        loaded.Show()
        Assert.Equal("127.0.0.1,14330", loaded.txtDestSql.Text)
        Assert.Equal("Recorder", loaded.txtDestDatabase.Text)
        Assert.Equal("/tmp/logs", loaded.txtLogFolder.Text)
        Assert.Equal("", loaded.txtSharedServer.Text)
        Assert.Contains("Real Estate", loaded.cboDepartments.Items.Cast(Of String)())
        loaded.Close()
    End Sub

    ''' <summary>
    ''' Both death mappings keep the recorded-date column they name.
    ''' </summary>
    <Fact>
    Public Sub DeathMappingsKeepTheRecordedDateColumn()
        Dim form As New PriraRel.frmMain()
        ' The mappings are module fields that the section tests set too: put them back after.
        Dim saved = GetType(PriraRel.modMain).GetFields().Where(Function(f) f.Name.StartsWith("death")).ToDictionary(Function(f) f, Function(f) f.GetValue(Nothing))
        Try
            form.SetOLEDeathVariables()
            Assert.Equal("DateEntered", PriraRel.modMain.deathRecDateField)
            form.setODBCDeathVariables()
            Assert.Equal("RecordDate", PriraRel.modMain.deathRecDateField)
        Finally
            For Each field In saved
                field.Key.SetValue(Nothing, field.Value)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub AutoFormatDateNormalisesTypedDates()
        Dim form As New PriraRel.frmMain()
        Assert.Equal("01/01/2012", form.AutoFormatDate("010112"))
        Assert.Equal("01/01/2012", form.AutoFormatDate("1/1/12"))
        Assert.Equal("12/25/2013", form.AutoFormatDate("12252013"))
        Assert.Equal("03/04/2015", form.AutoFormatDate("3/4/2015"))
        Assert.Equal("soon", form.AutoFormatDate("soon"))
        Assert.Equal("", form.AutoFormatDate(""))
    End Sub

End Class
