''' <summary>
''' The SQL helpers of App.Reporting.ReportFormatter against the SQL Server stand-in (stubs/TdsServer)
''' that test.sh starts; its port comes from the environment (TDS_STANDIN_PORT). Each test works in a
''' database of its own. A "gate" makes inserts fail with a chosen server text for a short time, so the
''' retry loops end by themselves.
''' </summary>
<Xunit.Collection("Framework")>
Public Class SqlTests
    Private Shared ReadOnly Server As String = "localhost," & System.Environment.GetEnvironmentVariable("TDS_STANDIN_PORT")
    Private Const Severe As String = "A severe error occurred on the current command.  The results, if any, should be discarded."
    Private Const ForciblyClosed As String = "A transport-level error has occurred when receiving results from the server. (provider: TCP Provider, error: 0 - An existing connection was forcibly closed by the remote host.)"
    Private Const Mismatch As String = "Could not compile expression declaration because of a named parameter mismatch."

    ''' <summary>
    ''' Registers a framework whose connection string names the database, and opens a connection the
    ''' way the module does (its SqlConnectionString, then ChangeDatabase to the framework's database).
    ''' </summary>
    Private Shared Function Connect(ByVal database As String) As System.Data.SqlClient.SqlConnection
        Dim fw As New Act.Framework.ActFramework()
        fw.DatabaseName = database
        fw.ConnectionString = "Data Source=" & Server & ";Initial Catalog=" & database & ";User ID=tests;Password=tests"
        ActivityScheduling.AccessorSync.RegisterFramework(fw)
        Dim connection As New System.Data.SqlClient.SqlConnection(ActivityScheduling.AccessorSync.SqlConnectionString)
        connection.Open()
        connection.ChangeDatabase(ActivityScheduling.AccessorSync.ActFramework.DatabaseName)
        Return connection
    End Function

    Private Shared Function Exec(ByVal connection As System.Data.SqlClient.SqlConnection, ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Dim command As New System.Data.SqlClient.SqlCommand(sql, connection)
        For i As Integer = 0 To values.Length - 1
            command.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Return command.ExecuteScalar()
    End Function

    ''' <summary>Inserts into table `name` fail with the server text `message` for the next `seconds`.</summary>
    Private Shared Sub Gate(ByVal connection As System.Data.SqlClient.SqlConnection, ByVal name As String, ByVal message As String, ByVal seconds As Double)
        Exec(connection, "CREATE TABLE " & name & " (a INT); CREATE TABLE " & name & "_until (t FLOAT); CREATE TRIGGER " & name & "_gate BEFORE INSERT ON " & name & " WHEN julianday('now') < (SELECT t FROM " & name & "_until) BEGIN SELECT RAISE(ABORT, '" & message & "'); END")
        Exec(connection, "INSERT INTO " & name & "_until VALUES (julianday('now') + @p0 / 86400.0)", seconds)
    End Sub

    ''' <summary>Runs a helper that must come back within 10 s after its gate opened.</summary>
    Friend Shared Function Bounded(Of T)(ByVal helper As System.Func(Of T)) As T
        Dim task As System.Threading.Tasks.Task(Of T) = System.Threading.Tasks.Task.Run(helper)
        Xunit.Assert.True(task.Wait(10000), "the retry loop did not end")
        Return task.Result
    End Function

    <Xunit.Fact>
    Public Sub ExecuteNonQueryWithRetry_ReturnsRowCountAndRetriesAnyError()
        Dim c As System.Data.SqlClient.SqlConnection = Connect("nonquery")
        Exec(c, "CREATE TABLE t (name NVARCHAR(20)); INSERT INTO t VALUES (@p0); INSERT INTO t VALUES (@p1)", "a", "b")
        Xunit.Assert.Equal(2, App.Reporting.ReportFormatter.ExecuteNonQueryWithRetry("UPDATE t SET name = name || 'x'", c))
        Xunit.Assert.Equal("ax", Exec(c, "SELECT name FROM t ORDER BY name"))
        ' Any error is retried after a random wait, until the command goes through.
        Gate(c, "g", "locked", 0.3)
        Dim watch As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
        Xunit.Assert.Equal(1, Bounded(Function() App.Reporting.ReportFormatter.ExecuteNonQueryWithRetry("INSERT INTO g VALUES (1)", c)))
        Xunit.Assert.True(watch.ElapsedMilliseconds >= 250)
        Xunit.Assert.Equal(1L, Exec(c, "SELECT count(*) FROM g"))
        ' A command that always fails is given up after ten tries.
        Dim ex As System.Exception = Xunit.Assert.Throws(Of System.AggregateException)(Function() Bounded(Function() App.Reporting.ReportFormatter.ExecuteNonQueryWithRetry("SELEC 1", c))).InnerException
        Xunit.Assert.Equal("Unable to run the following command successfully:SELEC 1", ex.Message)
    End Sub

    <Xunit.Fact>
    Public Sub ExecuteCommandWithReconnect_RunsOnItsOwnConnectionAndRetriesKnownErrors()
        Dim c As System.Data.SqlClient.SqlConnection = Connect("command")
        Dim login As String = ActivityScheduling.AccessorSync.SqlConnectionString
        Exec(c, "CREATE TABLE t (n INT)")
        Xunit.Assert.Equal(1, App.Reporting.ReportFormatter.ExecuteCommandWithReconnect("INSERT INTO t VALUES (7)", login, Server, "command", "Tests"))
        Xunit.Assert.Equal(7, Exec(c, "SELECT n FROM t"))
        ' The severe-error text waits and retries, the forcibly-closed text reconnects and retries,
        ' the parameter-mismatch text retries at once.
        Dim messages() As String = {Severe, ForciblyClosed, Mismatch}
        For i As Integer = 0 To 2
            Dim name As String = "g" & i
            Gate(c, name, messages(i), 0.3)
            Xunit.Assert.Equal(1, Bounded(Function() App.Reporting.ReportFormatter.ExecuteCommandWithReconnect("INSERT INTO " & name & " VALUES (1)", login, Server, "command", "Tests")))
            Xunit.Assert.Equal(1L, Exec(c, "SELECT count(*) FROM " & name))
        Next
        ' Any other error is thrown as it came.
        Dim ex As System.Data.SqlClient.SqlException = Xunit.Assert.Throws(Of System.Data.SqlClient.SqlException)(Function() App.Reporting.ReportFormatter.ExecuteCommandWithReconnect("INSERT INTO nope VALUES (1)", login, Server, "command", "Tests"))
        Xunit.Assert.Contains("no such table: nope", ex.Message)
    End Sub

    <Xunit.Fact>
    Public Sub FillDataTableWithRetry_FillsReplacesTheConnectionAndWrapsErrors()
        Dim c As System.Data.SqlClient.SqlConnection = Connect("fill")
        Exec(c, "CREATE TABLE t (name NVARCHAR(20), n INT); INSERT INTO t VALUES (@p0, @p1)", "a", 1)
        Dim conn As System.Data.SqlClient.SqlConnection = c
        Dim table As System.Data.DataTable = App.Reporting.ReportFormatter.FillDataTableWithRetry(conn, "SELECT name, n FROM t")
        Xunit.Assert.Same(c, conn)
        Xunit.Assert.Equal("a", table.Rows(0)("name"))
        Xunit.Assert.Equal(1, table.Rows(0)("n"))
        ' A closed connection is replaced by a new open one on the same database.
        c.Close()
        table = App.Reporting.ReportFormatter.FillDataTableWithRetry(conn, "SELECT count(*) FROM t")
        Xunit.Assert.NotSame(c, conn)
        Xunit.Assert.Equal(System.Data.ConnectionState.Open, conn.State)
        Xunit.Assert.Equal(1L, table.Rows(0)(0))
        Xunit.Assert.Null(App.Reporting.ReportFormatter.FillDataTableWithRetry(Nothing, "SELECT 1"))
        ' The forcibly-closed text reconnects (the caller gets the new connection) and retries.
        Gate(conn, "g", ForciblyClosed, 0.3)
        Dim before As System.Data.SqlClient.SqlConnection = conn
        table = Bounded(Function() App.Reporting.ReportFormatter.FillDataTableWithRetry(conn, "INSERT INTO g VALUES (1); SELECT count(*) FROM g"))
        Xunit.Assert.NotSame(before, conn)
        Xunit.Assert.Equal(1L, table.Rows(0)(0))
        ' Any other SQL error is wrapped with the command.
        Dim ex As System.Exception = Xunit.Assert.Throws(Of System.Exception)(Function() App.Reporting.ReportFormatter.FillDataTableWithRetry(conn, "SELECT * FROM nope"))
        Xunit.Assert.Equal("Unable to run the following command successfully:SELECT * FROM nope", ex.Message)
        Xunit.Assert.Contains("no such table: nope", Xunit.Assert.IsType(Of System.Data.SqlClient.SqlException)(ex.InnerException).Message)
    End Sub

    <Xunit.Fact>
    Public Sub QueryDataTableWithRetry_QueriesThroughItsOwnConnection()
        Dim c As System.Data.SqlClient.SqlConnection = Connect("query")
        Dim login As String = ActivityScheduling.AccessorSync.SqlConnectionString
        Exec(c, "CREATE TABLE t (name NVARCHAR(20), f FLOAT); INSERT INTO t VALUES (@p0, @p1); INSERT INTO t VALUES (@p2, @p3)", "b", 2.5, "a", DBNull.Value)
        Dim table As System.Data.DataTable = App.Reporting.ReportFormatter.QueryDataTableWithRetry("SELECT name, f FROM t ORDER BY name", login, Server, "query", "Tests")
        Xunit.Assert.Equal({"a", "b"}, table.Rows.Cast(Of System.Data.DataRow)().Select(Function(r) CStr(r("name"))))
        Xunit.Assert.Equal({DBNull.Value, CObj(2.5)}, table.Rows.Cast(Of System.Data.DataRow)().Select(Function(r) r("f")))
        ' The severe-error text waits and retries; any other error is thrown as it came.
        Gate(c, "g", Severe, 0.3)
        table = Bounded(Function() App.Reporting.ReportFormatter.QueryDataTableWithRetry("INSERT INTO g VALUES (1); SELECT count(*) FROM g", login, Server, "query", "Tests"))
        Xunit.Assert.Equal(1L, table.Rows(0)(0))
        Xunit.Assert.Throws(Of System.Data.SqlClient.SqlException)(Function() App.Reporting.ReportFormatter.QueryDataTableWithRetry("SELECT * FROM nope", login, Server, "query", "Tests"))
    End Sub

    <Xunit.Fact>
    Public Sub GetFirstColumnValues_TrimsValuesAndShowsSqlErrors()
        Dim c As System.Data.SqlClient.SqlConnection = Connect("first")
        Exec(c, "CREATE TABLE t (name NVARCHAR(20), n INT); INSERT INTO t VALUES (@p0, 1); INSERT INTO t VALUES (@p1, 2); INSERT INTO t VALUES (@p2, 3)", "  a ", DBNull.Value, "b")
        Xunit.Assert.Equal({"a", "", "b"}, App.Reporting.ReportFormatter.GetFirstColumnValues(c, "SELECT name FROM t ORDER BY n"))
        Xunit.Assert.Empty(App.Reporting.ReportFormatter.GetFirstColumnValues(c, "SELECT name FROM t WHERE n > 3"))
        ' A SQL error is shown in a message box (closed here) and gives no values.
        System.Windows.Forms.Application.Exit()
        Xunit.Assert.Empty(App.Reporting.ReportFormatter.GetFirstColumnValues(c, "SELECT name FROM nope"))
    End Sub

    <Xunit.Fact>
    Public Sub ParseLines_CountsTheLineBreaks()
        Dim parse As System.Reflection.MethodInfo = GetType(App.Reporting.ReportFormatter).GetNestedType("TextParser", System.Reflection.BindingFlags.NonPublic).GetMethod("ParseLines")
        Xunit.Assert.Equal(4, parse.Invoke(Nothing, New Object() {1, "ab" & vbLf & "c" & vbLf, False}))
    End Sub
End Class
