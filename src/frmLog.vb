Imports System.Data.SqlClient

''' <summary>
''' The View Conversion Log dialog: shows the destination's ConversionLog rows in a grid.
''' </summary>
Public Class frmLog

    ''' <summary>
    ''' The destination server, used when no connection is given in con.
    ''' </summary>
    Public Property ServerName As String

    ''' <summary>
    ''' The destination database, used when no connection is given in con.
    ''' </summary>
    Public Property DatabaseName As String

    ''' <summary>
    ''' The connection to read the log through; when Nothing, one is built from ServerName and
    ''' DatabaseName.
    ''' </summary>
    Public Property con As SqlConnection

    Private Sub frmLog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim cmd As New SqlCommand
        Dim adapter As New SqlDataAdapter(cmd)
        Dim dtLog As New DataTable
        Dim sConnectionString As String

        If con Is Nothing Then
            sConnectionString = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
            sConnectionString = Replace(Replace(sConnectionString, "[database]", DatabaseName), "[server]", ServerName)
            con = New SqlConnection(sConnectionString)
        End If
        cmd.Connection = con
        cmd.CommandText = "SELECT LogId, EventTime, ConversionSection, [Type], DocID, DocNumber, Comment, OriginalValue, NewValue, ActionTaken, Corrected, [Exception], InnerException FROM ConversionLog ORDER BY LogId"
        adapter.Fill(dtLog)
        dgvLog.DataSource = dtLog
    End Sub
End Class
