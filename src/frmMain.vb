Imports ConversionStorage.frmMain
Imports ConversionReview.Util_
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports BrateNoSecUtil.Extensions

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Every control field below stays Nothing until InitializeComponent assigns it. No control may
    ''' be touched before this call returns, so any added constructor code belongs after it.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base form release its handle and resources even if disposing
        ' the component container throws.
        Try
            ' When disposing is False the call comes from the finalizer, where other managed
            ' objects may already be gone, so the container is released only on an explicit
            ' Dispose. The Nothing check covers a form whose container was never created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Every control field is declared WithEvents. A Handles clause anywhere in this partial class
    ''' can therefore bind to it, and assigning a new control to the field moves those handlers to
    ''' the new instance.
    ''' </summary>
    Friend WithEvents txtSrcAcclaimDB As System.Windows.Forms.TextBox
    Friend WithEvents btnSrcBrowse As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtDestDatabase As System.Windows.Forms.TextBox
    ''' <summary>
    ''' A combo box reports SelectedIndex -1 and SelectedItem Nothing until a choice is made, so
    ''' code reading cboDepartments, cboInstruments or cboDeptImageList must handle the unselected
    ''' case.
    ''' </summary>
    Friend WithEvents cboDepartments As System.Windows.Forms.ComboBox
    Friend WithEvents txtDestSql As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents btnConvert As System.Windows.Forms.Button
    ''' <summary>
    ''' The folder dialog's choice comes from SelectedPath. A cancelled ShowDialog leaves the
    ''' earlier path in place, so the DialogResult must be checked before the path is copied into a
    ''' text box.
    ''' </summary>
    Friend WithEvents dlgFolder As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents txtAcclaimSrcImages As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents btnAcclaimImageBrowse As System.Windows.Forms.Button
    Friend WithEvents chkSearch As System.Windows.Forms.CheckBox
    Friend WithEvents gbImageOptions As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' A RadioButton clears its siblings only within the same parent container. radMove,
    ''' radCopySkip and radCopy are mutually exclusive only if they share one, so code reading them
    ''' should test each Checked value.
    ''' </summary>
    Friend WithEvents radMove As System.Windows.Forms.RadioButton
    Friend WithEvents radCopySkip As System.Windows.Forms.RadioButton
    Friend WithEvents radCopy As System.Windows.Forms.RadioButton
    ''' <summary>
    ''' TextBox.Text is never Nothing, but it may be empty or hold any typed text. Values such as a
    ''' start document or a date taken from these boxes need parsing and an empty case.
    ''' </summary>
    Friend WithEvents txtStartDoc As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtSrcAcclaimServer As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveServerSettingsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReportsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConnectionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CheckSourceToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CheckDestinationToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LogToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewConversionLogToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtSrcFiles As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtDate As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    ''' <summary>
    ''' A second set of menu items, suffixed 1, is declared beside the first. A Handles clause on
    ''' one field does not fire for the same-named item in the other set, so each set needs its own
    ''' binding.
    ''' </summary>
    Friend WithEvents FileToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveServerSettingsToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BalancingReportToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConnectionsToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CheckSourceToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CheckDestinationToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LogToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewConversionLogToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' OpenFileDialog exposes the chosen path in FileName. When the user cancels, ShowDialog
    ''' returns Cancel and FileName keeps its earlier value.
    ''' </summary>
    Friend WithEvents dlgFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents btnFile As System.Windows.Forms.Button
    Friend WithEvents txtDataFile As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents DocCountReportToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtSharedServer As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents MarriageLicenseReportToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TitlesReportToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents CheckSharedConnectionToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tabMain As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnLog As System.Windows.Forms.Button
    Friend WithEvents txtLogFolder As System.Windows.Forms.TextBox
    Friend WithEvents txtProjectCounty As TextBox
    Friend WithEvents Label13 As Label
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents miDocsWithoutImages As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents UnitTestToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ParseAddressToolStripMenuItem As ToolStripMenuItem
    ''' <summary>
    ''' The Checked value of CheckBoxCancel changes only when the UI thread processes the click.
    ''' Code polling it during a long operation on that same thread sees no change unless messages
    ''' are pumped.
    ''' </summary>
    Friend WithEvents CheckBoxCancel As CheckBox
    Friend WithEvents gbDataMode As GroupBox
    ''' <summary>
    ''' radUpdateDocs and radAddDocs, like radTxt and radDb, follow the same parent-container rule
    ''' for exclusivity as the image option buttons.
    ''' </summary>
    Friend WithEvents radUpdateDocs As RadioButton
    Friend WithEvents radAddDocs As RadioButton
    Friend WithEvents gbProvider As GroupBox
    Friend WithEvents radTxt As RadioButton
    Friend WithEvents radDb As RadioButton
    Friend WithEvents cboInstruments As ComboBox
    Friend WithEvents Label14 As Label
    Friend WithEvents TabPage3 As TabPage
    Friend WithEvents GroupBox1 As GroupBox
    ''' <summary>
    ''' Each record-set check box is an independent Boolean choice. Any combination, including none,
    ''' can be checked at once, so code that runs the selected sets must cope with an empty
    ''' selection.
    ''' </summary>
    Friend WithEvents chkAcclaimDocs As CheckBox
    Friend WithEvents chkAcclaimRelated As CheckBox
    Friend WithEvents chkAcclaimNames As CheckBox
    Friend WithEvents chkAcclaimLegal As CheckBox
    Friend WithEvents chkLFOldMarrIndex As CheckBox
    Friend WithEvents chkAcclaimAlphaIndex As CheckBox
    Friend WithEvents grpAreas As GroupBox
    Friend WithEvents chkCust As CheckBox
    Friend WithEvents chkSubdiv As CheckBox
    Friend WithEvents chkInst As CheckBox
    Friend WithEvents chkAcclaimMarrLic As CheckBox
    Friend WithEvents chkLFMiscIndex As CheckBox
    Friend WithEvents chkImages As CheckBox
    Friend WithEvents chkLFGrantorGranteeHistoricalIndex As CheckBox
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents GroupBox4 As GroupBox
    ''' <summary>
    ''' The Laserfiche server and database boxes are separate from the Acclaim pair and from
    ''' txtSharedServer, so each source is configured through its own text fields.
    ''' </summary>
    Friend WithEvents txtSrcLaserficheDB As TextBox
    Friend WithEvents txtSrcLaserficheServer As TextBox
    Friend WithEvents Label16 As Label
    Friend WithEvents Label15 As Label
    Friend WithEvents cboDeptImageList As ComboBox
    Friend WithEvents chkDataTable As CheckBox
    Friend WithEvents btnDestImage As System.Windows.Forms.Button
    Friend WithEvents txtDestImages As System.Windows.Forms.TextBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents chkSplitImages As System.Windows.Forms.CheckBox
    Friend WithEvents CheckLaserficheConnectionToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GroupBox5 As GroupBox
    Friend WithEvents chkLFPlats As CheckBox
    Friend WithEvents chkLFDepositPlats As CheckBox
    Friend WithEvents chkLFReceptionBook As CheckBox
    Friend WithEvents chkLFMarrLic As CheckBox
    Friend WithEvents chkLFMarrApps As CheckBox
    Friend WithEvents chkLFDeaths As CheckBox
    Friend WithEvents chkLFDailyRecordings As CheckBox
    Friend WithEvents chkLFMilitary As CheckBox
    Friend WithEvents chkLFOldMarrLic As CheckBox
    Friend WithEvents txtLaserficheSrcImages As TextBox
    Friend WithEvents btnLaserficheImageBrowse As Button
    Friend WithEvents Label18 As Label
    ''' <summary>
    ''' chkBulkConversion, chkLogMissingImages and chkFixBulkImages each hold their own Checked
    ''' state, and nothing declared here ties one to another.
    ''' </summary>
    Friend WithEvents chkBulkConversion As CheckBox
    Friend WithEvents chkLogMissingImages As CheckBox
    Friend WithEvents chkLfLegalUpdates As System.Windows.Forms.CheckBox
    Friend WithEvents chkFixBulkImages As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' chkMarrApps and chkLFMarrApps are distinct fields, as are chkAcclaimMarrLic, chkLFMarrLic
    ''' and chkLFOldMarrLic. Each has its own Checked state, and setting one does not change the
    ''' others.
    ''' </summary>
    Friend WithEvents chkMarrApps As CheckBox
    Friend WithEvents chkLFNotesUpdate As CheckBox
    Friend WithEvents chkAcclaimNoDateMarriages As CheckBox
    Friend WithEvents chkWO29891 As CheckBox
End Class
