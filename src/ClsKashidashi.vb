Imports System
Imports System.Data.SqlClient

Public Class ClsKashidashi

    ''' <summary>
    ''' The connection, command and reader are instance fields shared by every step of
    ''' KashidashiUpDate, and the Finally block closes and disposes them at the end of each call.
    ''' </summary>
    Dim SqlCn As System.Data.SqlClient.SqlConnection = New System.Data.SqlClient.SqlConnection
    Dim SqlCmd As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand
    Dim sqlDR As System.Data.SqlClient.SqlDataReader = Nothing

    Dim objDB As ClsDB
    Sub New()
        ' objDB supplies the connection string when the connection is opened inside
        ' KashidashiUpDate.
        objDB = New ClsDB
    End Sub

    ''' <summary>
    ''' 貸出テーブルの卒業生条件のデータを削除する。
    ''' </summary>
    Public Function KashidashiUpDate(pWhereStr As String) As ClsKekka
        ' The method counts the rows that match pWhereStr, deletes them, and compares the two
        ' counts. pWhereStr is appended after "where" in both statements, so it must be a complete
        ' T-SQL condition.
        Dim Sql As String = ""
        Dim UpSql As String = ""
        Dim objKekka As ClsKekka
        objKekka = New ClsKekka
        objKekka.TableName = "Ｔ＿貸出"
        objKekka.WhereZyoken = pWhereStr

        Try
            ' The connection string is set only when the connection is closed.
            If SqlCn.State = ConnectionState.Closed Then
                SqlCn.ConnectionString = objDB.GetServerConnection("")
                SqlCn.Open()
            End If

            Sql = ""
            ' count(生徒番号) skips NULLs while DELETE removes every matching row. NULL 生徒番号 rows that
            ' match therefore make the result 失敗.
            Sql = Sql & "SELECT count(生徒番号) as KASHICNT "
            Sql = Sql & "from Ｔ＿貸出 where " & pWhereStr

            With SqlCmd
                .Connection = SqlCn
                .CommandType = CommandType.Text
                .CommandText = Sql
                .CommandTimeout = 600
                sqlDR = .ExecuteReader()
            End With

            '対象件数取得
            If sqlDR.Read Then
                ' A COUNT query returns a single row, so Read succeeds and TaisyoCnt is set even
                ' when the count is zero.
                objKekka.TaisyoCnt = CInt(sqlDR("KASHICNT"))
            End If

            ' The reader is closed here because the same command and connection run the DELETE
            ' next.
            sqlDR.Close()

            ' When no rows match, the result is 成功 and no DELETE runs.
            If objKekka.TaisyoCnt = 0 Then
                objKekka.strKekka = "成功"
                Return objKekka
            End If

            UpSql = ""

            ' FROM is optional in a T-SQL DELETE, so this form removes rows from Ｔ＿貸出.
            UpSql = UpSql & "DELETE Ｔ＿貸出 "
            UpSql = UpSql & "where " & pWhereStr

            '更新クエリー実行
            With SqlCmd
                .Connection = SqlCn
                .CommandType = CommandType.Text
                .CommandText = UpSql
                .CommandTimeout = 600
                ' ExecuteNonQuery returns the number of rows deleted. If TaisyoCnt is 5 and 5 rows
                ' are removed, the result is 成功. If 6 rows are removed, it is 失敗.
                objKekka.KekkaCnt = .ExecuteNonQuery()
            End With

            '結果確認
            If objKekka.TaisyoCnt = objKekka.KekkaCnt Then
                objKekka.strKekka = "成功"
            Else
                objKekka.strKekka = "失敗"
            End If
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message & "KashidashiUpDate", "貸出テーブル更新処理エラー", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            ' Any exception shows a message box, marks the result 失敗 and records whether the trace
            ' log was written.
            objKekka.strKekka = "失敗"
            objKekka.LogExists = ClsLog.WriteTraceLog("貸出テーブル更新処理中にエラーが発生しました。", ex)
        Finally
            If Not sqlDR Is Nothing Then
                sqlDR.Close()
            End If
            If Not SqlCmd Is Nothing Then
                SqlCmd.Dispose()
            End If
            If Not SqlCn.State = ConnectionState.Closed Then
                SqlCn.Close()
            End If
            ' Finally also runs on the early return for a zero count, so the connection is
            ' released on that path too.
            SqlCn.Dispose()
        End Try
        Return objKekka
    End Function
End Class
