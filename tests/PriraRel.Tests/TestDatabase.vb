Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports ConversionStorage

' DataController keeps one connection string, so test classes that use a database run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh destination catalog on the SQL Server stand-in (stubs/SqlServer, started by .ci/run), made
''' from src/Schema/Destination.sql and dropped again on Dispose. DataController points at it.
''' </summary>
Public Class TestDatabase
    Implements IDisposable

    Public Shared ReadOnly Server As String = If(Environment.GetEnvironmentVariable("PRIRAREL_TEST_SERVER"), "127.0.0.1,14330")
    Public ReadOnly Name As String = "Test" & Guid.NewGuid().ToString("N").Substring(0, 12)

    Public Sub New()
        Using con = OpenCatalog("master")
            Execute(con, "CREATE DATABASE [" & Name & "]")
        End Using
        Dim schema = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Destination.sql"))
        Using con = Open()
            For Each batch In Regex.Split(schema, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                If batch.Trim() <> "" Then Execute(con, batch)
            Next
        End Using
        DataController.CreateConnectionString(Server, Name)
    End Sub

    Public Function Open() As SqlConnection
        Return OpenCatalog(Name)
    End Function

    Public Shared Function OpenCatalog(ByVal catalog As String) As SqlConnection
        Dim con As New SqlConnection("Data Source=" & Server & ";Initial Catalog=" & catalog & ";Integrated Security=SSPI;")
        con.Open()
        Return con
    End Function

    Public Shared Function Execute(ByVal con As SqlConnection, ByVal sql As String) As Integer
        Using cmd As New SqlCommand(sql, con)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Shared Function Scalar(ByVal con As SqlConnection, ByVal sql As String) As Object
        Using cmd As New SqlCommand(sql, con)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SqlConnection.ClearAllPools()
        Using con = OpenCatalog("master")
            Execute(con, "DROP DATABASE [" & Name & "]")
        End Using
    End Sub

End Class
