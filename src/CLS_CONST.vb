''' <summary>
''' Constants of CLS_ODBC: the middleware names of the log lines and the bind variable of
''' SET_BIND_VARIABLE. Callers fill the fields.
''' </summary>
Public Module CLS_CONST

    '**********************************************************************************
    '   機能名    :定数定義
    '   定義名    :モジュール
    '   機能概要  :ODBCクラスで使用する定数と構造体を定義する。
    '**********************************************************************************

    ''' <summary>
    ''' GET_TYPE is the type code of SET_BIND_VARIABLE. A GET_SIZE of 0 counts as not set.
    ''' </summary>
    Public Structure S_BIND
        Public GET_NAME As String
        Public GET_TYPE As Int16
        Public GET_VALUE As Object
        Public GET_SIZE As Int32
        Public GET_INOUT As ParameterDirection
    End Structure

    Public Function GetMiddlewareName(ByVal W_MIDDLEWARE_NO As Int16) As String

        '**************************************************
        '   処理内容  :ミドルウエア名を返す
        '   関数名    :GetMiddlewareName
        '   機能概要  :ミドルウエア番号に対応する名前を返す
        '   返り値    :ミドルウエア名
        '   引数      :W_MIDDLEWARE_NO (I) ミドルウエア番号 2:ODBC
        '**************************************************
        If W_MIDDLEWARE_NO = 2 Then
            Return "ODBC"
        End If
        Return Nothing

    End Function

End Module
