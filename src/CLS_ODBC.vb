' Wraps one shared ODBC connection and its transaction so callers can connect, run queries and
' statements, bind parameters and fetch results as strings. DB_CONNECT opens G_CONN, and every
' command this class builds afterwards uses G_CONN and is given G_TRAN, which SET_BEGINTRAN sets
' and EXEC_COMMIT or EXEC_ROLLBACK ends. Row reading follows a fixed order: SET_BIND_VARIABLE may
' stage M_PARAMETERS, SET_ODBCDATAREADER opens M_READER, INIT_DATA_TABLE builds columns, and
' FETCH_TO_DATATABLE or FETCH_TO_STRING pulls rows, with SET_RESULT_TYPE recording per-column
' codes in M_TYPE that GET_ROW_VALUES turns into strings. Paged filling goes instead through
' GET_DATA_ADAPTER and FETCH_TO_DATASET, which share M_ADAPTER. Most methods catch their own
' exceptions, write them to the log, often show a message box, and return False.
Option Explicit On
Imports System.Data.Odbc
Imports System.Runtime.InteropServices
Imports CLS_FILE.CLS_FILE

Public Class CLS_ODBC

    '**********************************************************************************
    '   機能名    :ODBCクラス
    '   定義名    :クラス
    '   機能概要  :DBへのアクセス方法を提供する。
    '**********************************************************************************

    Public G_CONN As New OdbcConnection
    ''' <summary>
    ''' Untyped field that starts as the same object as G_CONN and is set back to it after each
    ''' successful DB_CONNECT.
    ''' </summary>
    Public G_CONN2 = G_CONN
    ''' <summary>
    ''' Set by SET_BEGINTRAN and assigned to every command built here; it stays Nothing until a
    ''' transaction is begun.
    ''' </summary>
    Public G_TRAN As OdbcTransaction
    ''' <summary>
    ''' Single cursor opened by SET_ODBCDATAREADER and read by INIT_DATA_TABLE, the fetch methods
    ''' and GET_ROW_VALUES; opening a new one closes the old one.
    ''' </summary>
    Private M_READER As OdbcDataReader
    ''' <summary>
    ''' Adapter built by GET_DATA_ADAPTER and filled page by page by FETCH_TO_DATASET.
    ''' </summary>
    Private M_ADAPTER As OdbcDataAdapter
    ''' <summary>
    ''' Parameters staged by SET_BIND_VARIABLE for the next SET_ODBCDATAREADER or EXEC_PROCEDURE
    ''' call, each of which clears it only on success.
    ''' </summary>
    Private M_PARAMETERS As OdbcParameter()
    ''' <summary>
    ''' Per-column type codes from SET_RESULT_TYPE, indexed like the reader's columns and consumed
    ''' by GET_ROW_VALUES.
    ''' </summary>
    Private M_TYPE() As Int16
    ''' <summary>
    ''' Builds an ODBC connection string from the arguments, sets it on G_CONN and opens it. Returns
    ''' False after logging on any failure, and shows a message box only when W_OUTPUT_ERR is True.
    ''' </summary>
    Public Function DB_CONNECT(ByVal W_USERID As String, ByVal W_PASS As String, _
                               ByVal W_CONN_STR As String, Optional ByVal W_OPTION As String = Nothing, _
                               Optional ByVal W_SYSDBA_FLG As Boolean = False, _
                               Optional ByVal W_OUTPUT_ERR As Boolean = True, Optional ByVal logName As String = Nothing) As Boolean

        '**************************************************
        '   処理内容  :DBとのコネクションを構築する
        '   関数名    :DB_CONNECT
        '   機能概要  :指定されたデータベースに接続する
        '   返り値    :True:接続成功  False:接続失敗
        '   引数      :W_USERID    (I) ユーザーID
        '             :W_PASS      (I) パスワード
        '             :W_CONN_STR  (I) 接続先ID,接続文字列
        '**************************************************
        Dim W_STR As String = Nothing

        '***************
        '接続方法の選択
        '***************
        If W_USERID = Nothing And W_PASS = Nothing Then
            ' Reached when user ID and password are both Nothing or empty, because VB's = Nothing
            ' test on a String also matches "". A backslash marks W_CONN_STR as a file path, so
            ' C:\dsn\a.dsn becomes FILEDSN=C:\dsn\a.dsn while a bare name such as MYDSN becomes
            ' DSN=MYDSN; the same test repeats in every branch.
            If InStr(W_CONN_STR, "\") > 0 Then
                W_STR = "UID= / " & ";FILEDSN=" & W_CONN_STR & ";" & W_OPTION
            Else
                W_STR = "UID= / " & ";DSN=" & W_CONN_STR & ";" & W_OPTION
            End If
        ElseIf W_SYSDBA_FLG And W_PASS = Nothing Then
            ' SYSDBA with an empty password. The both-empty case has already been taken above, so
            ' here a user ID is given; the string still uses the empty UID form and adds the DBA
            ' Privilege attribute.
            If InStr(W_CONN_STR, "\") > 0 Then
                W_STR = "UID= / " & ";FILEDSN=" & W_CONN_STR & ";DBA Privilege=SYSDBA;" & W_OPTION
            Else
                W_STR = "UID= / " & ";DSN=" & W_CONN_STR & ";DBA Privilege=SYSDBA;" & W_OPTION
            End If
        ElseIf W_SYSDBA_FLG And Not W_PASS = Nothing Then
            ' SYSDBA with a password sends the user ID and password together with the privilege
            ' attribute.
            If InStr(W_CONN_STR, "\") > 0 Then
                W_STR = "UID=" & W_USERID & ";PWD=" & W_PASS & ";FILEDSN=" & W_CONN_STR & ";DBA Privilege=SYSDBA;" & W_OPTION
            Else
                W_STR = "UID=" & W_USERID & ";PWD=" & W_PASS & ";DSN=" & W_CONN_STR & ";DBA Privilege=SYSDBA;" & W_OPTION
            End If
        Else
            ' Plain login. This branch also handles a user ID with an empty password when
            ' W_SYSDBA_FLG is False, which produces an empty PWD= value. A Nothing W_OPTION
            ' concatenates as an empty string and leaves a trailing semicolon.
            If InStr(W_CONN_STR, "\") > 0 Then
                W_STR = "UID=" & W_USERID & ";PWD=" & W_PASS & ";FILEDSN=" & W_CONN_STR & ";" & W_OPTION
            Else
                W_STR = "UID=" & W_USERID & ";PWD=" & W_PASS & ";DSN=" & W_CONN_STR & ";" & W_OPTION
            End If
        End If

        '***************
        'ODBC接続定義
        '***************
        Try
            ' Setting ConnectionString parses the text, so a badly formed W_OPTION fails here,
            ' before Open. Every log line masks the password by replacing the exact text
            ' PWD=<password> with PWD=XXXX.
            G_CONN.ConnectionString = W_STR
        Catch E As Exception
            If W_OUTPUT_ERR Then
                MsgBox(E.Message)
            End If
            WriteApLog("接続文字列の定義に失敗しました。ミドルウエア:" & CLS_CONST.GetMiddlewareName(2) & " 接続文字列:" & W_STR.Replace("PWD=" & W_PASS, "PWD=XXXX") & " エラーメッセージ：" & E.Message, , logName)
            Return False
        End Try

        '***************
        'コネクション作成
        '***************
        Try
            ' Open uses the string set above. G_CONN2 is reassigned only after Open succeeds, so
            ' both fields then point to the opened connection.
            G_CONN.Open()
            G_CONN2 = G_CONN
            WriteApLog("接続に成功しました。ミドルウエア:" & CLS_CONST.GetMiddlewareName(2) & " 接続定義:" & G_CONN.ConnectionString.Replace("PWD=" & W_PASS, "PWD=XXXX"), , logName)

            Return True
        Catch e As OdbcException
            If W_OUTPUT_ERR Then
                MsgBox(e.Message)
            End If
            ' Errors from the driver or server arrive as OdbcException and are logged with the
            ' masked connection definition. Any other exception goes to the error log instead.
            WriteApLog("接続に失敗しました。ミドルウエア:" & CLS_CONST.GetMiddlewareName(2) & " 接続定義:" & G_CONN.ConnectionString.Replace("PWD=" & W_PASS, "PWD=XXXX") & " エラーメッセージ：" & e.Message, , logName)
            Return False
        Catch E As Exception
            If W_OUTPUT_ERR Then
                MsgBox(E.Message)
            End If
            WriteErrLog(E, , logName)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Slot 0 holds the full version string, and slots 1 to 5 hold its dot-separated parts. Slots
    ''' past the last part stay Nothing.
    ''' </summary>
    Public Function GET_VERSION() As String()

        '**************************************************
        '   処理内容  :DBのバージョンを返す
        '   関数名    :GET_VERSION
        '   機能概要  :接続中のDBのバージョンを返す
        '   返り値    :DBのバージョン
        '   引数      :なし
        '**************************************************

        Dim W_START_POS As Int16 = 0
        Dim W_DOT_POS As Int16 = 0
        ' ServerVersion is read from the connection without a Try, so call this only after
        ' DB_CONNECT succeeds. The array has six slots, 0 to 5.
        Dim W_RET_ARRAY(5) As String
        Dim ii As Int16

        'フルバージョン
        W_RET_ARRAY(0) = G_CONN.ServerVersion

        ' At most five parts are split out. With six or more parts, such as 1.2.3.4.5.6, the loop
        ' ends after storing 5 and the rest is dropped.
        For ii = 1 To 5
            ' InStr is 1-based, so a dot found at position p means the next part starts at
            ' zero-based index p. For 12.1.0 the first pass finds 3 and takes Substring(0, 2) =
            ' 12, the second finds 5 and takes Substring(3, 1) = 1, and the third finds no dot and
            ' takes the remainder, 0.
            W_DOT_POS = InStr(W_DOT_POS + 1, W_RET_ARRAY(0), ".")
            If W_DOT_POS = 0 Then
                W_RET_ARRAY(ii) = W_RET_ARRAY(0).Substring(W_START_POS, W_RET_ARRAY(0).Length - W_START_POS)
                Exit For
            Else
                W_RET_ARRAY(ii) = W_RET_ARRAY(0).Substring(W_START_POS, W_DOT_POS - W_START_POS - 1)
            End If
            W_START_POS = W_DOT_POS
        Next

        Return W_RET_ARRAY

    End Function


    ''' <summary>
    ''' Probes for rights by running two small queries against dictionary views, and returns True if
    ''' both run without error. Errors are sorted by the ORA code in their message.
    ''' </summary>
    Public Function GET_COMPETENCE() As Boolean

        '**************************************************
        '   処理内容  :dbaロール権限の有無を返す
        '   関数名    :GET_COMPETENCE
        '   機能概要  :dbaロール権限の有無を返す
        '   返り値    :True:権限あり False:権限なし
        '   引数      :なし
        '**************************************************
        Dim dbCMD As New OdbcCommand
        Dim W_READER As OdbcDataReader = Nothing

        dbCMD.Connection = G_CONN
        dbCMD.Transaction = G_TRAN

        Try

            '*************
            'SQL設定
            '*************
            dbCMD.CommandText = _
                "SELECT 0 FROM V$INSTANCE WHERE ROWNUM = 1"
            ' The fetched row is ignored; only whether the statement succeeds matters.
            W_READER = dbCMD.ExecuteReader

            W_READER.Read()

            W_READER.Close()

            dbCMD.CommandText = _
                "SELECT 0 FROM DBA_TABLES WHERE ROWNUM = 1"
            W_READER = dbCMD.ExecuteReader

            W_READER.Read()

            W_READER.Close()

            Return True

        Catch e As OdbcException
            ' InStr returns a position, and VB treats any nonzero value as True, so these are
            ' substring checks on the message. ORA-00942 counts as no rights, ORA-01219 counts as
            ' having them, and any other error is logged, shown and treated as no rights.
            If InStr(e.Message, "ORA-00942") Then
                Return False
            ElseIf InStr(e.Message, "ORA-01219") Then
                Return True
            Else
                WriteErrLog(e)
                MsgBox(e.Message)
                Return False
            End If
        Catch E As Exception
            MsgBox(E.Message)
            WriteErrLog(E)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Returns the DataSource value reported by the driver, not ConnectionString, so the password
    ''' given to DB_CONNECT is not part of the result.
    ''' </summary>
    Public Function GET_CONNECT_STRING() As String

        '**************************************************
        '   処理内容  :接続先DBのコネクション文字列を取得する
        '   関数名    :GET_CONNECT_STRING
        '   機能概要  :接続先DBのコネクション文字列を取得する
        '   返り値    :コネクション文字列
        '   引数      :なし
        '   備考      :PASSWORDは返されない
        '**************************************************

        '***************
        'コネクション文字列返却
        '***************
        Return G_CONN.DataSource

    End Function


    Public Sub DB_CLOSE(Optional ByVal logName As String = Nothing)

        '**************************************************
        '   処理内容  :DBとのコネクションを解放する
        '   関数名    :DB_CLOSE
        '   機能概要  :指定されたデータベースへのコネクションを解放する
        '   返り値    :なし
        '   引数      :なし
        '**************************************************

        '***************
        'コネクション解放
        '***************
        Try
            ' Close comes before Dispose. A failure in either step is only written to the log, so
            ' the caller gets no signal that it failed.
            G_CONN.Close()
            G_CONN.Dispose()
            WriteApLog("コネクションを切断しました", , logName)
        Catch e As Exception
            WriteApLog("コネクションの切断に失敗しました", , logName)
        End Try

    End Sub


    ''' <summary>
    ''' Only wraps W_SQL in an adapter; no query runs here. The logged elapsed time therefore covers
    ''' construction only, and errors in the SQL surface later in FETCH_TO_DATASET. M_ADAPTER is
    ''' cleared first, so a failed call leaves no adapter from an earlier query.
    ''' </summary>
    Public Function GET_DATA_ADAPTER(ByVal W_SQL As String, Optional ByVal W_TIMEOUT_VALUE As Int32 = 0) As Boolean

        Dim ORACMD As New OdbcCommand(W_SQL, G_CONN)
        ' The current transaction is captured now. A transaction begun after this call is not
        ' attached to this command.
        ORACMD.Transaction = G_TRAN

        M_ADAPTER = Nothing

        ' A timeout of 0 or less keeps the command's default CommandTimeout. The same rule applies
        ' in every method that takes W_TIMEOUT_VALUE.
        If W_TIMEOUT_VALUE > 0 Then
            ORACMD.CommandTimeout = W_TIMEOUT_VALUE
        End If

        Try
            ' The SQL's hash code tags both the start and the end log line so they can be matched,
            ' in this method and in the others that log SQL.
            WriteApLog("SQL実行開始：" & W_SQL.GetHashCode & ":" & W_SQL)

            Dim sw As System.Diagnostics.Stopwatch = _
                System.Diagnostics.Stopwatch.StartNew

            M_ADAPTER = New OdbcDataAdapter(ORACMD)

            sw.Stop()

            WriteApLog("SQL実行終了：" & W_SQL.GetHashCode & ":" & sw.ElapsedMilliseconds)

            Return True

        Catch E As Exception
            MsgBox(E.Message)
            WriteErrLog(E)
            M_ADAPTER = Nothing
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Pages through the result prepared by GET_DATA_ADAPTER. M_ROW_CNT is the zero-based start
    ''' record and grows by the rows actually read. With W_READ_CNT = 100 and 237 rows, the calls
    ''' return 100, 100 and 37, and M_ROW_CNT ends at 237; the short last page clears M_SELECT_FLG.
    ''' With exactly 200 rows, a third call returns 0 and clears it. The flag is never set True
    ''' here, so the caller must set it before the first call.
    ''' </summary>
    Public Function FETCH_TO_DATASET(ByRef W_DATASET As DataSet, ByRef M_ROW_CNT As Int32, _
                                     ByVal W_READ_CNT As Int32, ByVal W_TABLE_NAME As String, _
                                     ByRef M_SELECT_FLG As Boolean, ByRef M_JITSU_READ_CNT As Int32) As Boolean

        '**************************************************
        '   処理内容  :フェッチしてデータセットに格納
        '   関数名    :FETCH_TO_DATASET
        '   機能概要  :SQLからデータをW_READ_CNT件フェッチする
        '   返り値    :正常ならTrue,異常ならFalse
        '   引数      :
        '　　　　　　 W_DATASET      (O) DATASET
        '　　　　　　 M_ROW_CNT   (I/O) カウント
        '　　　　　　 W_READ_CNT     (I) 抽出件数
        '             W_TABLE_NAME (O) テーブル名
        '             M_SELECT_FLG   (I) ADDメソッドの終了判定(O)
        '             M_JITSU_READ_CNT (O) 実際に読み込んだ数
        '**************************************************

        Try
            ' Fill with a start record runs the adapter's select, skips the first M_ROW_CNT rows,
            ' and adds up to W_READ_CNT rows to the table named W_TABLE_NAME.
            M_JITSU_READ_CNT = M_ADAPTER.Fill(W_DATASET, M_ROW_CNT, W_READ_CNT, W_TABLE_NAME)
            If M_JITSU_READ_CNT < W_READ_CNT Then
                M_SELECT_FLG = False
            End If
            M_ROW_CNT += M_JITSU_READ_CNT
            Return True
        Catch E As Exception
            MsgBox(E.Message)
            WriteErrLog(E)
            ' On failure the caller's DataSet reference is cleared, which also drops any pages
            ' filled before.
            W_DATASET = Nothing
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Runs W_SQL and fills its whole result into W_DATASET in one call, unlike the paged adapter
    ''' path. W_DATASET must already refer to a DataSet; otherwise Fill fails and the method returns
    ''' False.
    ''' </summary>
    Public Function GET_DATASET(ByVal W_SQL As String, ByRef W_DATASET As DataSet, _
                                Optional ByVal W_TIMEOUT_VALUE As Int32 = 0, Optional ByVal W_ERR_DISPLAY As Boolean = True, _
                                Optional ByVal logName As String = Nothing) As Boolean

        Dim ORACMD As New OdbcCommand(W_SQL, G_CONN)

        If W_TIMEOUT_VALUE > 0 Then
            ORACMD.CommandTimeout = W_TIMEOUT_VALUE
        End If

        Try
            WriteApLog("SQL実行開始：" & W_SQL.GetHashCode & ":" & W_SQL, , logName)

            Dim sw As System.Diagnostics.Stopwatch = _
                System.Diagnostics.Stopwatch.StartNew
            Dim ORAADA As New OdbcDataAdapter(ORACMD)

            ' This is assigned after the adapter wraps ORACMD, but the adapter holds that same
            ' command object, so the transaction still applies when Fill runs.
            ORACMD.Transaction = G_TRAN

            ORAADA.Fill(W_DATASET)

            sw.Stop()

            WriteApLog("SQL実行終了：" & W_SQL.GetHashCode & ":" & sw.ElapsedMilliseconds, , logName)

            Return True

        Catch E As Exception
            If W_ERR_DISPLAY Then
                MsgBox(E.Message)
            End If
            WriteErrLog(E, , logName)
            W_DATASET = Nothing
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Opens M_READER for the fetch methods and attaches any parameters staged by
    ''' SET_BIND_VARIABLE. On failure the reader is left as Nothing, so later fetch calls fail.
    ''' </summary>
    Public Function SET_ODBCDATAREADER( _
        ByVal W_SQL As String, _
        Optional ByVal W_TIMEOUT_VALUE As Int32 = 0, _
        Optional ByVal W_OUTPUT_ERR As Boolean = True, _
        Optional ByVal logName As String = Nothing) As Boolean

        '**************************************************
        '   処理内容  :READER作成
        '   関数名    :SET_ODBCDATAREADER
        '   機能概要  :SQLを実行してリザルトセットを作成する
        '   返り値    :True:SQL終了。False:SQL異常終了
        '   引数      :W_SQL (I) 実行するSQL文
        '   備考      :“，”で区切りの場合、パフォーマンス低下
        '**************************************************

        If Not M_READER Is Nothing Then M_READER.Close()
        ' Only one reader is kept, so the earlier one is closed before the new statement runs.
        M_READER = Nothing
        Dim ORACMD As OdbcCommand

        Try

            '*************
            'SQL設定
            '*************
            ORACMD = New OdbcCommand(W_SQL, G_CONN)
            ORACMD.Transaction = G_TRAN
            If W_TIMEOUT_VALUE > 0 Then
                ORACMD.CommandTimeout = W_TIMEOUT_VALUE
            End If

            '*************
            'パラメータ設定
            '*************
            If Not M_PARAMETERS Is Nothing Then
                If ORACMD.Parameters.Count = 0 Then
                    For ii As Int32 = 0 To M_PARAMETERS.Length - 1
                        Try
                            ' When one parameter fails to add, the statement does not run.
                            ORACMD.Parameters.Add(M_PARAMETERS(ii))
                        Catch e As Exception
                            WriteErrLog(e)
                            ' The rethrow reaches the outer handler below, which logs again and
                            ' returns False without running the statement.
                            Throw
                        End Try
                    Next
                End If
            End If

            '*************
            'SQLの実行
            '*************
            WriteApLog("SQL実行開始：" & W_SQL.GetHashCode & ":" & W_SQL, , logName)

            Dim sw As System.Diagnostics.Stopwatch = _
                System.Diagnostics.Stopwatch.StartNew
            ' The measured time covers execution until the reader is ready. Rows fetched later are
            ' not included.
            M_READER = ORACMD.ExecuteReader()

            sw.Stop()

            WriteApLog("SQL実行終了：" & W_SQL.GetHashCode & ":" & sw.ElapsedMilliseconds, , logName)
            ' Clearing here makes staged binds apply to this one statement. The failure path skips
            ' this line, so after a failure the binds remain staged for the next call.
            M_PARAMETERS = Nothing

            Return True

        Catch E As Exception
            If W_OUTPUT_ERR Then
                MsgBox(E.Message)
            End If
            WriteErrLog(E, , logName)
            M_READER = Nothing
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Must follow SET_ODBCDATAREADER. Copies the reader's column names into M_DATA_TABLE and
    ''' resets W_ROW_COUNT to 0, which makes the first FETCH_TO_DATATABLE call do the initial Read.
    ''' </summary>
    Public Sub INIT_DATA_TABLE _
        (ByRef M_DATA_TABLE As DataTable, _
         ByRef W_COLUMN_COUNT As Int64, _
         ByRef W_ROW_COUNT As Int64, _
         Optional ByVal W_OUTPUT_ERR As Boolean = True)

        Dim W_DUPLICATE_CNT As Int32 = 0
        Dim W_COL_NO As Int64

        Try
            W_COLUMN_COUNT = M_READER.FieldCount

            W_ROW_COUNT = 0
            For W_COL_NO = 0 To W_COLUMN_COUNT - 1
                Try
                    M_DATA_TABLE.Columns.Add(M_READER.GetName(W_COL_NO))
                Catch e As Exception
                    ' DataTable column names must be unique, so a repeated name gets a suffix from
                    ' one counter shared by all duplicates: ID, NAME, ID, NAME become ID, NAME,
                    ' ID(1), NAME(2). If a suffixed name also collides, that exception goes to the
                    ' outer handler and the remaining columns are not added.
                    W_DUPLICATE_CNT += 1
                    M_DATA_TABLE.Columns.Add(M_READER.GetName(W_COL_NO) & "(" & W_DUPLICATE_CNT & ")")
                End Try
            Next
        Catch E As Exception
            If W_OUTPUT_ERR Then
                MsgBox(E.Message)
            End If
            WriteErrLog(E)
        End Try

    End Sub

    ''' <summary>
    ''' Called repeatedly while M_SELECT_FLG stays True, adding up to W_FETCH_COUNT rows per call.
    ''' M_ROW_COUNT counts rows read across calls; it is 0 only on the first call, which does the
    ''' first Read and records the column types once for this reader.
    ''' </summary>
    Public Function FETCH_TO_DATATABLE _
        (ByRef M_ROW_COUNT As Int64, _
         ByRef M_DATA_TABLE As DataTable, _
         ByRef M_SELECT_FLG As Boolean, _
         ByRef W_COLUMN_COUNT As Int64, _
         Optional ByVal W_FETCH_COUNT As Int64 = 10000000000, _
         Optional ByVal W_MIN_DISP_CNT As Int64 = 0, _
         Optional ByVal W_MAX_DISP_CNT As Int64 = 0, _
         Optional ByVal W_ERR_DISPLAY As Boolean = True, _
         Optional ByVal logName As String = Nothing) As Boolean

        '**************************************************
        '   処理内容  :フェッチしてデータテーブルに格納
        '   関数名    :FETCH_TO_DATATABLE
        '   機能概要  :SQLから１ローフェッチする
        '   返り値    :正常ならTrue,異常ならFalse
        '   返却値    :M_DATA_TABLE    (O) データテーブル
        '             :M_SELECT_FLG    (O) データ有無フラグ
        '   備考      :W_FETCH_COUNTの指定がある場合、格落ちするデータがある。
        '**************************************************

        Try

            W_COLUMN_COUNT = M_READER.FieldCount

            If M_ROW_COUNT = 0 Then
                M_SELECT_FLG = M_READER.Read
                SET_RESULT_TYPE(W_COLUMN_COUNT)
            End If

            Do While M_SELECT_FLG

                M_ROW_COUNT += 1

                '最小件数取得
                If M_ROW_COUNT >= W_MIN_DISP_CNT And M_ROW_COUNT <= W_MAX_DISP_CNT Or (W_MIN_DISP_CNT = 0 And W_MAX_DISP_CNT = 0) Then
                    ' And binds tighter than Or, so a row is kept when its 1-based number lies
                    ' between W_MIN_DISP_CNT and W_MAX_DISP_CNT, or when both are 0, which keeps
                    ' all rows. With 11 and 20 only rows 11 to 20 are added, but every row is
                    ' still read and counted.
                    M_DATA_TABLE.Rows.Add(GET_ROW_VALUES(W_COLUMN_COUNT, M_TYPE))
                End If

                '指定件数を描いた時点で一旦終了
                If M_ROW_COUNT Mod W_FETCH_COUNT = 0 Then
                    ' The call stops after a row number that is a multiple of W_FETCH_COUNT; with
                    ' 500, it stops after rows 500, 1000 and so on, and the ten-billion default
                    ' practically never stops. A W_FETCH_COUNT of 0 makes Mod throw, and the call
                    ' returns False.
                    M_SELECT_FLG = True
                    Exit Do
                End If

                M_SELECT_FLG = M_READER.Read

            Loop

            ' This Read serves both ways out of the loop. After a batch stop it moves past the row
            ' just added, so the next call starts on a fresh row. After the rows run out it finds
            ' nothing more, and the reader is closed.
            If M_READER.Read Then
                M_SELECT_FLG = True
            Else
                M_SELECT_FLG = False
                M_READER.Close()
            End If

            Return True

        Catch E As Exception
            ' Clearing the flag ends the caller's fetch loop on an error.
            M_SELECT_FLG = False
            If W_ERR_DISPLAY Then
                MsgBox(E.Message)
            End If
            WriteErrLog(E, , logName)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads one row per call into W_ROW. Once rows run out it returns False with W_ROW set to
    ''' Nothing, so a loop on the return value stops at the end of the data as well as on errors.
    ''' </summary>
    Public Function FETCH_TO_STRING _
            (ByRef W_ROW() As String, _
             ByRef M_ROW_COUNT As Int64, _
             ByRef M_SELECT_FLG As Boolean, _
             ByRef W_COLUMN_COUNT As Int64, _
             Optional ByVal W_FETCH_COUNT As Int64 = 10000000000) As Boolean

        '**************************************************
        '   処理内容  :フェッチして文字列で戻す
        '   関数名    :FETCH_TO_STRING
        '   機能概要  :SQLから１ローフェッチする
        '   返り値    :正常ならTrue,異常ならFalse
        '   返却値    :W_ROW           (O) (ArrayList*)フェッチデータ
        '             :M_ROW_COUNT     (O) ローカウント
        '             :M_SELECT_FLG    (O) データ有無フラグ
        '             :W_COLUMN_COUNT  (O) カラム数
        '             :W_FETCH_COUNT  (I) フェッチ行数
        '   備考      :W_FETCH_COUNTの指定がある場合、格落ちするデータがある。
        '**************************************************

        W_COLUMN_COUNT = M_READER.FieldCount

        ' FieldCount above runs outside this Try, so calling this with no open reader throws to
        ' the caller instead of returning False.
        Try

            M_SELECT_FLG = M_READER.Read

            ' Column types are worked out again on every call, unlike FETCH_TO_DATATABLE, which
            ' records them only on its first call.
            SET_RESULT_TYPE(W_COLUMN_COUNT)

            If M_SELECT_FLG Then
                W_ROW = GET_ROW_VALUES(W_COLUMN_COUNT, M_TYPE)
                M_ROW_COUNT += 1
                Return True
            Else
                W_ROW = Nothing
                Return False
            End If

        Catch E As Exception
            M_SELECT_FLG = False
            MsgBox(E.Message)
            WriteErrLog(E)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Converts the reader's current row to strings using the codes that SET_RESULT_TYPE stored in
    ''' M_TYPE for this same reader. NULL columns stay Nothing.
    ''' </summary>
    Private Function GET_ROW_VALUES(ByVal W_COLUMN_COUNT As Int32, ByRef W_TYPE() As Int16) As String()

        Dim W_VALUE(W_COLUMN_COUNT - 1) As String

        For W_COL_NO As Int32 = 0 To W_COLUMN_COUNT - 1

            W_VALUE(W_COL_NO) = Nothing

            ' This branch is left empty so a NULL keeps the Nothing set just above.
            If M_READER.IsDBNull(W_COL_NO) = True Then
            ElseIf W_TYPE(W_COL_NO) = 1 Then
                W_VALUE(W_COL_NO) = M_READER.GetString(W_COL_NO)
            ElseIf W_TYPE(W_COL_NO) = 2 Then
                ' Numbers pass through Double, so decimals with more significant digits than a
                ' Double holds come back rounded. The text uses the current culture's format.
                W_VALUE(W_COL_NO) = CDbl(M_READER.GetValue(W_COL_NO)).ToString
            ElseIf W_TYPE(W_COL_NO) = 3 Then
                ' DATE values are assembled field by field without zero padding, so month 7, day 3
                ' at 09:05:00 gives 7/3 9:5:0 after the year.
                W_VALUE(W_COL_NO) = M_READER.GetDateTime(W_COL_NO).Year & "/" & M_READER.GetDateTime(W_COL_NO).Month & _
                                    "/" & M_READER.GetDateTime(W_COL_NO).Day & " " & M_READER.GetDateTime(W_COL_NO).Hour & _
                                      ":" & M_READER.GetDateTime(W_COL_NO).Minute & ":" & M_READER.GetDateTime(W_COL_NO).Second
            ElseIf W_TYPE(W_COL_NO) = 4 Then
                ' Both timestamp kinds use DateTime.ToString, which follows the current culture's
                ' format.
                W_VALUE(W_COL_NO) = M_READER.GetDateTime(W_COL_NO).ToString
            ElseIf W_TYPE(W_COL_NO) = 6 Then
                W_VALUE(W_COL_NO) = M_READER.GetDateTime(W_COL_NO).ToString
            ElseIf W_TYPE(W_COL_NO) = 5 Then
                W_VALUE(W_COL_NO) = M_READER.GetDateTime(W_COL_NO).ToString
            ElseIf W_TYPE(W_COL_NO) = 8 Then
                ' Unsupported types yield a fixed label instead of the data. Code 12, for
                ' unrecognized types, falls through to the final Else.
                W_VALUE(W_COL_NO) = "BLOB:未対応"
            ElseIf W_TYPE(W_COL_NO) = 7 Then
                W_VALUE(W_COL_NO) = "RAW:未対応"
            ElseIf W_TYPE(W_COL_NO) = 9 Then
                W_VALUE(W_COL_NO) = "BFILE:未対応"
            ElseIf W_TYPE(W_COL_NO) = 10 Then
                W_VALUE(W_COL_NO) = "INTERVALDS:未対応"
            ElseIf W_TYPE(W_COL_NO) = 11 Then
                W_VALUE(W_COL_NO) = "INTERVALYM:未対応"
            Else
                W_VALUE(W_COL_NO) = "未対応"
            End If
        Next

        Return W_VALUE

    End Function

    ''' <summary>
    ''' Runs a non-query and returns the affected-row count in W_COUNT, or -1 on failure. Parameters
    ''' staged in M_PARAMETERS are not attached here.
    ''' </summary>
    Public Function EXEC_NONQUERY _
        (ByVal W_SQL As String, _
         ByRef W_COUNT As Int64, _
         Optional ByRef W_PARAMSTR() As String = Nothing, _
         Optional ByVal W_ERR_DISPLAY As Boolean = True, _
         Optional ByVal W_TIMEOUT_VALUE As Int32 = 0, _
         Optional ByVal logName As String = Nothing) As Boolean

        '**************************************************
        '   処理内容  :下記以外の INSERT、UPDATE、DELETE 文、および
        '              DDL 文など
        '   関数名    :EXEC_NONQUERY
        '   機能概要  :select以外のSQLを実行する
        '   返り値    :True:SQL終了。False:SQL異常終了
        '**************************************************

        Dim ORACMD As New OdbcCommand

        Try

            ORACMD.Connection = G_CONN
            ORACMD.CommandText = W_SQL
            ORACMD.CommandType = CommandType.Text

            If W_TIMEOUT_VALUE > 0 Then
                ORACMD.CommandTimeout = W_TIMEOUT_VALUE
            End If

            ORACMD.Transaction = G_TRAN

            WriteApLog("SQL実行開始：" & W_SQL.GetHashCode & ":" & W_SQL, , logName)

            Dim sw As System.Diagnostics.Stopwatch = _
                System.Diagnostics.Stopwatch.StartNew
            W_COUNT = ORACMD.ExecuteNonQuery()

            sw.Stop()
            WriteApLog("SQL実行終了：" & W_SQL.GetHashCode & ":" & sw.ElapsedMilliseconds, , logName)

            Return True

        Catch E As Exception
            If W_ERR_DISPLAY Then
                MsgBox(E.Message)
            End If
            WriteErrLog(E, , logName)
            W_COUNT = -1
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Calls W_SQL as a stored procedure with the staged parameters, then copies each parameter's
    ''' final value, inputs included, into W_PARAMSTR by index. W_PARAMSTR needs at least as many
    ''' slots as there are parameters; otherwise the copy fails after the procedure has already run,
    ''' and the call returns False.
    ''' </summary>
    Public Function EXEC_PROCEDURE _
        (ByVal W_SQL As String, _
         Optional ByRef W_PARAMSTR() As String = Nothing) As Boolean


        Dim ORACMD As New OdbcCommand
        Dim ii As Int32 = 0

        Try

            ORACMD.Connection = G_CONN
            ORACMD.CommandText = W_SQL
            ORACMD.CommandType = CommandType.StoredProcedure
            ORACMD.Transaction = G_TRAN

            If Not M_PARAMETERS Is Nothing Then
                For ii = 0 To M_PARAMETERS.Length - 1
                    Try
                        ORACMD.Parameters.Add(M_PARAMETERS(ii))
                    Catch e As Exception
                        WriteErrLog(e)
                        Throw
                    End Try
                Next
            End If

            WriteApLog("SQL実行開始：" & W_SQL.GetHashCode & ":" & W_SQL)

            Dim sw As System.Diagnostics.Stopwatch = _
                System.Diagnostics.Stopwatch.StartNew

            ORACMD.ExecuteNonQuery()

            sw.Stop()

            WriteApLog("SQL実行終了：" & W_SQL.GetHashCode & ":" & sw.ElapsedMilliseconds)

            ' Walking backwards lets RemoveAt shrink the collection without shifting the indexes
            ' still to be read. A NULL result arrives as DBNull, whose ToString is an empty
            ' string.
            For ii = ORACMD.Parameters.Count - 1 To 0 Step -1
                '*************
                'パラメータ出力設定
                '*************
                W_PARAMSTR(ii) = ORACMD.Parameters(ii).Value.ToString
                ORACMD.Parameters.RemoveAt(ii)
            Next

            ' A successful call consumes the staged parameters. A failure leaves them staged.
            M_PARAMETERS = Nothing

            Return True

        Catch E As Exception
            MsgBox(E.Message)
            WriteErrLog(E)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Checks every type code before touching M_PARAMETERS, so a rejected array returns False and
    ''' leaves any earlier staged parameters in place.
    ''' </summary>
    Public Function SET_BIND_VARIABLE(ByVal W_BIND() As CLS_CONST.S_BIND) As Boolean

        '**************************************************
        '   処理内容  :バインド変数のセット
        '   関数名    :SET_BIND_VARIABLE
        '   機能概要  :バインド変数をセット
        '   返り値    :Boolean True:セット終了 False:セット異常終了
        '   引数      :ByVal W_BIND() As CLS_CONST.S_BIND  ※スタブ用
        '**************************************************

        Dim w_type(W_BIND.Length) As DbType

        For ii As Int32 = 0 To W_BIND.Length - 1
            ' Codes 1 to 4 and 7 map to DbTypes and follow the numbering SET_RESULT_TYPE uses for
            ' text, number, date, timestamp and RAW. Code 13 leaves the slot at DbType's zero
            ' value, AnsiString. Code 12 and any other code reject the whole array.
            If W_BIND(ii).GET_TYPE = 1 Then
                w_type(ii) = DbType.String
            ElseIf W_BIND(ii).GET_TYPE = 2 Then
                w_type(ii) = DbType.Int64
            ElseIf W_BIND(ii).GET_TYPE = 3 Then
                w_type(ii) = DbType.Date
            ElseIf W_BIND(ii).GET_TYPE = 4 Then
                w_type(ii) = DbType.DateTime
            ElseIf W_BIND(ii).GET_TYPE = 13 Then
            ElseIf W_BIND(ii).GET_TYPE = 7 Then
                w_type(ii) = DbType.Binary
            ElseIf W_BIND(ii).GET_TYPE = 12 Then
                WriteApLog("予期せぬタイプ番号:" & W_BIND(ii).GET_TYPE)
                Return False
            Else
                WriteApLog("予期せぬタイプ番号:" & W_BIND(ii).GET_TYPE)
                Return False
            End If
        Next

        M_PARAMETERS = Nothing

        ' An empty W_BIND gives a zero-length array rather than Nothing. Later calls then attach
        ' no parameters, but they still clear the stage.
        ReDim M_PARAMETERS(W_BIND.Length - 1)

        For ii As Int32 = 0 To W_BIND.Length - 1
            M_PARAMETERS(ii) = New OdbcParameter With {.ParameterName = W_BIND(ii).GET_NAME, .DbType = w_type(ii)}
            ' Output parameters get no value. A direction outside the three tested here keeps
            ' OdbcParameter's default, Input, and no value is set.
            If W_BIND(ii).GET_INOUT = ParameterDirection.Input Then
                M_PARAMETERS(ii).Direction = ParameterDirection.Input
                M_PARAMETERS(ii).Value = W_BIND(ii).GET_VALUE
            ElseIf W_BIND(ii).GET_INOUT = ParameterDirection.Output Then
                M_PARAMETERS(ii).Direction = ParameterDirection.Output
            ElseIf W_BIND(ii).GET_INOUT = ParameterDirection.InputOutput Then
                M_PARAMETERS(ii).Direction = ParameterDirection.InputOutput
                M_PARAMETERS(ii).Value = W_BIND(ii).GET_VALUE
            End If

            ' Because the size is compared with Nothing, a size equal to its type's default value
            ' counts as unset and is not applied.
            If Not W_BIND(ii).GET_SIZE = Nothing Then
                M_PARAMETERS(ii).Size = W_BIND(ii).GET_SIZE
            End If
            WriteApLog("バインドしました。名前:" & W_BIND(ii).GET_NAME & " 型:" & W_BIND(ii).GET_TYPE & " サイズ:" & W_BIND(ii).GET_SIZE & " 値:" & W_BIND(ii).GET_VALUE & " IN/OUT:" & W_BIND(ii).GET_INOUT)
        Next

        Return True

    End Function


    ''' <summary>
    ''' Fills M_TYPE from the driver's type names, compared in upper case. Codes: 1 text, including
    ''' XMLTYPE; 2 numeric; 3 DATE; 4 TIMESTAMP; 5 TIMESTAMPTZ; 6 TIMESTAMPLTZ; 7 RAW; 8 BLOB; 9
    ''' BFILE; 10 and 11 intervals; 12 anything unrecognized, which is also logged. The ReDim
    ''' discards codes left from an earlier reader.
    ''' </summary>
    Private Sub SET_RESULT_TYPE(ByVal W_COLUMN_COUNT As Int32)

        '**************************************************
        '   処理内容  :SQLの結果の列を評価し、メソッド内で使用するための型を返す
        '   関数名    :SET_RESULT_TYPE
        '   機能概要  :SQLの結果の列を評価し、メソッド内で使用するための型を返す
        '   返り値    :なし
        '**************************************************

        ReDim M_TYPE(W_COLUMN_COUNT - 1)
        Dim W_dbTYPE(W_COLUMN_COUNT - 1) As String

        For W_COL_NO As Int32 = 0 To W_COLUMN_COUNT - 1

            W_dbTYPE(W_COL_NO) = M_READER.GetDataTypeName(W_COL_NO)

            If W_dbTYPE(W_COL_NO).ToUpper = "VARCHAR2" Or _
                W_dbTYPE(W_COL_NO).ToUpper = "CHAR" Or _
                W_dbTYPE(W_COL_NO).ToUpper = "NCHAR" Or _
                W_dbTYPE(W_COL_NO).ToUpper = "NVARCHAR2" Or _
                W_dbTYPE(W_COL_NO).ToUpper = "CLOB" Then
                M_TYPE(W_COL_NO) = 1

            ElseIf W_dbTYPE(W_COL_NO).ToUpper = "INT16" Or _
                W_dbTYPE(W_COL_NO).ToUpper = "INT32" Or _
                W_dbTYPE(W_COL_NO).ToUpper = "INT64" Or _
                W_dbTYPE(W_COL_NO).ToUpper = "DECIMAL" Or _
                W_dbTYPE(W_COL_NO).ToUpper = "SINGLE" Or _
                W_dbTYPE(W_COL_NO).ToUpper = "DOUBLE" Or _
                W_dbTYPE(W_COL_NO).ToUpper = "NUMBER" Or _
                W_dbTYPE(W_COL_NO).ToUpper = "DOUBLE PRECISION" Then
                M_TYPE(W_COL_NO) = 2

            ElseIf W_dbTYPE(W_COL_NO).ToUpper = "DATE" Then
                M_TYPE(W_COL_NO) = 3

            ElseIf W_dbTYPE(W_COL_NO).ToUpper = "TIMESTAMP" Then
                M_TYPE(W_COL_NO) = 4

            ElseIf W_dbTYPE(W_COL_NO).ToUpper = "BLOB" Then
                M_TYPE(W_COL_NO) = 8

            ElseIf W_dbTYPE(W_COL_NO).ToUpper = "RAW" Then
                M_TYPE(W_COL_NO) = 7

            ElseIf W_dbTYPE(W_COL_NO).ToUpper = "BFILE" Then
                M_TYPE(W_COL_NO) = 9

            ElseIf W_dbTYPE(W_COL_NO).ToUpper = "TIMESTAMPLTZ" Then
                M_TYPE(W_COL_NO) = 6

            ElseIf W_dbTYPE(W_COL_NO).ToUpper = "TIMESTAMPTZ" Then
                M_TYPE(W_COL_NO) = 5

            ElseIf W_dbTYPE(W_COL_NO).ToUpper = "INTERVALDS" Then
                M_TYPE(W_COL_NO) = 10

            ElseIf W_dbTYPE(W_COL_NO).ToUpper = "INTERVALYM" Then
                M_TYPE(W_COL_NO) = 11

            ElseIf W_dbTYPE(W_COL_NO).ToUpper = "XMLTYPE" Then
                M_TYPE(W_COL_NO) = 1

            Else
                WriteApLog("予期せぬ型がSELECTされました。 列:" & M_READER.GetName(W_COL_NO) & " 型:" & W_dbTYPE(W_COL_NO))
                M_TYPE(W_COL_NO) = 12
            End If

        Next

    End Sub


    ''' <summary>
    ''' If BeginTransaction is refused while the connection is open, the current G_TRAN is rolled
    ''' back and a new transaction started. An exception thrown by that retry is not caught by the
    ''' sibling handler below and reaches the caller. A closed connection goes straight to the
    ''' general handler.
    ''' </summary>
    Public Function SET_BEGINTRAN() As Boolean

        '**************************************************
        '   処理内容  :BEGIN TRAN
        '   関数名    :SET_BEGINTRAN
        '   機能概要  :BEGIN TRAN
        '   返り値    :True:正常 False:異常
        '   引数      :なし
        '**************************************************

        Try
            G_TRAN = G_CONN.BeginTransaction
            Return True
        Catch e As System.InvalidOperationException When G_CONN.State = ConnectionState.Open
            ' The rollback result is ignored. If it fails it shows its own message, and the retry
            ' still runs.
            EXEC_ROLLBACK()
            G_TRAN = G_CONN.BeginTransaction
            Return True
        Catch E As Exception
            MsgBox(E.Message)
            WriteErrLog(E)
            Return False
        End Try

    End Function

    Public Function EXEC_COMMIT() As Boolean

        '**************************************************
        '   処理内容  :EXEC COMMIT
        '   関数名    :EXEC_COMMIT
        '   機能概要  :EXEC COMMIT
        '   返り値    :True:正常 False:異常
        '   引数      :なし
        '**************************************************

        Try
            ' With no transaction begun, G_TRAN is Nothing; the resulting exception leads to a
            ' message box and a False return.
            G_TRAN.Commit()
            Return True
        Catch E As Exception
            MsgBox(E.Message)
            WriteErrLog(E)
            Return False
        End Try

    End Function

    Public Function EXEC_ROLLBACK() As Boolean

        '**************************************************
        '   処理内容  :EXEC ROLLBACK
        '   関数名    :EXEC_ROLLBACK
        '   機能概要  :ROLLBACK
        '   返り値    :True:正常 False:異常
        '   引数      :なし
        '**************************************************

        Try
            ' As with commit, a Nothing G_TRAN ends in a message box and a False return.
            G_TRAN.Rollback()
            Return True
        Catch E As Exception
            MsgBox(E.Message)
            WriteErrLog(E)
            Return False
        End Try

    End Function

End Class
