''' <summary>
''' Builds SQL Server connection strings for a server instance on the local machine.
''' GetServerConnection first picks the database through SetDB, where an empty name means
''' DefaultDBName. It then sets the server to "(local)\" plus InstanceName and formats the string
''' from the fields. SetInstance and SetPassWord only affect strings built after they are called.
''' DBName keeps the last chosen name, so GetDBName reports the database used by the most recent
''' GetServerConnection call.
''' </summary>
Public Class ClsDB

    'DBのログインID (App.config)
    Private UserID As String = ConfigurationManager.AppSettings("UserID")
    'DBのログインパスワード (App.config)
    Private Password As String = ConfigurationManager.AppSettings("Password")

    '利用するデータベース名称　この処理では時点情報を使用しないため不使用
    Private DBName As String = "Sp_dbv60sql"
    '過年度貸出　が未返却図書扱いVer.6
    Private KanendoDBName As String = "未返却図書60sql"
    ''' <summary>
    ''' Fallback used by SetDB when the caller passes an empty name.
    ''' </summary>
    Private DefaultDBName As String = "Sp_dbv60sql"

    'DBのインスタンス名称
    Private InstanceName As String = "SCHOOLPRO"

    'サーバー名
    Private ServerName As String = ""

    ''' <summary>
    ''' ClsDBサーバー接続文字列取得
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>文字列のサーバー接続文字列取得処理</remarks>
    Private Function GetConnection(ByVal _ServerName As String, _
                                   ByVal _DBName As String, _
                                   ByVal _UserID As String, _
                                   ByVal _Password As String) As String
        ' Connect Timeout=600 lets Open wait up to 600 seconds before it fails.
        Return "Data Source = " & _ServerName & ";" & _
               "Initial Catalog = " & _DBName & ";" & _
               "User ID = " & _UserID & ";" & _
               "Password = " & Password & ";" & _
               "Connect Timeout=600;"
    End Function
    ''' <summary>
    ''' ClsDBサーバー接続文字列取得
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>文字列のサーバー接続文字列取得処理</remarks>
    Public Function GetServerConnection(Optional ByVal _DBName As String = "") As String
        ' SetDB runs before the string is built, so DBName reflects this call: "" gives
        ' Sp_dbv60sql, while "master" gives master.
        SetDB(_DBName)
        ' The server is always the local machine, and the ServerName field is overwritten on every
        ' call.
        ServerName = "(local)" & "\" & InstanceName
        Password = Getpass()
        Return GetConnection(ServerName, DBName, UserID, Password)
    End Function

    ''' <summary>
    ''' ClsDBサーバーインスタンス名称設定
    ''' </summary>
    ''' <remarks>ServerInstance名称設定</remarks>
    Public Sub SetInstance(ByVal str As String)
        InstanceName = str

    End Sub
    Public Sub SetPassWord(ByVal str As String)
        Password = str
    End Sub

    Private Function Getpass() As String
        Return Password

    End Function
    Private Sub SetDB(ByVal str As String)
        If str <> "" Then
            DBName = str
        Else
            DBName = DefaultDBName
        End If

    End Sub

    ''' <summary>
    ''' Returns the name chosen by the latest GetServerConnection call, or the initial value if that
    ''' method has not yet been called.
    ''' </summary>
    Public Function GetDBName() As String
        Return DBName
    End Function
    Public Function GetKanendoDBName() As String
        Return KanendoDBName
    End Function
    Public Function GetDefaultDBName() As String
        Return DefaultDBName
    End Function

End Class
