Imports System.Data.SqlClient
''' <summary>
''' Reads the highest 生徒番号 in Ｔ＿生徒 from the default database and keeps it in MaxNumber.
''' </summary>
Public Class ClsMaxNumber
    Private SqlCn As New SqlConnection
    Private SqlCmd As New SqlCommand
    Private sqlDR As SqlDataReader = Nothing
    Private objDB As New ClsDB
    Private _MaxNumber As Long
    ''' <summary>
    ''' 生徒番号の最大値
    ''' </summary>
    ''' <value>生徒番号</value>
    ''' <returns>生徒番号</returns>
    Public Property MaxNumber() As Long
        Get
            Return _MaxNumber
        End Get
        Set(ByVal value As Long)
            _MaxNumber = value
        End Set
    End Property


    ''' <summary>
    ''' 初期化
    ''' </summary>
    Public Sub New()
        MaxNumber = 0
    End Sub
    ''' <summary>
    ''' 生徒IDの最大値の取得処理
    ''' </summary>
    ''' <remarks>生徒情報テーブルを対象に生徒番号の最大値取得処理</remarks>
    Public Function GetMaxNumber() As Long
        Dim SqlStr As String = ""
        ' The value is reset so that a failed query returns 0 rather than an earlier value.
        MaxNumber = 0
        Try
            If SqlCn.State = ConnectionState.Closed Then
                SqlCn.ConnectionString = objDB.GetServerConnection()
                SqlCn.Open()
            End If

            SqlStr = ""

            SqlStr = SqlStr & "SELECT "
            ' ISNULL turns the NULL that Max gives for an empty table into 0, so the single row
            ' always holds a number.
            SqlStr = SqlStr & "ISNULL(Max(Ｔ＿生徒.生徒番号),0) AS 生徒最大 "
            SqlStr = SqlStr & "FROM Ｔ＿生徒 "

            With SqlCmd
                .Connection = SqlCn
                .CommandType = CommandType.Text
                .CommandText = SqlStr
                .CommandTimeout = 600
                sqlDR = .ExecuteReader
            End With

            If sqlDR.Read = True Then
                ' Both branches give the same value: 0 stays 0, and 1234 becomes 1234 through
                ' CLng.
                If sqlDR("生徒最大") = 0 Then
                    MaxNumber = 0
                Else
                    MaxNumber = CLng(sqlDR("生徒最大"))
                End If
            End If
        Catch ex As Exception

            ' After an error the method shows a message and returns 0.
            MessageBox.Show(ex.Message & "seitoUpDate", "生徒更新処理エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            If sqlDR IsNot Nothing Then
                sqlDR.Close()
            End If
            SqlCmd.Dispose()
            If SqlCn.State <> ConnectionState.Closed Then
                SqlCn.Close()
            End If
            SqlCn.Dispose()
        End Try

        Return MaxNumber

    End Function


End Class
