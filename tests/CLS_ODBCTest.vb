Imports Xunit

''' <summary>
''' The jobs of CLS_ODBC against the stand-in servers of stubs/oracle_standin.sh. The display flags
''' are off on the error paths, as no message box can be shown here. The tests of one class run in
''' turn, so the tables and log files of one test are its own.
''' </summary>
Public Class CLS_ODBCTest

    Private Const MARIADB As String = "CLSODBC_MARIADB"

    ''' <summary>
    ''' Opens a fresh connection with the fixed test account and asserts that it succeeded, so a
    ''' failed connect stops the calling test at once rather than at its first query. The sixth
    ''' argument is False, like the display flag of every other call here.
    ''' </summary>
    Private Shared Function Connect(Optional ByVal W_CONN_STR As String = MARIADB) As CLS_ODBC
        Dim db As New CLS_ODBC
        Assert.True(db.DB_CONNECT("clsuser", "clspass", W_CONN_STR, , , False))
        Return db
    End Function

    ''' <summary>
    ''' Runs a statement with a row count of 0 and asserts success, so a failing setup statement
    ''' ends the test before its real checks run.
    ''' </summary>
    Private Shared Sub Exec(ByVal db As CLS_ODBC, ByVal W_SQL As String)
        Assert.True(db.EXEC_NONQUERY(W_SQL, 0, , False))
    End Sub

    ''' <summary>
    ''' Dropping first means each run starts from an empty table whatever an earlier run left
    ''' behind, and IF EXISTS keeps the very first run from failing.
    ''' </summary>
    Private Shared Sub NewTable(ByVal db As CLS_ODBC, ByVal W_NAME As String, ByVal W_COLUMNS As String)
        Exec(db, "DROP TABLE IF EXISTS " & W_NAME)
        Exec(db, "CREATE TABLE " & W_NAME & " (" & W_COLUMNS & ")")
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row of the first table as text. An empty result throws
    ''' on Rows(0) instead of returning Nothing.
    ''' </summary>
    Private Shared Function Scalar(ByVal db As CLS_ODBC, ByVal W_SQL As String) As String
        Dim ds As New DataSet
        Assert.True(db.GET_DATASET(W_SQL, ds, , False))
        Return ds.Tables(0).Rows(0)(0).ToString
    End Function

    ''' <summary>
    ''' Builds the same path that WriteApLog uses when no folder is given: BaseDirectory\log\name.
    ''' Tests pass only a file name, so the default folder always applies.
    ''' </summary>
    Private Shared Function LogPath(ByVal logName As String) As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "log", logName)
    End Function

    ''' <summary>
    ''' Deletes the log before the test so that line counts cover only this test. File.Delete does
    ''' nothing when the file is absent. Returns the name for use as the log argument.
    ''' </summary>
    Private Shared Function NewLog(ByVal logName As String) As String
        IO.File.Delete(LogPath(logName))
        Return logName
    End Function

    ''' <summary>
    ''' GET_SIZE stays 0, which S_BIND treats as not set; EXEC_PROCEDURE sets it by hand for its
    ''' string outputs.
    ''' </summary>
    Private Shared Function Bind(ByVal W_NAME As String, ByVal W_TYPE As Int16, ByVal W_VALUE As Object, _
                                 Optional ByVal W_INOUT As ParameterDirection = ParameterDirection.Input) As CLS_CONST.S_BIND
        Return New CLS_CONST.S_BIND With {.GET_NAME = W_NAME, .GET_TYPE = W_TYPE, .GET_VALUE = W_VALUE, .GET_INOUT = W_INOUT}
    End Function

    <Fact>
    Public Sub DB_CONNECT_UserPasswordAndOption()
        Dim log = NewLog("db_connect.log")
        Dim db As New CLS_ODBC
        ' The fourth argument is appended as an extra connection option, and DATABASE() below
        ' proves it took effect.
        Assert.True(db.DB_CONNECT("clsuser", "clspass", MARIADB, "DATABASE=information_schema", , False, log))
        Assert.Equal("clsuser@localhost", Scalar(db, "SELECT CURRENT_USER()"))
        Assert.Equal("information_schema", Scalar(db, "SELECT DATABASE()"))
        ' Single asserts that a successful connect writes exactly one line, and the password must
        ' not appear in it.
        Dim line = IO.File.ReadAllLines(LogPath(log)).Single
        Assert.Contains("接続に成功しました。ミドルウエア:ODBC", line)
        Assert.DoesNotContain("clspass", line)
    End Sub

    <Fact>
    Public Sub DB_CONNECT_OsLoginAndSysdba()
        Dim db As New CLS_ODBC
        ' With no user and no password, the session user comes out as "/". The same happens with a
        ' user but no password, while a password keeps the user. The fifth argument True adds the
        ' SYSDBA privilege to the connection string either way.
        Assert.True(db.DB_CONNECT(Nothing, Nothing, MARIADB, , , False))
        Assert.Equal("/@localhost", Scalar(db, "SELECT CURRENT_USER()"))
        db = New CLS_ODBC
        Assert.True(db.DB_CONNECT("clsdba", Nothing, MARIADB, , True, False))
        Assert.Equal("/@localhost", Scalar(db, "SELECT CURRENT_USER()"))
        Assert.Contains("DBA Privilege=SYSDBA", db.G_CONN.ConnectionString)
        db = New CLS_ODBC
        Assert.True(db.DB_CONNECT("clsdba", "dbapass", MARIADB, , True, False))
        Assert.Equal("clsdba@localhost", Scalar(db, "SELECT CURRENT_USER()"))
        Assert.Contains("DBA Privilege=SYSDBA", db.G_CONN.ConnectionString)
    End Sub

    <Fact>
    Public Sub DB_CONNECT_Failures()
        Dim log = NewLog("db_connect_err.log")
        ' Each failure writes one line, in call order: a wrong password, an option without "=",
        ' and a path given as the DSN, which is logged as FILEDSN. Every line masks the password
        ' as PWD=XXXX.
        Assert.False(New CLS_ODBC().DB_CONNECT("clsuser", "wrongpass", MARIADB, , , False, log))
        Assert.False(New CLS_ODBC().DB_CONNECT("clsuser", "clspass", MARIADB, "foo", , False, log))
        Assert.False(New CLS_ODBC().DB_CONNECT("clsuser", "clspass", "dsn\CLSODBC.dsn", , , False, log))
        Dim lines = IO.File.ReadAllLines(LogPath(log))
        Assert.Equal(3, lines.Length)
        Assert.Contains("接続に失敗しました", lines(0))
        Assert.Contains("接続文字列の定義に失敗しました", lines(1))
        Assert.Contains("FILEDSN=dsn\CLSODBC.dsn", lines(2))
        Assert.All(lines, Sub(l) Assert.Contains("PWD=XXXX;", l))
        Assert.DoesNotContain("wrongpass", lines(0))
        Assert.DoesNotContain("clspass", lines(1) & lines(2))
    End Sub

    <Fact>
    Public Sub DB_CLOSE()
        Dim log = NewLog("db_close.log")
        Dim db = Connect()
        db.DB_CLOSE(log)
        Assert.Equal(ConnectionState.Closed, db.G_CONN.State)
        Assert.Contains("コネクションを切断しました", IO.File.ReadAllText(LogPath(log)))
    End Sub

    <Fact>
    Public Sub GET_VERSION()
        Dim db = Connect()
        Dim version = db.GET_VERSION()
        ' Element 0 is the raw server version. Elements 1 to 5 are its dot-separated parts, padded
        ' with Nothing, so "10.11.6" is expected as {"10.11.6","10","11","6",Nothing,Nothing}.
        Assert.Equal(db.G_CONN.ServerVersion, version(0))
        Dim parts As New List(Of String)(version(0).Split("."c))
        Do While parts.Count < 5
            parts.Add(Nothing)
        Loop
        Assert.Equal(parts, version.Skip(1))
    End Sub

    <Fact>
    Public Sub GET_CONNECT_STRING()
        Assert.Equal("localhost", Connect().GET_CONNECT_STRING())
    End Sub

    <Fact>
    Public Sub GET_COMPETENCE()
        Dim dba As New CLS_ODBC
        ' The DBA account is asserted to have the privilege once a transaction has begun. A plain
        ' user connection returns False.
        Assert.True(dba.DB_CONNECT("clsdba", "dbapass", MARIADB, , , False))
        Assert.True(dba.SET_BEGINTRAN())
        Assert.True(dba.GET_COMPETENCE())
        Assert.False(Connect().GET_COMPETENCE())
    End Sub

    <Fact>
    Public Sub GET_DATASET()
        Dim db = Connect()
        NewTable(db, "get_dataset", "id INTEGER")
        Assert.True(db.SET_BEGINTRAN())
        Exec(db, "INSERT INTO get_dataset VALUES (7)")
        Assert.Equal("7", Scalar(db, "SELECT id FROM get_dataset"))
        Assert.True(db.EXEC_ROLLBACK())
        Dim ds As New DataSet
        ' Invalid SQL makes GET_DATASET return False and replace the caller's DataSet with Nothing
        ' through the ByRef argument.
        Assert.False(db.GET_DATASET("SELECT FROM get_dataset", ds, , False))
        Assert.Null(ds)
    End Sub

    <Fact>
    Public Sub FETCH_TO_DATASET()
        Dim db = Connect()
        NewTable(db, "fetch_to_dataset", "id INTEGER")
        Assert.True(db.SET_BEGINTRAN())
        Exec(db, "INSERT INTO fetch_to_dataset VALUES (1), (2), (3), (4), (5)")
        Assert.True(db.GET_DATA_ADAPTER("SELECT id FROM fetch_to_dataset ORDER BY id"))
        ' rowCnt and selectFlg carry state across calls. With 5 rows and a page size of 2, the
        ' calls read 2, 2 and then 1, and selectFlg turns False after the short page, ending the
        ' loop.
        Dim ds As New DataSet, rowCnt As Int32 = 0, selectFlg As Boolean = True, readCnt As Int32
        Dim pages As New List(Of Int32)
        Do While selectFlg
            Assert.True(db.FETCH_TO_DATASET(ds, rowCnt, 2, "fetch_to_dataset", selectFlg, readCnt))
            pages.Add(readCnt)
        Loop
        Assert.Equal({2, 2, 1}, pages)
        Assert.Equal({1, 2, 3, 4, 5}, ds.Tables("fetch_to_dataset").Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))))
    End Sub

    <Fact>
    Public Sub FETCH_TO_DATATABLE()
        Dim db = Connect()
        ' One column for each kind of conversion checked below: fixed and variable text, decimal,
        ' double, date, timestamp and blob. The third row is all NULL.
        NewTable(db, "fetch_to_datatable", "c CHAR(3), n DECIMAL(10,2), d DOUBLE, dt DATE, ts TIMESTAMP NULL, b BLOB, v VARCHAR(5)")
        Exec(db, "INSERT INTO fetch_to_datatable VALUES ('cd', 3, 0.5, '2024-11-12', '2024-11-12 13:14:15', 'y', 'w'), " & _
                 "('ab', 12.50, 1.25, '2024-01-02', '2024-03-04 05:06:07', 'x', 'v'), " & _
                 "(NULL, NULL, NULL, NULL, NULL, NULL, NULL)")
        ' The select repeats c, so the duplicate column is named "c(1)". ORDER BY c DESC puts NULL
        ' last, giving the order cd, ab, NULL.
        Assert.True(db.SET_ODBCDATAREADER("SELECT fetch_to_datatable.*, c FROM fetch_to_datatable ORDER BY c DESC", , False))
        Dim dt As New DataTable, colCnt As Int64, rowCnt As Int64, selectFlg As Boolean
        db.INIT_DATA_TABLE(dt, colCnt, rowCnt, False)
        Assert.Equal({"c", "n", "d", "dt", "ts", "b", "v", "c(1)"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))

        ' Batches of 2 rows; only rows 2 and 3 are kept.
        Assert.True(db.FETCH_TO_DATATABLE(rowCnt, dt, selectFlg, colCnt, 2, 2, 3, False))
        Assert.True(selectFlg)
        Assert.Equal(1, dt.Rows.Count)
        ' The first batch read cd and ab and kept only ab. This call reads the NULL row and hits
        ' the end, so selectFlg is False and rowCnt is 3.
        Assert.True(db.FETCH_TO_DATATABLE(rowCnt, dt, selectFlg, colCnt, 2, 2, 3, False))
        Assert.False(selectFlg)
        Assert.Equal(3, rowCnt)
        ' The date is expected without zero padding, the timestamp and decimals in current-culture
        ' ToString, and blob and varchar as fixed "未対応" texts.
        Assert.Equal({"ab", (12.5).ToString, (1.25).ToString, "2024/1/2 0:0:0", New DateTime(2024, 3, 4, 5, 6, 7).ToString, _
                      "BLOB:未対応", "未対応", "ab"}, dt.Rows(0).ItemArray)
        Assert.All(dt.Rows(1).ItemArray, Sub(v) Assert.Equal(DBNull.Value, v))
    End Sub

    <Fact>
    Public Sub FETCH_TO_STRING()
        Dim db = Connect()
        NewTable(db, "fetch_to_string", "c CHAR(3), n DECIMAL(10,2)")
        Exec(db, "INSERT INTO fetch_to_string VALUES ('ab', 1.5), (NULL, NULL)")
        Assert.True(db.SET_ODBCDATAREADER("SELECT c, n FROM fetch_to_string ORDER BY c DESC", , False))
        Dim row() As String = Nothing, rowCnt As Int64, selectFlg As Boolean, colCnt As Int64
        ' Each call yields one row as strings, with NULL as Nothing. At the end the call returns
        ' False and sets row to Nothing, and rowCnt counts 2 rows.
        Assert.True(db.FETCH_TO_STRING(row, rowCnt, selectFlg, colCnt))
        Assert.Equal({"ab", (1.5).ToString}, row)
        Assert.True(db.FETCH_TO_STRING(row, rowCnt, selectFlg, colCnt))
        Assert.Equal({Nothing, Nothing}, row)
        Assert.False(db.FETCH_TO_STRING(row, rowCnt, selectFlg, colCnt))
        Assert.Null(row)
        Assert.Equal(2, rowCnt)
    End Sub

    <Fact>
    Public Sub EXEC_NONQUERY()
        Dim db = Connect()
        Dim count As Int64
        NewTable(db, "exec_nonquery", "id INTEGER")
        ' The count is passed ByRef: 2 rows affected on success, -1 after a failure.
        Assert.True(db.EXEC_NONQUERY("INSERT INTO exec_nonquery VALUES (1), (2)", count, , False))
        Assert.Equal(2, count)
        Assert.False(db.EXEC_NONQUERY("INSERT INTO exec_nonquery_none VALUES (1)", count, , False))
        Assert.Equal(-1, count)
    End Sub

    <Fact>
    Public Sub SET_BIND_VARIABLE()
        Dim db = Connect()
        NewTable(db, "bind_variable", "id INTEGER, name CHAR(5), d DATE")
        Exec(db, "INSERT INTO bind_variable VALUES (1, 'a', '2024-01-02'), (2, 'b', '2024-05-06'), (2, 'c', '2024-05-07')")
        ' The type codes used are 2 for integers, 1 for strings and 3 for dates. The values fill
        ' the ? markers of the next reader in order, so only the row (2, 'b', 2024-05-06) matches.
        Assert.True(db.SET_BIND_VARIABLE({Bind("id", 2, 2), Bind("name", 1, "b"), Bind("d", 3, New DateTime(2024, 5, 6))}))
        ' An unknown type code is refused, and the binding before it stays.
        Assert.False(db.SET_BIND_VARIABLE({Bind("id", 99, 1)}))
        Assert.True(db.SET_ODBCDATAREADER("SELECT name FROM bind_variable WHERE id = ? AND name = ? AND d = ?", , False))
        Dim row() As String = Nothing
        ' The literals are passed as temporary copies for the ByRef arguments, so the counts are
        ' thrown away.
        Assert.True(db.FETCH_TO_STRING(row, 0, False, 0))
        Assert.Equal({"b"}, row)
        Assert.False(db.FETCH_TO_STRING(row, 0, False, 0))
    End Sub

    <Fact>
    Public Sub EXEC_PROCEDURE()
        ' This test uses the PG DSN because it needs a function with OUT and INOUT parameters.
        Dim db = Connect("CLSODBC_PG")
        Exec(db, "DROP FUNCTION IF EXISTS exec_procedure")
        Exec(db, "CREATE FUNCTION exec_procedure(a bigint, OUT b bigint, INOUT c varchar, OUT d varchar) AS " & _
                 "$$ BEGIN b := a * 2; d := c; c := c || '!'; END $$ LANGUAGE plpgsql")
        Dim inOut = Bind("c", 1, "hey", ParameterDirection.InputOutput), out = Bind("d", 1, Nothing, ParameterDirection.Output)
        inOut.GET_SIZE = 20
        out.GET_SIZE = 20
        Dim binds = {Bind("a", 2, 21), Bind("b", 2, Nothing, ParameterDirection.Output), inOut, out}
        Assert.True(db.SET_BIND_VARIABLE(binds))
        Dim outs(3) As String
        Assert.True(db.EXEC_PROCEDURE("{call exec_procedure(?,?,?,?)}", outs))
        ' outs receives every parameter in order, the input included: a=21, b=21*2=42, c became
        ' "hey!", and d got c's old value "hey".
        Assert.Equal({"21", "42", "hey!", "hey"}, outs)
        ' Inside a transaction.
        Assert.True(db.SET_BEGINTRAN())
        Assert.True(db.SET_BIND_VARIABLE(binds))
        Assert.True(db.EXEC_PROCEDURE("{call exec_procedure(?,?,?,?)}", outs))
        Assert.True(db.EXEC_COMMIT())
    End Sub

    <Fact>
    Public Sub Transactions()
        Dim db = Connect()
        NewTable(db, "transactions", "id INTEGER")
        Assert.True(db.SET_BEGINTRAN())
        Exec(db, "INSERT INTO transactions VALUES (1)")
        ' A reader is still open when the commit runs, and the commit is still expected to
        ' succeed.
        Assert.True(db.SET_ODBCDATAREADER("SELECT id FROM transactions", , False))
        Assert.True(db.EXEC_COMMIT())
        Assert.True(db.SET_BEGINTRAN())
        Exec(db, "INSERT INTO transactions VALUES (2)")
        Assert.True(db.EXEC_ROLLBACK())
        ' A second SET_BEGINTRAN rolls back the pending transaction.
        Assert.True(db.SET_BEGINTRAN())
        Exec(db, "INSERT INTO transactions VALUES (3)")
        Assert.True(db.SET_BEGINTRAN())
        Exec(db, "INSERT INTO transactions VALUES (4)")
        Assert.True(db.EXEC_COMMIT())
        ' Row 1 was committed, 2 rolled back, 3 dropped by the second SET_BEGINTRAN, and 4
        ' committed. A new connection reads only committed rows.
        Assert.Equal("1,4", Scalar(Connect(), "SELECT GROUP_CONCAT(id ORDER BY id) FROM transactions"))
    End Sub

    <Fact>
    Public Sub WriteApLog()
        Dim log = NewLog("log_lines.log")
        Dim db = Connect()
        ' Neither call asserts its result: "SELECT 1" succeeds, while "SELECT FROM" fails and logs
        ' an error.
        db.EXEC_NONQUERY("SELECT 1", 0, , False, , log)
        db.EXEC_NONQUERY("SELECT FROM", 0, , False, , log)
        ' Instances on other threads log to the same file at once.
        Threading.Tasks.Parallel.For(0, 50, Sub(i) Connect().EXEC_NONQUERY("SELECT 1", 0, , False, , log))
        ' Start and end of the first call; start and the error, with its stack trace, of the second.
        Dim lines = IO.File.ReadAllLines(LogPath(log))
        ' 104 lines = 2 for the successful call + 2 for the failing one + 50 parallel calls × 2.
        ' Connect passes no log name, so its connect lines go to the default file and are not
        ' counted here.
        Assert.Equal(104, lines.Length)
        ' Every line must start with a timestamp, which holds only if the stack trace's line
        ' breaks were folded into one line.
        Assert.All(lines, Sub(l) Assert.Matches("^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d\.\d{3} ", l))
        Assert.Contains("SQL実行開始", lines(2))
        Assert.Contains("at CLS_ODBC.CLS_ODBC.EXEC_NONQUERY", lines(3))
    End Sub

End Class
