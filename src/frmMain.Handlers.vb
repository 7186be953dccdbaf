Imports System.Data.SqlClient
Imports ConversionStorage
Imports Conversions
Imports PriraRel.ElteRix

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

    ''' <summary>
    ''' Fills the birth mapping variables used when reading the text-file source. birthTable is
    ''' wrapped in square brackets because the file name contains a space. Each ...Field variable
    ''' holds a column title from that file.
    ''' </summary>
    Public Sub setODBCBirthVariables()
        'Specify the file name where birth records are stored for the county
        birthTable = "[Births Index_DOCS.TXT]"

        'OLD Reference to Table.Column
        'tableName.columnName
        'File name only should be specified if data is stored in text files
        '******************************************************
        'Enter the fields where values are stored in text file.
        '******************************************************

        'Enter the field where Book Numbers are stored.
        birthKeyField = ""
        birthLastNameField = ""
        birthFirstNameField = ""
        birthMiddleNameField = ""
        birthDOBField = ""
        birthFatherNameField = ""
        birthMotherNameField = ""
        birthSexField = ""
        birthRaceField = ""
        birthDocBookField = ""
        birthDocPageField = ""
        birthDocVolCertField = ""
        birthAmendmentField = ""
        birthDateEnteredField = ""
        birthImageKeyField = ""
        birthDODField = ""
        birthDocCommentsField = ""
        birthPrintCountField = ""
        birthStolenField = ""
        birthDocTypeField = ""

        birthImageFlagField = ""
        birthRecNumField = ""
        birthCertNumField = ""
        birthCountyField = ""
        birthCityField = ""
        birthAlertField = ""
        birthAlertMsgField = ""
        ' Several fields below are assigned a second time (birthRecNumField, birthDocTypeField,
        ' birthDateEnteredField, birthDocBookField, birthDocPageField, birthDocVolCertField,
        ' birthDocCommentsField). The later assignment is the one that stands, so a column title
        ' entered for any of these above is cleared here unless it is entered in both places.
        birthRecNumField = ""
        birthDocTypeField = ""
        birthDateEnteredField = ""
        birthDocBookField = ""
        birthDocPageField = ""
        birthDocVolCertField = ""
        birthDocFileNumberField = ""
        birthDocReturnDateField = ""
        birthDocReturnToField = ""
        birthDocReturnAddress1Field = ""
        birthDocReturnAddress2Field = ""
        birthDocReturnCityField = ""
        birthDocReturnStateField = ""
        birthDocReturnZipField = ""
        birthDocReceivedFromField = ""
        birthDocCommentsField = ""
    End Sub

    ''' <summary>
    ''' Fills the death mapping variables. deathTable is written without brackets, unlike
    ''' birthTable, since this file name has no space.
    ''' </summary>
    Public Sub setODBCDeathVariables()
        'Enter name of table where data is stored.

        deathTable = "DeathData.TXT"


        '******************************************************
        'Enter the fields where values are stored in text file.
        '******************************************************
        'Enter Column TITLE of the last name field.
        deathLastNameField = "LastName"

        'Enter Column TITLE of the first name field.
        deathFirstNameField = "FirstName"

        'Enter Column TITLE of the middle name field.
        deathMiddleNameField = "MiddleName"

        'Enter Column TITLE of the date recorded field.
        deathRecDateField = "RecordDate"

        'Enter Column TITLE of the sex field.
        deathSexField = ""

        'Enter Column TITLE of the race field.
        deathRaceField = ""

        'Enter Column TITLE of the father's name field.
        deathFatherNameField = ""

        'Enter Column TITLE of the mothers's name field.
        deathMotherNameField = ""

        'Enter Column TITLE of the image key field.
        deathImageKeyField = "ImageName"

        'Enter Column TITLE of the amendment field.
        deathAmendmentField = ""

        'Enter Column TITLE of the date of death field.
        deathDODField = "DeathDate"

        'Enter Column TITLE of the SSN field.
        deathSSNField = ""

        'Enter Column TITLE of the DOB (Date of Birth) field.
        deathDOBField = "BirthDate"

        'Enter Column TITLE of the cert num field.
        deathCertNumField = "CertNum"

        'Enter Column TITLE of the FullName field.
        deathFullNameField = ""

        'Enter Column TITLE of the CountyOfDeath field.
        deathCountyField = "DeathCounty"

        'The following are other fields that may be helpful to complete.
        'Also note following fields deal with non-standard indexing fields.
        'Use at your own discretion

        'Enter Column TITLE of the cemetary field.
        deathCemeteryField = ""

        'Enter Column TITLE of the plot field.
        deathPlotField = ""

        'Enter Column TITLE of the occupation field.
        deathOccupationField = ""

        'Enter Column TITLE of the address field.
        deathAddressField = ""

        'Enter Column TITLE of the informant field.
        deathInformantField = ""

        'Enter Column TITLE of the maiden name field.
        deathMaidenNameField = ""


        deathDocNumField = ""
        deathDocBookField = "Book"
        deathDocPageField = "Page"
        deathDocVolCertField = "Volume"
        deathDocTypeField = "DocType"
        deathDocFileNumberField = ""
        deathDocReturnDateField = ""
        deathDocReturnToField = ""
        deathDocReturnAddress1Field = ""
        deathDocReturnAddress2Field = ""
        deathDocReturnCityField = ""
        deathDocReturnStateField = ""
        deathDocReturnZipField = ""
        deathDocPagesField = ""
        deathDocReceivedFromField = ""
        deathCommentsField = "Comments"
    End Sub

    ''' <summary>
    ''' Fills the brand mapping variables. brandsDocNumField and brandsIdField both read the
    ''' DocNumber column, so a document's number and its ID come from the same value.
    ''' </summary>
    Public Sub setODBCBrandVariables()

        brandsTable = "BrandData.TXT"
        'Enter Column TITLE of the instrument number field.
        brandsDocNumField = "DocNumber"
        'Enter Column TITLE of the document ID field.
        brandsIdField = "DocNumber"
        'Enter Column TITLE of the type of instrument field.
        brandsInstrumentTypeName = "DocType"
        'Enter Column TITLE of the source folder field.
        brandsSourceFolder = "Brands"
        'Enter Column TITLE of the date filed field.
        brandsFileDateField = "RecordDate"
        'Enter Column TITLE of the Book field.
        brandsBookField = ""
        'Enter Column TITLE of the Page field.
        brandsPageField = ""
        'Enter Column TITLE of the vol/cert field.
        brandsVolCertField = ""
        'Enter Column TITLE of the pages field.
        brandsPagesField = "NumPages"
        'Enter Column TITLE of the document date field.
        brandsDocumentDateField = ""
        'Enter Column TITLE of the validation date field.
        brandsValidationDateField = ""
        'Enter Column TITLE of the owner name field.
        brandsOwnerNameField = "Owner"
        'Enter Column TITLE of the return to field.
        brandsReturnToField = "ReturnName"
        'Enter Column TITLE of the return address1 field.
        brandsReturnAdd1Field = "ReturnAddr1"
        'Enter Column TITLE of the return address2 field.
        brandsReturnAdd2Field = "ReturnAddr2"
        'Enter Column TITLE of the return address3 field.
        brandsReturnAdd3Field = ""
        'Enter Column TITLE of the return city field.
        brandsReturnCityField = "ReturnCity"
        'Enter Column TITLE of the return state field.
        brandsReturnStateField = "ReturnState"
        'Enter Column TITLE of the return zip field.
        brandsReturnZipField = "ReturnZip"
        'Enter Column TITLE of the return date field.
        brandsReturnDateField = ""
        'Enter Column TITLE of the fee field.
        brandsFeeField = ""
        'Enter Column TITLE of the phone field.
        brandsPhoneField = ""
        'Enter Column TITLE of the email field.
        brandsEmailField = ""
        'Enter Column TITLE of the agent name field.
        brandsAgentNameField = ""
        'Enter Column TITLE of the comments field.
        brandsCommentsField = "Remarks"

        'Enter custom field group name
        brandsCustomFieldGroupName = ""
        'Enter custom field Brand name field
        brandsBrandNameField = ""
        'Enter custom field name for Name of Brand
        brandsNameCustomFieldName = ""
        'Enter custom field name for Letter of Brand
        brandsLetterFieldName = ""
        'Enter custom field name for Letter of Brand
        brandsLetterCustomFieldName = ""
        'Enter custom field name for Numbers of Brand
        brandsNumbersFieldName = ""
        'Enter custom field name for Numbers of Brand
        brandsNumberCustomFieldName = ""
        'Enter custom field name for Characters of Brand
        brandsCharacterFieldName = ""
        'Enter custom field name for Characters of Brand
        brandsCharacterCustomFieldName = ""
        'Enter custom field name for Ranch of Brand
        brandsRanchFieldName = ""
        'Enter custom field name for Ranch of Brand
        brandsRanchCustomFieldName = ""
        'Enter custom field name for Transferred To
        brandsTransferredToFieldName = ""
        'Enter custom field name for Transferred To
        brandsTransferredToCustomFieldName = ""
        'Enter custom field name for transferred From
        brandsTransferredFromFieldName = ""
        'Enter custom field name for transferred From
        brandsTransferredFromCustomFieldName = ""
        'Enter custom field name for Date Field 1
        brandsFileDateCustomFieldName = ""
        'Enter column TITLE for Date Field 2
        brandsTransferDateField = ""
        'Enter custom field name for Date Field 2
        brandsTransferDateCustomField = ""
        'Enter column TITLE for Animal Type
        brandsAnimalTypeField = ""
        'Enter custom field name for Animal Type
        brandsAnimalTypeCustomField = ""
        'Enter column TITLE for Animal Sex
        brandsAnimalSexField = ""
        'Enter custom field name for Animal Sex
        brandsAnimalSexCustomField = ""
        'Enter column TITLE for Ear Mark
        brandsEarMarkField = ""
        'Enter custom field name for Ear Mark
        brandsEarMarkCustomField = ""
        'Enter column TITLE for Brand Position 1
        brandsSide1Field = ""
        'Enter custom field name for Brand Position 1
        brandsSide1CustomField = ""
        'Enter column TITLE for Brand Position 2
        brandsSide2Field = ""
        'Enter custom field name for Brand Position 2
        brandsSide2CustomField = ""
        'Enter custom field name for Location 1 on Certificate
        brandsLocation1FieldName = ""
        'Enter custom field name for Location 1 on Certificate
        brandsLocation1CustomFieldName = ""
        'Enter custom field name for Location 2 on Certificate
        brandsLocation2FieldName = ""
        'Enter custom field name for Location 2 on Certificate
        brandsLocation2CustomFieldName = ""
    End Sub

    ''' <summary>
    ''' Fills the table and field names for military discharges, titles and the historical index.
    ''' </summary>
    Public Sub setODBCOtherVariables()

        '*********************************************
        'Specify the file names if data is stored in text files.
        'File name only should be specified.
        'Enter the fields where values are stored in databases and/or text
        'files in the appropriate variables below.
        '*********************************************

        'Enter name of table where data is stored. This field is not required and may be ignored
        militaryDischargeTable = ""

        'Enter name of table where data is stored. This field is not required and may be ignored
        titlesTable = ""

        'Enter name of table where data is stored. This field is not required and may be ignored
        historicalIndexTable = ""

        '******************************************************
        'Enter the fields where values are stored in text file.
        '******************************************************

        'Enter the Historical Listing field for the First Name or Complete Name
        sHIListingNameFromField = ""

        'Enter the Final destination for Large Index(First Name only)
        sHIListingNameToField = ""

        'Enter the Image Path where image is stored.
        sHIImagePathField = ""

        'Enter the Filename where image is stored.
        sHIFileNameField = ""

        'Enter the Page Number
        sHIPageNumberField = ""

        'Enter the field where Parent is stored.
        sHIParentField = ""
    End Sub

    ''' <summary>
    ''' Shows the version, restores the settings saved by Save Server Settings and fills the
    ''' department lists with the department names the sections use.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sDepartments() As String = {DOCUMENT_DEFAULT_DEPT_NAME, DEPOSIT_PLAT_DEPT_NAME, MARRIAGE_APP_DEPT_NAME, MARRIAGE_LICENSE_DEPT_NAME}

        lblVersion.Text = "Version " & My.Application.Info.Version.ToString()

        txtSrcAcclaimServer.Text = My.Settings.SrcAcclaimServer
        txtSrcAcclaimDB.Text = My.Settings.SrcAcclaimDB
        txtSrcLaserficheServer.Text = My.Settings.SrcLaserficheServer
        txtSrcLaserficheDB.Text = My.Settings.SrcLaserficheDB
        txtDestSql.Text = My.Settings.DestSql
        txtDestDatabase.Text = My.Settings.DestDatabase
        txtSharedServer.Text = My.Settings.SharedServer
        txtSrcFiles.Text = My.Settings.SrcFiles
        txtAcclaimSrcImages.Text = My.Settings.AcclaimSrcImages
        txtLaserficheSrcImages.Text = My.Settings.LaserficheSrcImages
        txtDestImages.Text = My.Settings.DestImages
        txtLogFolder.Text = My.Settings.LogFolder

        cboDepartments.Items.AddRange(sDepartments)
        cboDeptImageList.Items.AddRange(sDepartments)
    End Sub

    Private Sub txtDestDatabase_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDestDatabase.Leave
        Dim ex As Exception
        Try
        Catch ex
        End Try
    End Sub

#Region "Button Clicks"

    Private Sub btnAcclaimImageBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAcclaimImageBrowse.Click
        If dlgFolder.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtAcclaimSrcImages.Text = dlgFolder.SelectedPath
        End If
    End Sub

    Private Sub btnLaserficheImageBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLaserficheImageBrowse.Click
        If dlgFolder.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtLaserficheSrcImages.Text = dlgFolder.SelectedPath
        End If
    End Sub

    Private Sub btnSrcBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSrcBrowse.Click
        If dlgFolder.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtSrcFiles.Text = dlgFolder.SelectedPath
        End If
    End Sub

    Private Sub btnConvert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConvert.Click
        Me.Convert()
    End Sub

    Private Sub RadioButton1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub


#End Region

    ''' <summary>
    ''' Runs the document count report against the destination database entered on the form, writing
    ''' into the log folder.
    ''' </summary>
    Public Sub CreateDocCountReport()
        Dim con As New SqlConnection
        Dim sDestDatabase As String
        Dim sDestServer As String
        Dim sDestinationConnectionString As String
        Dim sLogPath As String

        sDestServer = txtDestSql.Text
        sDestDatabase = txtDestDatabase.Text
        sLogPath = txtLogFolder.Text
        ' Integrated Security=SSPI logs in as the Windows account running the tool, with no user
        ' name or password. For example, server "SQL01" and database "Records" give "Data
        ' Source=SQL01;Initial Catalog=Records;Integrated Security=SSPI;".
        sDestinationConnectionString = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
        sDestinationConnectionString = Replace(Replace(sDestinationConnectionString, "[database]", sDestDatabase), "[server]", sDestServer)
        con.ConnectionString = sDestinationConnectionString
        ' The connection is opened before the wait cursor is set. If Open throws, the exception
        ' leaves this sub with the cursor unchanged and no report written.
        con.Open()

        Me.Cursor = Cursors.WaitCursor
        ' The report receives an already open connection and the log folder path. This sub closes
        ' and disposes the connection and restores the cursor when the report ends, also when it throws.
        Try
            GlobalMethods.DoDocCountsReport(con, sLogPath)
        Finally
            Me.Cursor = Cursors.Default
            con.Close()
            con.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Same connection steps as CreateDocCountReport, for the marriage license balance report.
    ''' </summary>
    Public Sub CreateMarriageLicenseReport()
        Dim con As New SqlConnection
        Dim sDestDatabase As String
        Dim sDestServer As String
        Dim sDestinationConnectionString As String
        Dim sLogPath As String

        sDestServer = txtDestSql.Text
        sDestDatabase = txtDestDatabase.Text
        sLogPath = txtLogFolder.Text
        sDestinationConnectionString = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
        sDestinationConnectionString = Replace(Replace(sDestinationConnectionString, "[database]", sDestDatabase), "[server]", sDestServer)
        con.ConnectionString = sDestinationConnectionString
        con.Open()

        Me.Cursor = Cursors.WaitCursor
        Try
            GlobalMethods.DoMarriageLicenseBalanceReport(con, sLogPath)
        Finally
            Me.Cursor = Cursors.Default
            con.Close()
            con.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Same connection steps as CreateDocCountReport, for the titles balancing report.
    ''' </summary>
    Public Sub CreateTitlesReport()
        Dim con As New SqlConnection
        Dim sDestDatabase As String
        Dim sDestServer As String
        Dim sDestinationConnectionString As String
        Dim sLogPath As String

        sDestServer = txtDestSql.Text
        sDestDatabase = txtDestDatabase.Text
        sLogPath = txtLogFolder.Text
        sDestinationConnectionString = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
        sDestinationConnectionString = Replace(Replace(sDestinationConnectionString, "[database]", sDestDatabase), "[server]", sDestServer)
        con.ConnectionString = sDestinationConnectionString
        con.Open()

        Me.Cursor = Cursors.WaitCursor
        Try
            GlobalMethods.DoTitlesBalancingReport(con, sLogPath)
        Finally
            Me.Cursor = Cursors.Default
            con.Close()
            con.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Same connection steps as CreateDocCountReport, for the conversion report. Both the Reports
    ''' and Balancing Report menu items reach it.
    ''' </summary>
    Public Sub CreateConversionReport()
        Dim con As New SqlConnection
        Dim sDestDatabase As String
        Dim sDestServer As String
        Dim sDestinationConnectionString As String
        Dim sLogPath As String

        sDestServer = txtDestSql.Text
        sDestDatabase = txtDestDatabase.Text
        sLogPath = txtLogFolder.Text
        sDestinationConnectionString = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
        sDestinationConnectionString = Replace(Replace(sDestinationConnectionString, "[database]", sDestDatabase), "[server]", sDestServer)
        con.ConnectionString = sDestinationConnectionString
        con.Open()

        Me.Cursor = Cursors.WaitCursor
        Dim status As New Status(0)
        Try
            GlobalMethods.DoConversionReport(con, sLogPath, status)
        Finally
            Me.Cursor = Cursors.Default
            con.Close()
            con.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the destination connection from the form like the report subs, but writes no log
    ''' path.
    ''' </summary>
    Public Sub FindDocsWithoutImages()
        Dim con As New SqlConnection
        Dim sDestDatabase As String
        Dim sDestServer As String
        Dim sDestinationConnectionString As String

        sDestServer = txtDestSql.Text
        sDestDatabase = txtDestDatabase.Text
        sDestinationConnectionString = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
        sDestinationConnectionString = Replace(Replace(sDestinationConnectionString, "[database]", sDestDatabase), "[server]", sDestServer)
        con.ConnectionString = sDestinationConnectionString
        con.Open()
        ' DataController receives the same server and database names as the connection opened
        ' above, so both point at the destination entered on the form.
        DataController.CreateConnectionString(sDestServer, sDestDatabase)
        Me.Cursor = Cursors.WaitCursor
        Dim status As New Status(0)
        GlobalMethods.FindDocumentsWithoutImages(con, status)
        Me.Cursor = Cursors.Default
        con.Close()
        con.Dispose()
    End Sub
    Private Sub btnTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub


    Private Sub SaveServerSettingsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveServerSettingsToolStripMenuItem.Click
        SaveSettings()
    End Sub

    Private Sub CheckSourceToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckSourceToolStripMenuItem.Click
        Dim con As OleDb.OleDbConnection
        Dim ConnectionString As String
        Dim bFail As Boolean
        Dim sAcclaimSourceDatabase As String
        Dim sAcclaimSourceServer As String

        ' This check reads the Acclaim server and database boxes. The
        ' Laserfiche source is tested by CheckLaserficheConnectionToolStripMenuItem_Click.
        sAcclaimSourceServer = txtSrcAcclaimServer.Text
        sAcclaimSourceDatabase = txtSrcAcclaimDB.Text

        ' The Acclaim source is tested through OLE DB with the SQLOLEDB provider, while the
        ' destination and Laserfiche checks use SqlConnection. A pass here shows only that the OLE
        ' DB route works.
        ConnectionString = "Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;" & _
        "Initial Catalog=[database];Data Source=[server];"
        ConnectionString = Replace(Replace(ConnectionString, "[database]", sAcclaimSourceDatabase), "[server]", sAcclaimSourceServer)

        con = New OleDb.OleDbConnection
        con.ConnectionString = ConnectionString
        Try
            con.Open()
            con.Close()
        Catch ex As Exception
            bFail = True
        End Try
        ' Any exception from Open, including a login or permission failure, ends in this one
        ' message. The exception text is neither shown nor logged.
        If bFail Then
            MessageBox.Show("Could not connect to database", "Database or server not found", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            MessageBox.Show("Successfully connected to database", "Connection successful", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub CheckDestinationToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckDestinationToolStripMenuItem.Click
        Dim sDestinationConnectionString As String
        Dim con As SqlConnection
        Dim bFail As Boolean
        Dim sDestinationDatabase As String
        Dim sDestinationServer As String

        sDestinationServer = txtDestSql.Text
        sDestinationDatabase = txtDestDatabase.Text

        sDestinationConnectionString = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
        sDestinationConnectionString = Replace(Replace(sDestinationConnectionString, "[database]", sDestinationDatabase), "[server]", sDestinationServer)

        con = New SqlConnection
        con.ConnectionString = sDestinationConnectionString
        Try
            con.Open()
            con.Close()
        Catch ex As Exception
            bFail = True
        End Try
        If bFail Then
            MessageBox.Show("Could not connect to database", "Database or server not found", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            MessageBox.Show("Successfully connected to database", "Connection successful", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub



    Private Sub CheckLaserficheConnectionToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckLaserficheConnectionToolStripMenuItem.Click
        Dim sLaserficheConnectionString As String
        Dim con As SqlConnection
        Dim bFail As Boolean
        Dim sLaserficheSourceDatabase As String
        Dim sLaserficheSourceServer As String

        ' The Laserfiche source is tested with SqlConnection and the same Windows login.
        sLaserficheSourceServer = txtSrcLaserficheServer.Text
        sLaserficheSourceDatabase = txtSrcLaserficheDB.Text

        sLaserficheConnectionString = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
        sLaserficheConnectionString = Replace(Replace(sLaserficheConnectionString, "[database]", sLaserficheSourceDatabase), "[server]", sLaserficheSourceServer)

        con = New SqlConnection
        con.ConnectionString = sLaserficheConnectionString
        Try
            con.Open()
            con.Close()
        Catch ex As Exception
            bFail = True
        End Try
        If bFail Then
            MessageBox.Show("Could not connect to database", "Database or server not found", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            MessageBox.Show("Successfully connected to database", "Connection successful", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub


    ''' <summary>
    ''' Same action as BalancingReportToolStripMenuItem_Click.
    ''' </summary>
    Private Sub ReportsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReportsToolStripMenuItem.Click
        CreateConversionReport()

    End Sub


    Private Sub radSrc_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub ViewConversionLogToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ViewConversionLogToolStripMenuItem.Click
        Dim logView As New frmLog()
        logView.ServerName = txtDestSql.Text
        logView.DatabaseName = txtDestDatabase.Text
        ' A form shown with ShowDialog is not disposed when it closes, so Using releases it once
        ' the dialog returns.
        Using (logView)
            logView.ShowDialog()
        End Using
    End Sub

    Private Sub txtDate_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDate.Leave
        ' Reformats the typed date when focus leaves the box, so later readers of txtDate.Text see
        ' the AutoFormatDate result rather than the raw entry.
        txtDate.Text = AutoFormatDate(txtDate.Text)
    End Sub

    Private Sub txtDate_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDate.TextChanged

    End Sub

    Private Sub ViewConversionLogToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ViewConversionLogToolStripMenuItem1.Click
        Dim logView As New frmLog()
        logView.ServerName = txtDestSql.Text
        logView.DatabaseName = txtDestDatabase.Text
        ' Unlike the Using variant above, this one also sets the form's con to SharedConnection,
        ' and the form is not wrapped in Using.
        logView.con = SharedConnection
        logView.ShowDialog()
    End Sub

    Private Sub CheckSourceToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckSourceToolStripMenuItem1.Click
        Dim con As OleDb.OleDbConnection
        Dim ConnectionString As String
        Dim bFail As Boolean
        Dim sAcclaimSourceDatabase As String
        Dim sAcclaimSourceServer As String

        ' Same test as CheckSourceToolStripMenuItem_Click: the Acclaim boxes over OLE DB.
        sAcclaimSourceServer = txtSrcAcclaimServer.Text
        sAcclaimSourceDatabase = txtSrcAcclaimDB.Text

        ConnectionString = "Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;" & _
        "Initial Catalog=[database];Data Source=[server];"
        ConnectionString = Replace(Replace(ConnectionString, "[database]", sAcclaimSourceDatabase), "[server]", sAcclaimSourceServer)

        con = New OleDb.OleDbConnection
        con.ConnectionString = ConnectionString
        Try
            con.Open()
            con.Close()
        Catch ex As Exception
            bFail = True
        End Try
        If bFail Then
            MessageBox.Show("Could not connect to database", "Database or server not found", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            MessageBox.Show("Successfully connected to database", "Connection successful", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub
    Private Sub CheckDestinationToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckDestinationToolStripMenuItem1.Click
        Dim sDestinationConnectionString As String
        Dim con As SqlConnection
        Dim bFail As Boolean
        Dim sDestinationDatabase As String
        Dim sDestinationServer As String

        sDestinationServer = txtDestSql.Text
        sDestinationDatabase = txtDestDatabase.Text

        sDestinationConnectionString = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
        sDestinationConnectionString = Replace(Replace(sDestinationConnectionString, "[database]", sDestinationDatabase), "[server]", sDestinationServer)

        con = New SqlConnection
        con.ConnectionString = sDestinationConnectionString
        Try
            con.Open()
            con.Close()
        Catch ex As Exception
            bFail = True
        End Try
        If bFail Then
            MessageBox.Show("Could not connect to database", "Database or server not found", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            MessageBox.Show("Successfully connected to database", "Connection successful", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub CheckSharedConnectionToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckSharedConnectionToolStripMenuItem.Click
        Dim con As SqlConnection
        Dim bFail As Boolean

        con = SharedConnection
        Try
            con.Open()
            con.Close()
        Catch ex As Exception
            bFail = True
        End Try
        If bFail Then
            MessageBox.Show("Could not connect to database", "Database or server not found", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            MessageBox.Show("Successfully connected to database", "Connection successful", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub SaveServerSettingsToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveServerSettingsToolStripMenuItem1.Click
        SaveSettings()
    End Sub

    Private Sub BalancingReportToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BalancingReportToolStripMenuItem.Click
        CreateConversionReport()
    End Sub

    Private Sub ExitToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem1.Click
        Me.Close()
    End Sub

    Private Sub btnFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFile.Click
        If dlgFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' SafeFileName holds only the file name and extension, without its folder. This
            ' matches the mapping subs, where only the file name is entered. The folder picked in
            ' the dialog is not kept.
            txtDataFile.Text = dlgFile.SafeFileName
        End If
    End Sub

    Private Sub btnLog_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLog.Click
        If dlgFolder.ShowDialog() = DialogResult.OK Then
            txtLogFolder.Text = dlgFolder.SelectedPath
        End If
    End Sub

    Private Sub btnDestImage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDestImage.Click
        If dlgFolder.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtDestImages.Text = dlgFolder.SelectedPath
        End If
    End Sub

    Private Sub DocCountReportToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DocCountReportToolStripMenuItem.Click
        CreateDocCountReport()
    End Sub
    Private Sub MarriageLicenseReportToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MarriageLicenseReportToolStripMenuItem.Click
        CreateMarriageLicenseReport()
    End Sub
    Private Sub TitlesReportToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TitlesReportToolStripMenuItem.Click
        CreateTitlesReport()
    End Sub

    Private Sub miDocsWithoutImages_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miDocsWithoutImages.Click
        FindDocsWithoutImages()
    End Sub


    Private Sub grpDest_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub TabPage2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TabPage2.Click

    End Sub


    Private Sub Label8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label8.Click

    End Sub

    Private Sub chkSearch_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSearch.CheckedChanged

    End Sub

    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Appends a line to ConversionLog.txt, opened by Convert.
    ''' </summary>
    Public Sub WriteLogEntry(ByVal sText As String)
        mLogFileStreamWriter.WriteLine(sText)
        mLogFileStreamWriter.Flush()
    End Sub

    ''' <summary>
    ''' Appends a line to DailyRecConversionLog.txt, opened by Convert when daily recordings run.
    ''' </summary>
    Public Sub WriteDailyRecLogEntry(ByVal sText As String)
        mDailyRecLogFileStreamWriter.WriteLine(sText)
        mDailyRecLogFileStreamWriter.Flush()
    End Sub

    ''' <summary>
    ''' Appends a line to DailyRecExistingConversionLog.txt, opened with the one above.
    ''' </summary>
    Public Sub WriteDailyRecExistingLogEntry(ByVal sText As String)
        mDailyRecExistingLogFileStreamWriter.WriteLine(sText)
        mDailyRecExistingLogFileStreamWriter.Flush()
    End Sub

    ''' <summary>
    ''' False disables the inputs for a run and enables Cancel; True restores them. Cancel is
    ''' cleared both ways, so a cancelled run does not stop the next one.
    ''' </summary>
    Public Sub SetFormState(ByVal bEnabled As Boolean)
        mnuMain.Enabled = bEnabled
        tabMain.Enabled = bEnabled
        gbImageOptions.Enabled = bEnabled
        gbDataMode.Enabled = bEnabled
        gbProvider.Enabled = bEnabled
        btnConvert.Enabled = bEnabled
        CheckBoxCancel.Checked = False
        CheckBoxCancel.Enabled = Not bEnabled
    End Sub

    ''' <summary>
    ''' Saves the server, database and folder boxes; Load restores them.
    ''' </summary>
    Public Sub SaveSettings()
        My.Settings.SrcAcclaimServer = txtSrcAcclaimServer.Text
        My.Settings.SrcAcclaimDB = txtSrcAcclaimDB.Text
        My.Settings.SrcLaserficheServer = txtSrcLaserficheServer.Text
        My.Settings.SrcLaserficheDB = txtSrcLaserficheDB.Text
        My.Settings.DestSql = txtDestSql.Text
        My.Settings.DestDatabase = txtDestDatabase.Text
        My.Settings.SharedServer = txtSharedServer.Text
        My.Settings.SrcFiles = txtSrcFiles.Text
        My.Settings.AcclaimSrcImages = txtAcclaimSrcImages.Text
        My.Settings.LaserficheSrcImages = txtLaserficheSrcImages.Text
        My.Settings.DestImages = txtDestImages.Text
        My.Settings.LogFolder = txtLogFolder.Text
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Turns a typed date such as "010112", "01012012" or "1/1/12" into "01/01/2012". Text that
    ''' is not such a date is returned as typed.
    ''' </summary>
    Public Function AutoFormatDate(ByVal sDate As String) As String
        Dim sText As String = sDate.Trim()
        Dim dtDate As Date

        If IsNumeric(sText) AndAlso (sText.Length = 6 OrElse sText.Length = 8) Then
            sText = sText.Substring(0, 2) & "/" & sText.Substring(2, 2) & "/" & sText.Substring(4)
        End If
        If Date.TryParseExact(sText, New String() {"M/d/yy", "M/d/yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtDate) Then
            Return dtDate.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)
        End If
        Return sDate
    End Function

    ''' <summary>
    ''' A connection to the destination database on the shared server (txtSharedServer), or
    ''' Nothing when no shared server is entered, so that the log viewer uses the destination.
    ''' </summary>
    Public ReadOnly Property SharedConnection As SqlConnection
        Get
            Dim sConnectionString As String

            If txtSharedServer.Text = "" Then
                Return Nothing
            End If
            sConnectionString = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
            sConnectionString = Replace(Replace(sConnectionString, "[database]", txtDestDatabase.Text), "[server]", txtSharedServer.Text)
            Return New SqlConnection(sConnectionString)
        End Get
    End Property
End Class
