' Gives each test a fresh catalog built from the destination schema and removes it again
' afterwards. The constructor creates the catalog through master, runs the schema script batch by
' batch, and only then points DataController at the new catalog. Tests then call Open for their
' own connections and Execute or Scalar for raw SQL. CreateTrackingTables is optional and can only
' run once per catalog. Dispose clears the connection pools before dropping the catalog.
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

    ''' <summary>
    ''' When the environment variable is not set, If falls back to the default "host,port" address.
    ''' </summary>
    Public Shared ReadOnly Server As String = If(Environment.GetEnvironmentVariable("PRIRAREL_TEST_SERVER"), "127.0.0.1,14330")
    ''' <summary>
    ''' A 12-hex-digit GUID prefix makes each catalog name unique, so tests never share data.
    ''' </summary>
    Public ReadOnly Name As String = "Test" & Guid.NewGuid().ToString("N").Substring(0, 12)

    Public Sub New()
        Using con = OpenCatalog("master")
            Execute(con, "CREATE DATABASE [" & Name & "]")
        End Using
        ' The schema file is read from the test output folder, so it has to be copied there with
        ' the build.
        Dim schema = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Destination.sql"))
        Using con = Open()
            ' GO separates batches for tools but is not valid T-SQL, so the script is split on
            ' lines that hold only GO, in any case. Multiline mode makes ^ and $ match at each
            ' line. Blank pieces are skipped because an empty command cannot be executed.
            For Each batch In Regex.Split(schema, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                If batch.Trim() <> "" Then Execute(con, batch)
            Next
        End Using
        ' This is set last, so DataController only ever points at a catalog that already has its
        ' schema.
        DataController.CreateConnectionString(Server, Name)
    End Sub

    ''' <summary>
    ''' Creates the tracking tables with the statements Convert runs (frmMain.Convert.vb). Convert itself
    ''' cannot get that far here: Mono's OleDbConnection throws when it is constructed.
    ''' </summary>
    Public Sub CreateTrackingTables()
        Using con = Open()
            ' These tables are not in the schema script. Calling this twice on one catalog fails,
            ' because the tables already exist.
            Execute(con, "CREATE TABLE ConversionKey ([DocID] int, [DocumentID] varchar(50), [Department] varchar(50), [AttachmentID] varchar(50))")
            Execute(con, "CREATE INDEX idxID ON ConversionKey (DocumentID, DocID)")
            Execute(con, "CREATE TABLE ConversionLog " &
                        "([DocNumber] varchar(50), [ConversionSection] varchar(50), [Type] varchar(50), [EventTime] DateTime, " &
                        "[ActionTaken] varchar(50), [Corrected] bit, [Comment] varchar(255), [OriginalValue] varchar(MAX), " &
                        "[NewValue] varchar(MAX), [Exception] varchar(MAX), [InnerException] varchar(MAX), [DocID] int," &
                        "[LogId] int IDENTITY(1,1) NOT NULL,  CONSTRAINT [PK_ConversionLog] PRIMARY KEY CLUSTERED ([LogId] ASC))")
            Execute(con, "CREATE INDEX idxID ON ConversionLog (DocID, DocNumber)")
            Execute(con, "CREATE TABLE ConvReviewMissingDocsDB " &
                        "([ID] int IDENTITY(1,1) NOT NULL, [DocNumber] varchar(20), [ExpectedNextDocNumber] varchar(20), [NextDocNumber] varchar(20), [Book] varchar(30), " &
                        "[Page] varchar(10), [VolCert] varchar(10), [DocID] int, [DepartmentID] int, [RecordingDate] datetime " &
                        "CONSTRAINT [PK_ConvReviewMissingDocsDB] PRIMARY KEY CLUSTERED([ID] ASC))")
            Execute(con, "CREATE INDEX idxID ON ConvReviewMissingDocsDB (DocID, DocNumber, RecordingDate)")
        End Using
    End Sub

    Public Function Open() As SqlConnection
        Return OpenCatalog(Name)
    End Function

    Public Shared Function OpenCatalog(ByVal catalog As String) As SqlConnection
        ' The connection uses Windows integrated security, so no user name or password goes into
        ' the string.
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
        ' Pooled connections left over from the tests keep sessions open on the catalog, and DROP
        ' DATABASE fails while the catalog is in use. Clearing the pools closes those sessions
        ' first.
        SqlConnection.ClearAllPools()
        Using con = OpenCatalog("master")
            Execute(con, "DROP DATABASE [" & Name & "]")
        End Using
    End Sub

End Class
