Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

''' <summary>Starts two SQL Server stand-ins (stubs/sqlserver) on free loopback ports: the main
''' server and a proxy, each with a database of its own.</summary>
Public Class SqlServerStandIns
    Implements IDisposable

    ''' <summary>
    ''' Both servers get this user and password on their command line, and ConnectionString puts
    ''' User into every string, so a string built with any other password is refused at login.
    ''' </summary>
    Public Const User As String = "beldano"
    Public Const Password As String = "test-only"
    Private ReadOnly _servers As New List(Of Process)
    ''' <summary>
    ''' A fresh temp folder for each fixture holds both SQLite files, so separate runs never share
    ''' tables; Dispose deletes it.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "sql-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Kept so that InitFailsAndLogs can build a wrong-password string for the same running main
    ''' server.
    ''' </summary>
    Public ReadOnly MainPort As Integer = FreePort()
    Public ReadOnly Main As String
    Public ReadOnly Proxy As String

    Public Sub New()
        Directory.CreateDirectory(_folder)
        Main = Start(MainPort, "main.db")
        ' The proxy has its own database file, so a table created through the proxy does not exist
        ' on main; UseProxyRunsOnTheProxy depends on this.
        Proxy = Start(FreePort(), "proxy.db")
    End Sub

    ''' <summary>
    ''' Binding to port 0 lets the system choose an unused port; the listener is stopped at once so
    ''' the server process can bind that port itself.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Public Shared Function ConnectionString(port As Integer, password As String) As String
        Return String.Format("Data Source=127.0.0.1,{0};Initial Catalog=test;User ID={1};Password={2};Connect Timeout=5", port, User, password)
    End Function

    Private Function Start(port As Integer, database As String) As String
        Dim info As New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}"" {3} {4}",
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sqlserver.exe"), port, Path.Combine(_folder, database), User, Password))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Dim server As Process = Process.Start(info)
        _servers.Add(server)
        ' Blocks until the server prints its first line, which it writes only after its listener
        ' has started, so the connection strings work as soon as the constructor returns.
        Assert.StartsWith("Listening", server.StandardOutput.ReadLine())
        Return ConnectionString(port, Password)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each server As Process In _servers
            ' The servers accept connections in an endless loop and never exit by themselves;
            ' waiting for exit lets the SQLite files be released before the folder is deleted.
            server.Kill()
            server.WaitForExit()
        Next
        Directory.Delete(_folder, True)
    End Sub
End Class

''' <summary>
''' xUnit builds one SqlServerStandIns for the whole class, so all tests share both databases; each
''' test therefore creates tables under names of its own.
''' </summary>
Public Class DatabaseTests
    Implements IClassFixture(Of SqlServerStandIns)

    Private ReadOnly _servers As SqlServerStandIns

    Public Sub New(servers As SqlServerStandIns)
        _servers = servers
        ' xUnit constructs this class again for every test, so LOGG_MSG starts empty and the
        ' Contains checks see only messages logged during that test.
        BeldaNo.clsLogger.LOGFILE_PATH = Nothing
        BeldaNo.clsLogger.LOGG_MSG = ""
        ' Init is repeated before each test because InitConnects and InitFailsAndLogs
        ' re-initialise with other strings, for example main alone; this restores the proxy that
        ' UseProxyRunsOnTheProxy needs.
        Assert.True(BeldaNo.clsDatabase.Init(servers.Main, servers.Proxy))
    End Sub

    <Fact>
    Public Sub InitConnects()
        Assert.True(BeldaNo.clsDatabase.Init(_servers.Main))
        Assert.True(BeldaNo.clsDatabase.DB_Connected)
    End Sub

    <Fact>
    Public Sub InitFailsAndLogs()
        Dim wrongPassword As String = SqlServerStandIns.ConnectionString(_servers.MainPort, "wrong")
        Dim nobody As String = SqlServerStandIns.ConnectionString(SqlServerStandIns.FreePort(), SqlServerStandIns.Password)

        Assert.False(BeldaNo.clsDatabase.Init(wrongPassword))
        ' The text comes from the server's login error 18456, "Login failed for user 'beldano'.".
        Assert.Contains("Error in DatabaseInit: Login failed", BeldaNo.clsLogger.LOGG_MSG)
        Assert.False(BeldaNo.clsDatabase.DB_Connected)
        ' nobody points at a free port where no server listens, so the connection is refused
        ' instead of failing at login.
        Assert.False(BeldaNo.clsDatabase.Init(nobody))
        ' Main is reachable here but the proxy is not, and Init still returns False, logging under
        ' the proxy heading.
        Assert.False(BeldaNo.clsDatabase.Init(_servers.Main, nobody))
        Assert.Contains("Error in DatabaseInit - ProxyServer", BeldaNo.clsLogger.LOGG_MSG)
    End Sub

    <Fact>
    Public Sub ExecuteNonQueryRunsStatements()
        Assert.True(BeldaNo.clsDatabase.Execute_non_Query("CREATE TABLE written (id INTEGER)"))
        Assert.True(BeldaNo.clsDatabase.Execute_non_Query("INSERT INTO written VALUES (1)"))
        ' A SQLite INTEGER travels back as bigint, so the scalar is the Long 1L and not an
        ' Integer.
        Assert.Equal(1L, BeldaNo.clsDatabase.Execute_Scalar("SELECT id FROM written"))
    End Sub

    <Fact>
    Public Sub ReturnDatatableGivesRowsAndColumns()
        BeldaNo.clsDatabase.Execute_non_Query("CREATE TABLE customers (id INTEGER, name TEXT, rate REAL)")
        BeldaNo.clsDatabase.Execute_non_Query("INSERT INTO customers VALUES (1, 'Muster GmbH', 0.5), (2, NULL, NULL)")

        Dim table As DataTable = BeldaNo.clsDatabase.Return_Datatable("SELECT id, name, rate FROM customers ORDER BY id")
        Assert.Equal({"id", "name", "rate"}, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' REAL arrives as float, which gives Double 0.5; NULL arrives as DBNull in a nullable
        ' column.
        Assert.Equal(New Object() {1L, "Muster GmbH", 0.5}, table.Rows(0).ItemArray)
        Assert.Equal(New Object() {2L, DBNull.Value, DBNull.Value}, table.Rows(1).ItemArray)
    End Sub

    <Fact>
    Public Sub ExecuteScalarGivesTheFirstValue()
        BeldaNo.clsDatabase.Execute_non_Query("CREATE TABLE counted (id INTEGER)")
        BeldaNo.clsDatabase.Execute_non_Query("INSERT INTO counted VALUES (1), (2), (3)")

        Assert.Equal(3L, BeldaNo.clsDatabase.Execute_Scalar("SELECT COUNT(*) FROM counted"))
    End Sub

    <Fact>
    Public Sub UseProxyRunsOnTheProxy()
        Assert.True(BeldaNo.clsDatabase.Execute_non_Query("CREATE TABLE on_proxy (id INTEGER)", USE_PROXY:=True))

        Assert.Equal(0L, BeldaNo.clsDatabase.Execute_Scalar("SELECT COUNT(*) FROM on_proxy", USE_PROXY:=True))
        ' With USE_PROXY:=False the query goes to main, where on_proxy was never created, so the
        ' failure yields Nothing.
        Assert.Null(BeldaNo.clsDatabase.Return_Datatable("SELECT * FROM on_proxy", USE_PROXY:=False))
    End Sub

    <Fact>
    Public Sub BadSqlFailsAndLogs()
        Assert.False(BeldaNo.clsDatabase.Execute_non_Query("CREATE TABEL broken"))
        Assert.Contains("Error in Execute_non_Query: ", BeldaNo.clsLogger.LOGG_MSG)
        Assert.Contains("SQL: CREATE TABEL broken", BeldaNo.clsLogger.LOGG_MSG)
        ' Return_Datatable gives Nothing on failure, and SQLite's own message reaches the log.
        Assert.Null(BeldaNo.clsDatabase.Return_Datatable("SELECT * FROM missing_table"))
        Assert.Contains("no such table: missing_table", BeldaNo.clsLogger.LOGG_MSG)
        Assert.Null(BeldaNo.clsDatabase.Execute_Scalar("SELECT COUNT(*) FROM missing_table"))
    End Sub

    <Fact>
    Public Sub ExecuteNonQueryAsyncRunsTheStatement()
        BeldaNo.clsDatabase.Execute_non_Query("CREATE TABLE async_rows (id INTEGER)")

        BeldaNo.clsDatabase.Execute_non_Query_Async("INSERT INTO async_rows VALUES (7)")

        ' Declared as Object so that count = 1L compares by late binding. The async call returns
        ' before its statement has run, so this polls up to 50 × 100 ms = 5 s.
        Dim count As Object = 0L
        For i As Integer = 1 To 50
            count = BeldaNo.clsDatabase.Execute_Scalar("SELECT COUNT(*) FROM async_rows")
            If count = 1L Then Exit For
            Thread.Sleep(100)
        Next
        Assert.Equal(1L, count)
        ' A synchronous statement still succeeds after the async one has finished.
        Assert.True(BeldaNo.clsDatabase.Execute_non_Query("INSERT INTO async_rows VALUES (8)"))
        Assert.True(LoggedSoon("Finished executing Async database operation: INSERT INTO async_rows VALUES (7)"))

        ' A failing async statement is logged with its SQL, checked through the same polling.
        BeldaNo.clsDatabase.Execute_non_Query_Async("INSERT INTO missing_async VALUES (1)")
        Assert.True(LoggedSoon("SQL: INSERT INTO missing_async VALUES (1)"))
    End Sub

    ''' <summary>
    ''' Polls LOGG_MSG for up to 50 × 100 ms = 5 s, because async operations log from another thread
    ''' after the call has returned.
    ''' </summary>
    Private Shared Function LoggedSoon(text As String) As Boolean
        For i As Integer = 1 To 50
            If BeldaNo.clsLogger.LOGG_MSG.Contains(text) Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function
End Class
