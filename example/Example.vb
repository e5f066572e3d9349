''' <summary>
''' Runs CLS_ODBC once: connects, reads a SELECT into a DataTable and prints its column names and
''' rows, tab-separated. Arguments: user, password, DSN, SELECT. Exits 1 when a call fails.
''' </summary>
Module Example

    Function Main(ByVal args() As String) As Integer

        Dim db As New CLS_ODBC.CLS_ODBC
        Dim dt As New DataTable, colCnt As Int64, rowCnt As Int64, selectFlg As Boolean

        If Not db.DB_CONNECT(args(0), args(1), args(2)) OrElse Not db.SET_ODBCDATAREADER(args(3)) Then
            Return 1
        End If
        db.INIT_DATA_TABLE(dt, colCnt, rowCnt)
        If Not db.FETCH_TO_DATATABLE(rowCnt, dt, selectFlg, colCnt) Then
            Return 1
        End If

        Console.WriteLine(String.Join(vbTab, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        For Each row As DataRow In dt.Rows
            Console.WriteLine(String.Join(vbTab, row.ItemArray))
        Next
        db.DB_CLOSE()
        Return 0

    End Function

End Module
