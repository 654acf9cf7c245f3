' Restores two SQL Server databases, a main one and a second one whose names come from ClsDB, out
' of one .bak file, and shows restore progress while it runs. Restore first looks up the server
' name among the local instance's linked servers. For each database it then reads the target's
' logical and physical file names, reads the backup header into bakDBList, checks that the target
' is in the backup, and runs RESTORE with MOVE after ending other sessions. All steps share one
' connection, command and reader held in fields. CmdRestore drops the connection at its end, so
' the second chain opens a fresh one.
Imports System.Data.SqlClient

Public Class ClsRestore
    Private ServerName As String = ""
    Private InstanceName As String = "SCHOOLPRO"
    ''' <summary>
    ''' Holds the DatabaseName of each backup set in header order. GetLogicalAndPhysicalName and
    ''' bakFileChk both clear it, and only bakFileChk fills it, so it is meaningful only after
    ''' bakFileChk.
    ''' </summary>
    Private bakDBList As ArrayList = New ArrayList
    Private DBCnt As Int32 = 0
    ''' <summary>
    ''' These four are set by GetLogicalAndPhysicalName and used by CmdRestore as the MOVE sources
    ''' and targets, so a restore puts the files back at the paths the database already uses.
    ''' </summary>
    Private strLogicalDataName As String = String.Empty
    Private strLogicalLogName As String = String.Empty
    Private strPhysicalDataName As String = String.Empty
    Private strPhysicalLogName As String = String.Empty
    Private objDB As New ClsDB
    Private Property strBackUpFile As String

    Private prg As ProgressBarControl
    Private _ParentForm As FrmMain
    Public Property ParentForm() As FrmMain
        Get
            Return _ParentForm
        End Get
        Set(ByVal value As FrmMain)
            _ParentForm = value
        End Set
    End Property

    ''' <summary>
    ''' Every method shares these. Each query reassigns SqlCmd and sqlDR, and DBReadClose disposes
    ''' whichever objects are current at that moment.
    ''' </summary>
    Private SqlCn As SqlClient.SqlConnection
    Private SqlCmd As SqlClient.SqlCommand
    Private sqlDR As SqlDataReader = Nothing


    ''' <summary>
    ''' Stops at the first failing step and closes the connection. If the second restore fails, the
    ''' first database stays restored.
    ''' </summary>
    Public Function Restore(ByVal _strBackUpFile) As Boolean
        Dim Result As Boolean = True

        strBackUpFile = _strBackUpFile

        Cursor.Current = Cursors.WaitCursor

        ' server opens the first connection to the local named instance and records ServerName,
        ' which DBCon uses whenever it has to build a new connection.
        If (Not server(".\" & InstanceName)) Then
            DBClose()
            Result = False
            Return Result
        End If

        ' The main database goes first. If the second restore fails, the main database has already
        ' been replaced.
        If (Not dbv60_Restore()) Then
            DBClose()
            Cursor.Current = Cursors.Arrow
            Result = False
            Return Result
        End If

        If (Not Mihenkyaku_Restore()) Then
            DBClose()
            Cursor.Current = Cursors.Arrow
            Result = False
            Return Result
        End If

        Cursor.Current = Cursors.Arrow
        Return Result

    End Function

    Private Function dbv60_Restore() As Boolean
        Dim Result As Boolean = True


        ' The order matters: this call clears bakDBList, so bakFileChk must run after it and
        ' before RestoreChk and CmdRestore, which read the list.
        If (Not GetLogicalAndPhysicalName(objDB.GetDefaultDBName)) Then
            Result = False
            Return Result
        End If

        If (Not bakFileChk()) Then
            Result = False
            Return Result
        End If

        ' The backup must hold a set whose DatabaseName equals the target, ignoring case;
        ' otherwise the user is told that the source and target differ.
        If (Not RestoreChk(objDB.GetDefaultDBName)) Then
            MessageBox.Show("復元元と復元先のデータベースが異なります。正しいbakファイルを選択してください。")
            Result = False
            Return Result
        End If

        If (Not CmdRestore(objDB.GetDefaultDBName)) Then
            Result = False

        End If

        Return Result

    End Function

    Private Function Mihenkyaku_Restore() As Boolean
        Dim Result As Boolean = True

        ' Runs the same chain for the second database. CmdRestore disposed the connection, so
        ' DBCon now builds a new one with ServerName as the Data Source.
        If (Not GetLogicalAndPhysicalName(objDB.GetKanendoDBName)) Then
            Result = False
            Return Result
        End If

        If (Not bakFileChk()) Then
            Result = False
            Return Result
        End If

        If (Not RestoreChk(objDB.GetKanendoDBName)) Then
            MessageBox.Show("復元元と復元先のデータベースが異なります。正しいbakファイルを選択してください。")
            Result = False
            Return Result
        End If

        If (Not CmdRestore(objDB.GetKanendoDBName)) Then
            Result = False
        End If

        Return Result
    End Function


    ''' <summary>
    ''' Returns False only from the Catch. Finally always closes the reader, command, connection and
    ''' progress dialog, so every later step has to reconnect.
    ''' </summary>
    Private Function CmdRestore(ByVal DBName As String) As Boolean
        Dim Result As Boolean = True
        Dim strSQL As String
        Dim intFile As Integer = 0


        Try

            prg = New ProgressBarControl

            DBCon(ServerName)

            strSQL = ""
            strSQL = strSQL & "Use " & DBName & ";"
            strSQL = "RESTORE DATABASE " & DBName
            strSQL = strSQL & " FROM  DISK = @BackUpFile"

            ' bakDBList holds one entry per backup set, from the header read of this same file.
            ' With one set, that set is used. With two, the main database is expected in set 1 and
            ' the second database in set 2. With more, the last set of DBName, its newest, is used.
            DBCnt = bakDBList.Count
            If DBCnt = 1 Then
                strSQL = strSQL & " WITH  FILE = 1,"

            ElseIf DBCnt = 2 Then
                ' With two sets, the set number depends only on which of the two configured names
                ' DBName is, not on the order of names in the header.
                If String.Compare(DBName, objDB.GetDefaultDBName, True) = 0 Then
                    strSQL = strSQL & " With  FILE = 1, "
                ElseIf String.Compare(DBName, objDB.GetKanendoDBName, True) = 0 Then
                    strSQL = strSQL & " With  FILE = 2, "
                End If

            Else
                For i As Integer = 0 To DBCnt - 1
                    ' For example, bakDBList {A, B, A} with DBName "a" ends with intFile 3, the
                    ' last match. With no match intFile stays 0.
                    If String.Compare(DBName, bakDBList(i), True) = 0 Then intFile = i + 1
                Next
                strSQL = strSQL & " WITH  FILE = @File, "
            End If

            strSQL = strSQL & "  MOVE @LogicalDataName TO @PhysicalDataName,"
            strSQL = strSQL & "  MOVE @LogicalLogName TO @PhysicalLogName,"
            strSQL = strSQL & "  NOUNLOAD,  REPLACE,  STATS = 5"

            ' Must run before SqlCmd is created below, because Kill_User reassigns the shared
            ' SqlCmd and its Finally disposes it. Ending the target's sessions lets RESTORE with
            ' REPLACE take the database.
            Kill_User(SqlCn, DBName)

            ' With this flag, errors of severity up to 16 arrive as InfoMessage events instead of
            ' exceptions, together with the STATS = 5 progress lines. The handler turns severity
            ' above 10 back into an exception.
            SqlCn.FireInfoMessageEventOnUserErrors = True
            AddHandler SqlCn.InfoMessage, AddressOf SqlConnect_InfoMassage

            ' Show blocks until the dialog is active, so the form exists before the first progress
            ' message sets ValuePercent.
            prg.Show(ParentForm)
            prg.SetMsg = DBName & "を復元しています"

            SqlCmd = New SqlCommand(strSQL, SqlCn)
            With SqlCmd
                .Parameters.AddWithValue("@BackUpFile", strBackUpFile & " ")
                .Parameters.AddWithValue("@LogicalDataName", strLogicalDataName)
                .Parameters.AddWithValue("@PhysicalDataName", strPhysicalDataName)
                .Parameters.AddWithValue("@LogicalLogName", strLogicalLogName)
                .Parameters.AddWithValue("@PhysicalLogName", strPhysicalLogName)
                .Parameters.AddWithValue("@File", intFile)
                ' Timeout in seconds, ten minutes, so that a long restore is not cut off.
                .CommandTimeout = 600
                .ExecuteNonQuery()
            End With

        Catch ex As Exception
            MessageBox.Show(DBName & "の復元処理に失敗しました。" & vbNewLine & ex.Message & "ClsRestore:CmdRestore", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ClsLog.WriteTraceLog(DBName & "の復元処理中にエラーが発生しました。 ClsRestore: CmdRestore", ex)
            Return False

        Finally
            DBReadClose()
            DBClose()
            If prg IsNot Nothing Then
                prg.Close()
            End If
        End Try

        Return Result

    End Function


    ''' <summary>
    ''' Lists the spid of each process whose database name equals DBName by joining sysprocesses to
    ''' sysdatabases in master, then issues KILL for each spid in turn. Any failure shows a message,
    ''' logs it and returns False.
    ''' </summary>
    Private Function Kill_User(ByVal SqlCn As SqlConnection, ByVal DBName As String) As Boolean


        Dim sqlDA1 As New SqlDataAdapter
        Dim sqlDA2 As New SqlDataAdapter
        Dim Result As Boolean = True

        Try

            Dim strSQL As String = "Select spid " & _
                                   "FROM " & _
                                   "master..sysprocesses, master..sysdatabases " & _
                                   "WHERE " & _
                                   "master..sysprocesses.dbid = master..sysdatabases.dbid " & _
                                   "AND name = @DBName;"

            SqlCmd = New SqlClient.SqlCommand(strSQL, SqlCn)
            With SqlCmd
                .Parameters.AddWithValue("@DBName", If(DBName, String.Empty))
            End With

            sqlDA1.SelectCommand = SqlCmd

            Dim sqlDt As New DataTable
            sqlDA1.Fill(sqlDt)
            sqlDA1.Dispose()

            Dim i As Integer
            For i = 0 To sqlDt.Rows.Count - 1

                ' The spid comes from master's own process table and is placed straight into the
                ' KILL text.
                Dim strSQL2 As String = "KILL " & sqlDt.Rows(i).Item(0)

                SqlCmd = New SqlClient.SqlCommand(strSQL2, SqlCn)

                sqlDA2 = New SqlDataAdapter
                sqlDA2.SelectCommand = SqlCmd

                Dim sqlDt2 As New DataTable
                sqlDA2.Fill(sqlDt2)
                sqlDA2.Dispose()


            Next

        Catch ex As Exception

            MessageBox.Show(ex.Message & "ClsRestore:Kill_Use", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ClsLog.WriteTraceLog("DBセッションを解放中にエラーが発生しました。 ClsRestore:Kill_Use", ex)
            Return False
        Finally
            If sqlDA1 IsNot Nothing Then
                sqlDA1.Dispose()
            End If

            If sqlDA2 IsNot Nothing Then
                sqlDA2.Dispose()
            End If

            ' Disposes the shared reader and command but leaves the connection open for the
            ' restore that follows.
            DBReadClose()

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' RESTORE HEADERONLY returns one row per backup set in the file. Each row's DatabaseName is
    ''' appended in that order, so list index i holds set i + 1, the FILE number CmdRestore uses. A
    ''' bad path or unreadable file shows a message, logs it and returns False, which stops Restore.
    ''' </summary>
    Private Function bakFileChk() As Boolean

        Dim Result As Boolean = True
        Dim strSQL As String = String.Empty

        Try

            DBCon(ServerName)

            bakDBList.Clear()

            strSQL = "RESTORE HEADERONLY"
            strSQL = strSQL & " FROM DISK = @BackUpFile"

            SqlCmd = New SqlCommand(strSQL, SqlCn)

            With SqlCmd
                .Parameters.AddWithValue("@BackUpFile", Trim(strBackUpFile))
                .CommandTimeout = 600
                sqlDR = .ExecuteReader
            End With

            While sqlDR.Read()
                bakDBList.Add(sqlDR("DatabaseName"))
            End While

        Catch ex As Exception
            MessageBox.Show(ex.Message & "ClsRestore:bakFileChk", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ClsLog.WriteTraceLog("bakファイルの種類の判定中にエラーが発生しました。 ClsRestore:bakFileChk", ex)

            Return False

        Finally
            DBReadClose()

        End Try

        Return Result

    End Function


    ''' <summary>
    ''' Reads the files of strDB from sys.master_files. The first row read becomes the data file and
    ''' every later row overwrites the log names, so with more than two files the last row wins. If
    ''' strDB is not found, no rows return, the fields keep their earlier values, and the result is
    ''' still True.
    ''' </summary>
    Private Function GetLogicalAndPhysicalName(ByVal strDB As Object) As Boolean

        Dim strSQL As String = String.Empty
        Dim Result As Boolean = True

        Try
            DBCon(ServerName)
            ' After this, bakDBList holds no sets until bakFileChk reads the header.
            bakDBList.Clear()

            strSQL = "SELECT name, physical_name FROM sys.master_files"
            strSQL += " WHERE database_id = DB_ID(@DBName)"

            SqlCmd = New SqlCommand(strSQL, SqlCn)
            With SqlCmd
                .Parameters.AddWithValue("@DBName", If(strDB, String.Empty))
                .CommandTimeout = 600
                sqlDR = .ExecuteReader
            End With

            Dim cnt As Int32 = 0
            While sqlDR.Read()
                cnt = cnt + 1
                If cnt = 1 Then
                    strLogicalDataName = sqlDR("name")
                    strPhysicalDataName = sqlDR("physical_name")
                Else
                    strLogicalLogName = sqlDR("name")
                    strPhysicalLogName = sqlDR("physical_name")
                End If

            End While

        Catch ex As Exception
            MessageBox.Show(ex.Message & "ClsRestore:GetLogicalAndPhysicalName", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ClsLog.WriteTraceLog(strDB & "データベース論理ファイル名とデータベース物理ファイル名を取得中にエラーが発生しました。 ClsRestore:GetLogicalAndPhysicalName", ex)
            Return False
        Finally
            DBReadClose()
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Matches DBName against bakDBList without regard to case. An empty list gives False.
    ''' </summary>
    Private Function RestoreChk(ByVal DBName As Object) As Boolean
        Dim Result As Boolean = False

        'Backupファイルに含まれるデータベース名を比較する。
        For Each strBakDB As String In bakDBList
            If (String.Compare(DBName, strBakDB, True) = 0) Then
                Result = True
                Exit For
            End If
        Next

        Return Result

    End Function

    Private Function SqlConnect_InfoMassage(sender As Object, e As SqlInfoMessageEventArgs) As Boolean

        Dim SqlCn As SqlConnection = CType(sender, SqlConnection)

        For Each err As SqlError In e.Errors
            ' Class is the severity. Values of 10 or lower are informational, such as the progress
            ' lines, and fall through to the percent parsing. Above 10 the flag is turned off
            ' first, so later errors on this connection raise exceptions; then the error is shown,
            ' logged and thrown.
            If (err.Class > 10) Then

                SqlCn.FireInfoMessageEventOnUserErrors = False

                Dim ex As ApplicationException = New ApplicationException(err.ToString)

                MessageBox.Show(ex.Message & "ClsRestore:SqlConnect_InfoMassage", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ClsLog.WriteTraceLog("復元中に重大なエラーが発生しました。 ClsRestore:SqlConnect_InfoMassage", ex)

                Throw ex
            End If
        Next

        ' A progress message has the form "<n> パーセント処理されました。". For example, "25 パーセント処理されました。"
        ' gives idx 2 and pct 25. If idx is below 1, no number can precede the text, so the
        ' message is ignored.
        ' Under Mono e.Message repeats the text, so the message of the error itself is read.
        Dim msg As String = e.Errors(e.Errors.Count - 1).Message
        Dim idx As Integer = msg.LastIndexOf(" パーセント処理されました。")

        If (idx < 1) Then
            Return True
        End If

        Dim pct As Integer
        Try
            ' The text before the marker, for example "25", is converted to Integer implicitly. A
            ' prefix that is not a number throws, and the message is dropped with the bar
            ' unchanged.
            pct = msg.Substring(0, idx)
        Catch ex As Exception
            Return False
        End Try

        If prg IsNot Nothing Then
            ' ValuePercent passes the value to the dialog's own thread through Invoke.
            prg.ValuePercent = pct
        End If


        Return True


    End Function


    ''' <summary>
    ''' Creates a connection only when none exists, with strServerName as the Data Source and the
    ''' user and password from AppSettings. An existing open connection is reused whatever
    ''' strServerName is. A closed one is reopened with the string from
    ''' objDB.GetServerConnection("master").
    ''' </summary>
    Private Sub DBCon(ByVal strServerName As String)

        If (SqlCn Is Nothing) Then
            Dim strMasterCon As String = ""

            strMasterCon = "Data Source = " & strServerName & ";User ID = " & ConfigurationManager.AppSettings("UserID") & ";Password = " & ConfigurationManager.AppSettings("RestorePassword") & ";Connect Timeout=60;"
            SqlCn = New SqlClient.SqlConnection(strMasterCon)
            SqlCn.Open()
        End If

        If (SqlCn.State = ConnectionState.Closed) Then
            SqlCn.ConnectionString = objDB.GetServerConnection("master")
            SqlCn.Open()
        End If

    End Sub


    ''' <summary>
    ''' Looks for linked server rows whose name contains InstanceName. If several match, the last one
    ''' read wins. If none match, ServerName stays "" while the result is still True.
    ''' </summary>
    Private Function server(ByVal str As String) As Boolean

        Dim Result As Boolean = True
        Dim strSQL As String

        Try

            ' The connection opened here stays open, so the main database's steps reuse it.
            Call DBCon(str)

            strSQL = "select *  from sysservers  where srvproduct='SQL Server'"

            Me.SqlCmd = New SqlClient.SqlCommand(strSQL, SqlCn)

            With SqlCmd
                .CommandTimeout = 600
                sqlDR = .ExecuteReader
            End With

            While (sqlDR.Read())
                If (sqlDR("srvname").ToString.Contains(InstanceName) = True) Then
                    ServerName = sqlDR("srvname").ToString
                End If
            End While

        Catch ex As Exception
            ' A failure returns False, which makes Restore close the connection and stop.
            MessageBox.Show(ex.Message)
            Result = False
        Finally
            DBReadClose()
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Leaves the fields set and never touches the connection, so a later call closes and disposes
    ''' the same objects again.
    ''' </summary>
    Private Sub DBReadClose()

        If sqlDR IsNot Nothing Then
            sqlDR.Close()
            sqlDR.Dispose()
        End If

        If SqlCmd IsNot Nothing Then
            SqlCmd.Dispose()
        End If

    End Sub


    Private Sub DBClose()

        If (SqlCn Is Nothing) Then
            Exit Sub
        End If

        If (SqlCn.State <> ConnectionState.Closed) Then
            SqlCn.Close()
        End If

        SqlCn.Dispose()

        ' Clearing the field makes the next DBCon build a new connection from ServerName instead
        ' of reopening this one with the master string.
        SqlCn = Nothing

    End Sub

End Class
