''' <summary>
''' Holds one table's outcome: the expected count, the changed count, 成功 or 失敗 (失敗 by default), the
''' log path, the table name and a label.
''' </summary>
Public Class ClsKekka

    Public Property TaisyoCnt As Integer = 0
    Public Property KekkaCnt As Integer = 0
    Public Property strKekka As String = "失敗"
    Public Property LogExists As String = ""
    Public Property TableName As String = ""
    Public Property WhereZyoken As String = ""
    Sub New()
        TaisyoCnt = 0
        KekkaCnt = 0
        strKekka = "失敗"
        LogExists = ""
        WhereZyoken = ""
    End Sub
End Class
