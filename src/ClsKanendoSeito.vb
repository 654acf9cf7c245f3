' Finds the tables in the database whose names match 'Ｔ＿生徒_2%' and either adds a value to 生徒番号 in
' each of them or drops those whose name ends in a year below a given one. Both public functions
' follow the same path. They open the instance's connection, switch to the database from ClsDB and
' read the matching table names into a list. They then run statements for each table and record
' one ClsKekka per table in a ClsKekkaList. An error ends the loop with one 失敗 entry, and Finally
' closes the reader and disposes the command and connection held in the fields.
Imports System
Imports System.Collections
Imports System.Data.SqlClient

Public Class ClsKanendoSeito

    ''' <summary>
    ''' The connection, command and reader are instance fields that both functions reuse; each
    ''' function disposes the command and connection in Finally on every exit.
    ''' </summary>
    Dim SqlCn As System.Data.SqlClient.SqlConnection = New System.Data.SqlClient.SqlConnection
    Dim SqlCmd As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand
    Dim sqlDR As System.Data.SqlClient.SqlDataReader = Nothing

    ''' <summary>
    ''' Supplies the connection string and the database name that each function uses before running
    ''' any statement.
    ''' </summary>
    Dim objDB As ClsDB
    Sub New()
        objDB = New ClsDB
    End Sub
    ''' <summary>
    ''' 生徒番号を持つテーブル名のうち名前に"Ｔ＿生徒_2"で始まるテーブルの
    ''' 該当項目を加算する。
    ''' </summary>
    ''' <returns>処理結果を戻します</returns>
    Public Function KanendoSeitoUpDate(AddValue As Long) As ClsKekkaList
        ' Returns one entry per matched table, in the order the table names were read; when no
        ' table matches, the list comes back empty and nothing is updated.
        Dim Sql As String = ""
        Dim sqlTables As String = ""
        Dim UpSql As String = ""
        Dim ReturnKekkaList As ClsKekkaList
        ReturnKekkaList = New ClsKekkaList
        Dim alTableNames As ArrayList
        alTableNames = New ArrayList
        Dim StrTable As String = ""
        Dim iTaisyoCnt As Integer = 0
        Dim iKekkaCnt As Integer = 0

        Try
            If SqlCn.State = ConnectionState.Closed Then
                SqlCn.ConnectionString = objDB.GetServerConnection("")
                SqlCn.Open()
            End If

            sqlTables = ""
            ' USE makes the later unqualified table names resolve in the database from GetDBName,
            ' because every statement here runs on this same connection.
            sqlTables = sqlTables & "USE " & objDB.GetDBName() & ";"
            ' In LIKE the ASCII underscore matches any single character, so a name such as
            ' Ｔ＿生徒_2019 matches, and so does any name with one other character between Ｔ＿生徒 and 2.
            sqlTables = sqlTables & "Select name FROM Sys.Tables where name Like 'Ｔ＿生徒_2%' "

            '対象テーブル取得実行
            With SqlCmd
                .Connection = SqlCn
                .CommandType = CommandType.Text
                .CommandText = sqlTables
                .CommandTimeout = 600
                sqlDR = .ExecuteReader()
            End With

            '対象テーブルチェック
            If sqlDR.HasRows Then
            Else
                '見つからない場合変更は発生しない。
                Return ReturnKekkaList
            End If

            '対象テーブルの取得
            While sqlDR.Read
                ' All names are collected and the reader is closed before the loop, because the
                ' per-table statements reuse the same connection and command.
                alTableNames.Add(sqlDR("name"))
            End While
            sqlDR.Close()

            '対象テーブル毎・該当項目毎にアップデート
            For Each TableName As String In alTableNames

                Dim objKekka As ClsKekka
                objKekka = New ClsKekka
                objKekka.TableName = TableName
                ' StrTable keeps the current table so that the error message and the failure entry
                ' in Catch can name it.
                StrTable = TableName

                Sql = ""
                ' COUNT(生徒番号) counts only non-null values, while the UPDATE below changes every
                ' row, so a row with a null 生徒番号 makes the two counts differ and marks the table
                ' 失敗.
                Sql = Sql & "SELECT count(生徒番号) as KSEITOCNT "
                Sql = Sql & "from " & TableName

                With SqlCmd
                    .Connection = SqlCn
                    .CommandType = CommandType.Text
                    .CommandText = Sql
                    .CommandTimeout = 600
                    sqlDR = .ExecuteReader()
                End With

                '対象件数取得
                If sqlDR.Read Then
                    objKekka.TaisyoCnt = CInt(sqlDR("KSEITOCNT"))
                    iTaisyoCnt = CInt(sqlDR("KSEITOCNT"))
                End If

                sqlDR.Close()

                UpSql = ""
                UpSql = UpSql & "UPDATE " & TableName
                UpSql = UpSql & " SET  "
                ' AddValue is written into the SQL text; with AddValue 10000, a 生徒番号 of 123
                ' becomes 10123 in every row of the table.
                UpSql = UpSql & "生徒番号 = ( 生徒番号　" & "+ " & AddValue & ")"

                '更新クエリー実行
                With SqlCmd
                    .Connection = SqlCn
                    .CommandType = CommandType.Text
                    .CommandText = UpSql
                    .CommandTimeout = 600
                    ' ExecuteNonQuery returns the number of rows the UPDATE changed, which is
                    ' compared below with the count taken just before.
                    objKekka.KekkaCnt = .ExecuteNonQuery()
                    iKekkaCnt = objKekka.KekkaCnt
                End With

                '結果確認
                If objKekka.TaisyoCnt = objKekka.KekkaCnt Then
                    objKekka.strKekka = "成功"
                Else
                    objKekka.strKekka = "失敗"
                End If

                ReturnKekkaList.Add(objKekka)

            Next

        Catch ex As Exception
            ' An exception ends the loop: the tables already processed keep their entries, and one
            ' 失敗 entry is added for StrTable with the last counts recorded.
            System.Windows.Forms.MessageBox.Show(ex.Message & "KanendoSeitoUpDate", StrTable & "テーブル更新処理エラー", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)

            Dim objKekka As ClsKekka
            objKekka = New ClsKekka
            objKekka.TableName = StrTable
            objKekka.TaisyoCnt = iTaisyoCnt
            objKekka.KekkaCnt = iKekkaCnt
            objKekka.strKekka = "失敗"
            ' LogExists receives the log file path, or an empty string when WriteTraceLog fails
            ' while deleting the old log.
            objKekka.LogExists = ClsLog.WriteTraceLog(StrTable & "テーブル更新処理中にエラーが発生しました。", ex)
            ReturnKekkaList.Add(objKekka)

        Finally
            ' Finally also runs after the early return when no table matched, so the reader left
            ' open there is closed here.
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
        Return ReturnKekkaList
    End Function

    ''' <summary>
    ''' 基準年度より古い"Ｔ＿生徒a_Bb"形式のテーブルを削除
    ''' </summary>
    ''' <returns>処理結果を戻します</returns>
    Public Function KanendoSeitoDelete(pKijunNendo As Integer) As ClsKekkaList
        ' Only matched tables whose year suffix is below pKijunNendo get an entry; tables with
        ' newer years are skipped without one.
        Dim Sql As String = ""
        Dim sqlTables As String = ""
        Dim UpSql As String = ""
        Dim ReturnKekkaList As ClsKekkaList
        ReturnKekkaList = New ClsKekkaList
        Dim alTableNames As ArrayList
        alTableNames = New ArrayList
        Dim StrTable As String = ""
        Dim iTaisyoCnt As Integer = 0
        Dim iKekkaCnt As Integer = 0

        Try
            '接続チェック
            If SqlCn.State = ConnectionState.Closed Then
                SqlCn.ConnectionString = objDB.GetServerConnection("")
                SqlCn.Open()
            End If

            sqlTables = ""
            sqlTables = sqlTables & "USE " & objDB.GetDBName() & ";"
            sqlTables = sqlTables & "Select name FROM Sys.Tables where name Like 'Ｔ＿生徒_2%' "

            '対象テーブル取得実行
            With SqlCmd
                .Connection = SqlCn
                .CommandType = CommandType.Text
                .CommandText = sqlTables
                .CommandTimeout = 600
                sqlDR = .ExecuteReader()
            End With

            '対象テーブルチェック
            If sqlDR.HasRows Then
            Else
                '見つからない場合変更は発生しない。
                Return ReturnKekkaList
            End If

            '対象テーブルの取得
            While sqlDR.Read
                alTableNames.Add(sqlDR("name"))
            End While
            sqlDR.Close()

            '基準年度より古い"Ｔ＿生徒a_Bb"形式のテーブルを削除
            alTableNames.Sort()
            ' The names are sorted first, so the tables are dropped in ascending name order.
            For Each TableName As String In alTableNames

                Dim objKekka As ClsKekka
                objKekka = New ClsKekka
                ' WhereZyoken labels these entries as table deletions, both here and in the
                ' failure entry.
                objKekka.WhereZyoken = "テーブル削除"
                ' The last four characters are read as a number: with pKijunNendo 2020, Ｔ＿生徒_2019
                ' gives 2019 < 2020 and is dropped, while Ｔ＿生徒_2020 is kept. A suffix that is not
                ' numeric makes CDbl throw, which ends the loop in Catch.
                If CDbl(Right(TableName, 4)) < pKijunNendo Then

                    objKekka.TableName = TableName
                    StrTable = TableName

                    Sql = ""
                    Sql = Sql & "SELECT count(生徒番号) as KSEITOCNT "
                    Sql = Sql & "from " & TableName

                    With SqlCmd
                        .Connection = SqlCn
                        .CommandType = CommandType.Text
                        .CommandText = Sql
                        .CommandTimeout = 600
                        sqlDR = .ExecuteReader()
                    End With

                    '対象件数取得
                    If sqlDR.Read Then
                        ' TaisyoCnt is set to 1 for the table itself, not to its row count,
                        ' because a COUNT query always returns one row.
                        objKekka.TaisyoCnt = 1
                        iTaisyoCnt = 1
                    End If

                    sqlDR.Close()


                    UpSql = ""
                    UpSql = UpSql & "DROP TABLE " & TableName

                    '更新クエリー実行
                    With SqlCmd
                        .Connection = SqlCn
                        .CommandType = CommandType.Text
                        .CommandText = UpSql
                        .CommandTimeout = 600
                        objKekka.KekkaCnt = .ExecuteNonQuery()
                        ' ExecuteNonQuery returns -1 for DROP TABLE, so the value is mapped to 1
                        ' to match TaisyoCnt and let the drop count as 成功.
                        If objKekka.KekkaCnt = -1 Then
                            objKekka.KekkaCnt = 1
                        End If
                        iKekkaCnt = objKekka.KekkaCnt
                    End With

                    '結果確認
                    If objKekka.TaisyoCnt = objKekka.KekkaCnt Then
                        objKekka.strKekka = "成功"
                    Else
                        objKekka.strKekka = "失敗"
                    End If

                    ReturnKekkaList.Add(objKekka)
                End If
            Next

        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message & "KanendoSeitoDelete", StrTable & "テーブル削除処理エラー", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)

            Dim objKekka As ClsKekka
            objKekka = New ClsKekka
            objKekka.TableName = StrTable
            objKekka.WhereZyoken = "テーブル削除"
            objKekka.TaisyoCnt = iTaisyoCnt
            objKekka.KekkaCnt = iKekkaCnt
            objKekka.strKekka = "失敗"
            objKekka.LogExists = ClsLog.WriteTraceLog(StrTable & "テーブル削除処理中にエラーが発生しました。", ex)
            ReturnKekkaList.Add(objKekka)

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
        Return ReturnKekkaList
    End Function
End Class
