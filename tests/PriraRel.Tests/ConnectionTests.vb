Imports System.Data.SqlClient

Public Class ConnectionTests

    ''' <summary>
    ''' Runs a menu action; when it opens a dialog of the given type, reads it and closes it.
    ''' </summary>
    Private Shared Function ReadDialog(ByVal action As Action, ByVal sTypeName As String, ByVal read As Func(Of Form, String)) As String
        Dim sRead As String = Nothing
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       If f.GetType().Name = sTypeName Then
                                           sRead = read(f)
                                           f.Close()
                                       End If
                                   Next
                               End Sub
        timer.Start()
        action()
        timer.Stop()
        Return sRead
    End Function

    Private Shared Function MessageCaption(ByVal action As Action) As String
        Return ReadDialog(action, "MessageBoxForm", Function(f) f.Text)
    End Function

    <Fact>
    Public Sub CheckDestinationReportsSuccessAndFailure()
        Using db As New TestDatabase()
            Dim form As New PriraRel.frmMain()
            form.Show()
            form.txtDestSql.Text = TestDatabase.Server
            form.txtDestDatabase.Text = db.Name
            Assert.Equal("Connection successful", MessageCaption(Sub() form.CheckDestinationToolStripMenuItem1.PerformClick()))
            form.txtDestDatabase.Text = "NoSuchCatalog"
            Assert.Equal("Database or server not found", MessageCaption(Sub() form.CheckDestinationToolStripMenuItem1.PerformClick()))
            form.Close()
        End Using
    End Sub

    ''' <summary>
    ''' View Conversion Log shows the destination's ConversionLog rows.
    ''' </summary>
    <Fact>
    Public Sub ViewConversionLogShowsTheLogRows()
        Using db As New TestDatabase()
            db.CreateTrackingTables()
            PriraRel.GlobalMethods.WriteConversionLog(3, "D-3", "", "", "", "", "Begin conversion", "Conversion", "Start Conversion")
            PriraRel.GlobalMethods.WriteConversionLog(4, "D-4", "", "", "", "", "Duplicate", "AcclaimDocuments", "Duplicate Doc Numbers")
            Dim form As New PriraRel.frmMain()
            form.Show()
            form.txtDestSql.Text = TestDatabase.Server
            form.txtDestDatabase.Text = db.Name
            Dim sShown = ReadDialog(Sub() form.ViewConversionLogToolStripMenuItem1.PerformClick(), "frmLog",
                                    Function(f) String.Join(",", CType(f, PriraRel.frmLog).dgvLog.Rows.Cast(Of DataGridViewRow)().
                                                            Where(Function(r) Not r.IsNewRow).Select(Function(r) CStr(r.Cells("DocNumber").Value))))
            Assert.Equal("D-3,D-4", sShown)
            form.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Convert opens the destination and points DataController at it, then stops at the Acclaim
    ''' source: Mono has no OLE DB. A wrong destination stops it at once.
    ''' </summary>
    <Fact>
    Public Sub ConvertOpensTheDestinationThenStopsAtTheAcclaimSource()
        Using db As New TestDatabase()
            Dim form = PriraRel.My.MyProject.Forms.frmMain
            form.Show()
            form.txtDestSql.Text = TestDatabase.Server
            form.txtDestDatabase.Text = "NoSuchCatalog"
            Assert.Throws(Of SqlException)(Sub() form.btnConvert.PerformClick())
            form.txtDestDatabase.Text = db.Name
            Assert.Throws(Of NotImplementedException)(Sub() form.btnConvert.PerformClick())
        End Using
    End Sub

    ''' <summary>
    ''' The conversion module that Convert runs initializes under a day-first culture too.
    ''' </summary>
    <Fact>
    Public Sub ConversionModuleInitializesUnderADayFirstCulture()
        Dim domain = AppDomain.CreateDomain("DayFirst", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            domain.DoCallBack(AddressOf ReadGoLiveDateUnderADayFirstCulture)
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    Private Shared Sub ReadGoLiveDateUnderADayFirstCulture()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        ' Read in a lambda: Mono may initialize modMain when it compiles the method that reads it.
        Dim goLiveDate As Func(Of Date) = Function() PriraRel.modMain.ACCLAIM_GOLIVE_DATE
        Assert.Equal(New Date(2012, 9, 24), goLiveDate())
    End Sub

    ''' <summary>
    ''' The tracking tables that Convert creates take rows with parameters and give them back
    ''' through the program's own readers and stores.
    ''' </summary>
    <Fact>
    Public Sub TrackingTablesRoundTrip()
        Using db As New TestDatabase()
            db.CreateTrackingTables()
            Using con = db.Open()
                Dim cmd As New SqlCommand("INSERT INTO ConversionKey (DocID, DocumentID, Department, AttachmentID) VALUES (@docID, @documentID, @department, '')", con)
                cmd.Parameters.AddWithValue("@docID", 7)
                cmd.Parameters.AddWithValue("@documentID", "T-100")
                cmd.Parameters.AddWithValue("@department", "1")
                cmd.ExecuteNonQuery()
                Assert.Equal(7, PriraRel.GlobalMethods.GetKeyId(con, "T-100"))
                PriraRel.GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Begin conversion", "Conversion", "Start Conversion")
                Assert.Equal("Begin conversion", TestDatabase.Scalar(con, "SELECT Comment FROM ConversionLog WHERE Type = 'Start Conversion'"))
                Assert.True(PriraRel.GlobalMethods.HasConversionTable(con, "ConvReviewMissingDocsDB"))
            End Using
        End Using
    End Sub

End Class
