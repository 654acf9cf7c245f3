''' <summary>
''' Adds AddValue to 生徒番号 in Ｔ＿メッセージ for the rows whose 生徒番号 is above 7 and reports the outcome as a
''' single ClsKekka. It first counts those rows; a count of zero returns 成功 without running the
''' update. Otherwise the UPDATE runs with the same condition, for example turning 8 into 1008 when
''' AddValue is 1000 while leaving 7 untouched. The result is 成功 only when the number of rows
''' changed equals the earlier count. The connection, command and reader are instance fields, and
''' Finally closes and disposes them after the early return as well.
''' </summary>
Public Class ClsMessege

    Dim SqlCn As System.Data.SqlClient.SqlConnection = New System.Data.SqlClient.SqlConnection
    Dim SqlCmd As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand
    Dim sqlDR As System.Data.SqlClient.SqlDataReader = Nothing

    Dim objDB As ClsDB
    Sub New()
        objDB = New ClsDB
    End Sub

    ''' <summary>
    ''' Ｔ＿メッセージテーブルの生徒番号を加算値を加算する。
    ''' </summary>
    Public Function MessegeUpDate(AddValue As Long) As ClsKekka
        Dim Sql As String = ""
        Dim UpSql As String = ""
        Dim objKekka As ClsKekka
        objKekka = New ClsKekka
        objKekka.TableName = "Ｔ＿メッセージ"
        Try

            ' The connection is opened on each call and closed again in Finally.
            If SqlCn.State = ConnectionState.Closed Then
                SqlCn.ConnectionString = objDB.GetServerConnection("")
                SqlCn.Open()
            End If

            Sql = ""
            Sql = Sql & "SELECT count(生徒番号) as MSGCNT "
            Sql = Sql & "from Ｔ＿メッセージ "
            Sql = Sql & "where 生徒番号 > 7"

            With SqlCmd
                .Connection = SqlCn
                .CommandType = CommandType.Text
                .CommandText = Sql
                .CommandTimeout = 600
                sqlDR = .ExecuteReader()
            End With

            '対象件数取得
            If sqlDR.Read Then
                objKekka.TaisyoCnt = CInt(sqlDR("MSGCNT"))
            End If

            sqlDR.Close()

            If objKekka.TaisyoCnt = 0 Then
                objKekka.strKekka = "成功"
                Return objKekka
            End If

            UpSql = ""
            UpSql = UpSql & "UPDATE Ｔ＿メッセージ "
            UpSql = UpSql & "SET  "
            UpSql = UpSql & "生徒番号 = ( 生徒番号　" & "+ " & AddValue & ")"
            UpSql = UpSql & "where 生徒番号 > 7"

            '更新クエリー実行
            With SqlCmd
                .Connection = SqlCn
                .CommandType = CommandType.Text
                .CommandText = UpSql
                .CommandTimeout = 600
                objKekka.KekkaCnt = .ExecuteNonQuery()
            End With

            '結果確認
            If objKekka.TaisyoCnt = objKekka.KekkaCnt Then
                objKekka.strKekka = "成功"
            Else
                objKekka.strKekka = "失敗"
            End If

        Catch ex As Exception
            ' Any error returns 失敗 together with the log path.
            System.Windows.Forms.MessageBox.Show(ex.Message & "MessegeUpDate", "メッセージテーブル更新処理エラー", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            objKekka.strKekka = "失敗"
            objKekka.LogExists = ClsLog.WriteTraceLog("メッセージテーブル更新処理中にエラーが発生しました。", ex)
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
            SqlCn.Dispose()
        End Try
        Return objKekka
    End Function
End Class
