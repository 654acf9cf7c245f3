Imports System.Data.SqlClient
''' <summary>
''' Backs up one database to a file in a given folder and creates the folder first if needed. It
''' returns True on success. On failure it shows a message box, writes a trace log and returns
''' False.
''' </summary>
Public Class ClsDBBackUp
    ''' <summary>
    ''' データベースのバックアップを行う
    ''' </summary>
    ''' <param name="DBName">バックアップ元データベース名称</param>
    ''' <param name="strBackUpPath">バックアップフォルダパス</param>
    ''' <param name="strBackUpFile">バックアップファイル</param>
    ''' <returns>処理結果　True 成功 False 失敗</returns>
    ''' <remarks></remarks>
    Public Function DB_BKUP(ByVal DBName As String, ByVal strBackUpPath As String, ByVal strBackUpFile As String) As Boolean
        Dim SqlCn As New SqlConnection
        Dim SqlCmd As New SqlCommand
        Dim sqlDR As SqlDataReader = Nothing

        Dim strSQL As String
        Dim RtnBl As Boolean = True
        Dim objDB As New ClsDB
        Dim BkFileName As String = ""
        ' INIT overwrites any backup sets already in the file. It is switched to NOINIT when the
        ' file already exists, so the new set is appended to it.
        Dim strINIT As String = "INIT"

        'データフォルダの存在チェック
        '存在しなければ作成する
        Try
            ' The connection always targets (local), so this folder is on the same machine that
            ' the server writes the backup to.
            If System.IO.Directory.Exists(strBackUpPath) = False Then
                System.IO.Directory.CreateDirectory(strBackUpPath)
            End If
            BkFileName = System.IO.Path.Combine(strBackUpPath, strBackUpFile)
            If System.IO.File.Exists(BkFileName) = True Then
                strINIT = "NOINIT"
            End If


        Catch ex As Exception
            MessageBox.Show(ex.Message & "DB_BKUP:フォルダ作成", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ClsLog.WriteTraceLog("バックアップフォルダ作成中にエラーが発生しました。ClsDBBackUP DB_BKUP:フォルダ作成", ex)
            RtnBl = False
            Return RtnBl
        End Try


        Try
            If SqlCn.State = ConnectionState.Closed Then
                SqlCn.ConnectionString = objDB.GetServerConnection(DBName)
                SqlCn.Open()
            End If
            strSQL = ""
            ' Database names cannot be SQL parameters, so each ] is doubled to keep the name
            ' inside the brackets; for example, a]b becomes [a]]b]. The file path and the set name
            ' are passed as parameters instead.
            strSQL = strSQL & "USE [" & Replace(DBName, "]", "]]") & "];"
            strSQL = strSQL & "BACKUP DATABASE [" & Replace(objDB.GetDBName, "]", "]]") & "] "
            strSQL = strSQL & "TO  DISK = @BkFileName "
            strSQL = strSQL & "WITH NOFORMAT, " & strINIT & ",  "
            strSQL = strSQL & "Name = @BkName, "
            strSQL = strSQL & "SKIP, NOREWIND, NOUNLOAD,  "
            strSQL = strSQL & "STATS = 10;"
            With SqlCmd
                .Connection = SqlCn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Parameters.AddWithValue("@BkFileName", BkFileName)
                ' The backup set name is DBName with a leading space.
                .Parameters.AddWithValue("@BkName", " " & DBName)
                .CommandTimeout = 600
                .ExecuteNonQuery()
            End With


            ' Returning here still runs Finally, so the command and connection are released on
            ' success as well.
            Return RtnBl

        Catch ex As Exception

            MessageBox.Show(ex.Message & "DB_BKUP:バックアップ", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            RtnBl = False
            ClsLog.WriteTraceLog("バックアップ中にエラーが発生しました。ClsDBBackUP　DB_BKUP:バックアップ", ex)
        Finally
            'データリーダーがOpen状態であればCloseする
            If sqlDR IsNot Nothing Then
                sqlDR.Close()
            End If
            SqlCmd.Dispose()
            If SqlCn.State <> ConnectionState.Closed Then
                SqlCn.Close()
            End If
            SqlCn.Dispose()
        End Try
        ' This line is reached only after the Catch block, so it returns False.
        Return RtnBl
    End Function
End Class
