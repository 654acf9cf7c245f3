' Adds a fixed amount to the student number of every row in the student table and reports the
' counts and the outcome in a ClsKekka. It first counts the student numbers and returns success
' without updating when the count is zero. Otherwise one UPDATE covers all rows, and the outcome
' is success only when the affected row count equals the first count. On every path, including the
' early return, Finally closes the reader, disposes the command and disposes the connection.
Imports System
Imports System.Data.SqlClient

Public Class ClsSeito

    Private SqlCn As New SqlConnection
    Private SqlCmd As New SqlCommand

    Private sqlDR As SqlDataReader = Nothing
    Private objDB As New ClsDB

    Public Function SeitoUpDate(ByVal AddValue As Long) As ClsKekka

        Dim strSQL As String = ""
        Dim strData As String = ""
        Dim objKekkaInfo As New ClsKekka

        objKekkaInfo.TableName = "Ｔ＿生徒"

        Try
            If (SqlCn.State = ConnectionState.Closed) Then
                SqlCn.ConnectionString = objDB.GetServerConnection("")
                SqlCn.Open()
            End If

            'SqlClientの準備
            strSQL = ""
            ' count(生徒番号) skips NULL numbers, while the UPDATE affects every row. A row with a
            ' NULL number therefore makes KekkaCnt exceed TaisyoCnt, and the outcome is 失敗.
            strSQL = strSQL & "SELECT count(生徒番号) as SEITOCNT "
            strSQL = strSQL & "from Ｔ＿生徒 "

            With SqlCmd
                .Connection = SqlCn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .CommandTimeout = 600
                sqlDR = .ExecuteReader
            End With

            If (sqlDR.Read()) Then
                objKekkaInfo.TaisyoCnt = sqlDR("SEITOCNT")
            End If

            sqlDR.Close()

            If (objKekkaInfo.TaisyoCnt = 0) Then
                objKekkaInfo.strKekka = "成功"
                Return objKekkaInfo
            End If

            strData = ""
            strData = strData & "UPDATE Ｔ＿生徒 "
            strData = strData & "SET  "
            ' AddValue is placed into the text as a number. For example, AddValue 1000 turns
            ' student number 5 into 1005.
            strData = strData & "生徒番号 = ( 生徒番号　+ " & AddValue & ")"

            With SqlCmd
                .Connection = SqlCn
                .CommandType = CommandType.Text
                .CommandText = strData
                .CommandTimeout = 600

                objKekkaInfo.KekkaCnt = .ExecuteNonQuery()
            End With

            ' Equal counts mean every counted row was changed by the single UPDATE.
            If (objKekkaInfo.TaisyoCnt = objKekkaInfo.KekkaCnt) Then
                '成功
                objKekkaInfo.strKekka = "成功"
            Else
                objKekkaInfo.strKekka = "失敗"
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message & "YoyakuUpDate", "生徒テーブル更新処理エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)

            objKekkaInfo.strKekka = "失敗"
            ' On any exception the outcome is 失敗, and LogExists stores what the trace-log call
            ' returned.
            objKekkaInfo.LogExists = ClsLog.WriteTraceLog("生徒テーブル更新処理中にエラーが発生しました。", ex)

        Finally
            If sqlDR IsNot Nothing Then
                sqlDR.Close()
            End If

            If SqlCmd IsNot Nothing Then
                SqlCmd.Dispose()
            End If

            If (SqlCn.State <> ConnectionState.Closed) Then
                SqlCn.Close()
            End If

            SqlCn.Dispose()

        End Try

        Return objKekkaInfo

    End Function

End Class
