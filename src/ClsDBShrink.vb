Imports System.Data.SqlClient
''' <summary>
''' Runs maintenance statements through SqlExecute; Ver6LogClear uses it to shrink the Sp_dbv60sql
''' files.
''' </summary>
Public Class ClsDBShrink

    Private SqlCn As New SqlConnection
    Private SqlCmd As New SqlCommand
    Private sqlDR As SqlDataReader = Nothing
    Private objDB As New ClsDB


    ''' <summary>
    ''' SQL文を実行する
    ''' </summary>
    ''' <remarks></remarks>
    Private Function SqlExecute(ByVal pSqlStr As String, Optional ByVal pDbName As String = "") As ClsKekka
        ' Opens a connection to pDbName, or to the default database when pDbName is empty, and
        ' runs the text with a 600-second timeout. Errors are shown in a message box and never
        ' thrown; the outcome is reported in strKekka as 成功 or 失敗.
        Dim objKekka As New ClsKekka

        Try
            If SqlCn.State = ConnectionState.Closed Then

                If pDbName = "" Then
                    SqlCn.ConnectionString = objDB.GetServerConnection()
                Else
                    SqlCn.ConnectionString = objDB.GetServerConnection(pDbName)
                End If
                SqlCn.Open()

            End If

            With SqlCmd
                .Connection = SqlCn
                .CommandType = CommandType.Text
                .CommandText = pSqlStr
                .CommandTimeout = 600
                ' ExecuteNonQuery returns -1 for statements such as BACKUP, ALTER and DBCC, so the
                ' count here carries no row information for them.
                objKekka.KekkaCnt = .ExecuteNonQuery
            End With
            objKekka.strKekka = "成功"
        Catch ex As Exception
            MessageBox.Show(ex.Message & "SqlExecute", "SqlExecute処理エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            objKekka.strKekka = "失敗"

        Finally
            If sqlDR IsNot Nothing Then
                sqlDR.Close()
            End If
            If SqlCmd IsNot Nothing Then
                SqlCmd.Dispose()
            End If
            If SqlCn.State <> ConnectionState.Closed Then
                SqlCn.Close()
            End If
            SqlCn.Dispose()
        End Try

        Return objKekka

    End Function


    ''' <summary>
    ''' sp_dbv60sql.mdfのログファイル圧縮
    ''' </summary>
    ''' <remarks>（Sp_dbv60sql,Sp_dbv60sql_log)</remarks>
    Public Sub Ver6LogClear()
        ' The step order matters. A full backup to NUL comes first, because a log backup needs an
        ' earlier full backup. The log backup then truncates the log, and the switch to SIMPLE
        ' stops log growth. Next the data file is shrunk toward 10 MB and the log toward 1 MB, and
        ' finally FULL is restored. Writing to NUL discards the data, so no restorable copy is
        ' kept. SqlExecute results are ignored, so a failed step does not stop the later ones.
        Dim objShrink As New ClsDBShrink
        Dim SQlSTr As String = ""
        SQlSTr = ""
        SQlSTr = SQlSTr & "BACKUP DATABASE Sp_dbv60sql "
        SQlSTr = SQlSTr & "TO  DISK = N'NUL' "
        SQlSTr = SQlSTr & "WITH NOFORMAT, INIT,  NAME = N'データバックアップ ダミー', "
        SQlSTr = SQlSTr & "SKIP, NOREWIND, NOUNLOAD,  STATS = 10"
        objShrink.SqlExecute(SQlSTr, "Sp_dbv60sql")
        SQlSTr = ""
        SQlSTr = SQlSTr & "BACKUP LOG Sp_dbv60sql "
        SQlSTr = SQlSTr & "TO  DISK = N'NUL'"
        SQlSTr = SQlSTr & "WITH NOFORMAT, INIT,  NAME = N'ログ　バックアップ ダミー', "
        SQlSTr = SQlSTr & "SKIP, NOREWIND, NOUNLOAD,  STATS = 10"
        objShrink.SqlExecute(SQlSTr, "Sp_dbv60sql")
        SQlSTr = ""
        SQlSTr = SQlSTr & "ALTER DATABASE [Sp_dbv60sql] Set RECOVERY simple"
        ' The recovery model is changed while connected to master rather than to the target
        ' database.
        objShrink.SqlExecute(SQlSTr, "master")
        SQlSTr = ""
        SQlSTr = SQlSTr & "DBCC SHRINKFILE (N'Sp_dbv60sql_Data' , 10)"
        objShrink.SqlExecute(SQlSTr, "Sp_dbv60sql")
        SQlSTr = ""
        SQlSTr = SQlSTr & "DBCC SHRINKFILE (N'Sp_dbv60sql_log' , 1)"
        objShrink.SqlExecute(SQlSTr, "Sp_dbv60sql")
        SQlSTr = ""
        ' After returning to FULL, log backups again need a new full backup first.
        SQlSTr = SQlSTr & "ALTER DATABASE [Sp_dbv60sql] SET RECOVERY full"
        objShrink.SqlExecute(SQlSTr, "master")


    End Sub

End Class
