Namespace Global.CLS_FILE

    ''' <summary>
    ''' The log of CLS_ODBC. Each call appends one time-stamped line to a UTF-8 text file.
    ''' </summary>
    Public Module CLS_FILE

        '**********************************************************************************
        '   機能名    :ログ出力
        '   定義名    :モジュール
        '   機能概要  :ログファイルへ１行ずつ出力する。
        '**********************************************************************************

        Private ReadOnly M_LOCK As New Object

        Public Sub WriteApLog(ByVal W_MESSAGE As String, Optional ByVal W_LOG_DIR As String = Nothing, _
                              Optional ByVal logName As String = Nothing)

            '**************************************************
            '   処理内容  :APログ出力
            '   関数名    :WriteApLog
            '   機能概要  :メッセージを時刻付きの１行でログファイルに追記する
            '   返り値    :なし
            '   引数      :W_MESSAGE   (I) メッセージ
            '             :W_LOG_DIR   (I) ログフォルダ 省略時はプログラムと同じ場所のlog
            '             :logName     (I) ログファイル名 省略時はCLS_ODBC.log
            '**************************************************
            If W_LOG_DIR Is Nothing Then
                W_LOG_DIR = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "log")
            End If
            If logName Is Nothing Then
                logName = "CLS_ODBC.log"
            End If
            IO.Directory.CreateDirectory(W_LOG_DIR)
            ' Line breaks in the message, such as those of a stack trace, are folded so that a
            ' call stays one line. Instances on other threads wait for the file in turn.
            SyncLock M_LOCK
                IO.File.AppendAllText(IO.Path.Combine(W_LOG_DIR, logName), _
                                      Format(Now, "yyyy/MM/dd HH:mm:ss.fff") & " " & _
                                      Replace(Replace(W_MESSAGE, vbCr, ""), vbLf, " ") & vbLf)
            End SyncLock

        End Sub

        Public Sub WriteErrLog(ByVal W_EXCEPTION As Exception, Optional ByVal W_LOG_DIR As String = Nothing, _
                               Optional ByVal logName As String = Nothing)

            '**************************************************
            '   処理内容  :エラーログ出力
            '   関数名    :WriteErrLog
            '   機能概要  :例外のメッセージとスタックトレースをログファイルに追記する
            '   返り値    :なし
            '**************************************************
            WriteApLog(W_EXCEPTION.Message & " " & W_EXCEPTION.StackTrace, W_LOG_DIR, logName)

        End Sub

    End Module

End Namespace
