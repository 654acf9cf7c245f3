Imports System.Data.SqlClient
''' <summary>
''' Deletes rows from Ｔ＿貸出 in 未返却図書60sql that match a caller-supplied condition, counting them
''' before the delete.
''' </summary>
Public Class ClsKanendoKashidashi
    Private SqlCn As New SqlConnection
    Private SqlCmd As New SqlCommand
    Private sqlDR As SqlDataReader = Nothing
    Private objDB As New ClsDB
    ''' <summary>
    ''' 未返却図書Ｔ＿貸出更新処理
    ''' </summary>
    ''' <param name="pWhereStr">Where条件</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function NendoKashidashiUpDate(ByVal pWhereStr As String) As ClsKekka
        Dim strSql As String = ""
        Dim strDelete As String = ""
        Dim objKekka As New ClsKekka

        objKekka.TableName = "(未返却図書)Ｔ＿貸出"
        objKekka.WhereZyoken = pWhereStr

        Try
            If SqlCn.State = ConnectionState.Closed Then
                ' This class always uses 未返却図書60sql, whatever ClsDB's default is.
                SqlCn.ConnectionString = objDB.GetServerConnection("未返却図書60sql")
                SqlCn.Open()
            End If

            strSql = ""
            ' count(生徒番号) skips rows whose 生徒番号 is NULL. Such rows are still deleted, which makes
            ' the two counts differ and the result 失敗.
            strSql = strSql & "SELECT count(生徒番号) as KASHICNT "

            strSql = strSql & "from Ｔ＿貸出 " & _
                              "where " & pWhereStr

            With SqlCmd
                .Connection = SqlCn
                .CommandType = CommandType.Text
                .CommandText = strSql
                .CommandTimeout = 600
                sqlDR = .ExecuteReader
            End With

            If sqlDR.Read = True Then
                objKekka.TaisyoCnt = CInt(sqlDR("KASHICNT"))
            End If
            ' The reader must be closed before the same connection can run the DELETE.
            sqlDR.Close()

            ' When nothing matches, the method returns 成功 without deleting anything, and Finally
            ' still runs.
            If objKekka.TaisyoCnt = 0 Then
                objKekka.strKekka = "成功"
                Return objKekka
            End If

            strDelete = ""
            strDelete = strDelete & "DELETE Ｔ＿貸出 "

            strDelete = strDelete & "where " & pWhereStr
            With SqlCmd
                .Connection = SqlCn
                .CommandType = CommandType.Text
                .CommandText = strDelete
                .CommandTimeout = 600
                objKekka.KekkaCnt = .ExecuteNonQuery
            End With
            ' Example: 5 rows counted and 5 deleted gives 成功. If the rows change between the two
            ' statements, for example 5 counted but 4 deleted, the result is 失敗; no transaction
            ' spans both statements.
            If objKekka.TaisyoCnt = objKekka.KekkaCnt Then
                objKekka.strKekka = "成功"
            Else
                objKekka.strKekka = "失敗"
            End If
        Catch ex As Exception

            MessageBox.Show(ex.Message & "NendoKashidashiUpDate", "過年度貸出テーブル更新処理エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            objKekka.strKekka = "失敗"
            ' LogExists stores whatever WriteTraceLog returns.
            objKekka.LogExists = ClsLog.WriteTraceLog("過年度貸出テーブル更新処理中にエラーが発生しました。", ex)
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
End Class
