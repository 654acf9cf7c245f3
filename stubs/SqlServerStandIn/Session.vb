' Stand-in for SQL Server: one client connection. Reads TDS requests (PRELOGIN, LOGIN7, SQL batch,
' sp_executesql RPC) and runs their statements against the session's SQLite database.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Data.Sqlite

Public Class Session
    Private Const DoneMore As Integer = 1, DoneError As Integer = 2, DoneCount As Integer = &H10
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As Stream
    Private writer As TdsWriter
    Private db As SqliteConnection
    Public Spid As Integer
    Public Database As String = "master"
    Private loginDatabase As String = "master"
    Private instance As String = ""
    Private closed As Boolean

    Public Sub New(client As TcpClient)
        Me.client = client
        If client IsNot Nothing Then stream = client.GetStream()
        writer = New TdsWriter(stream)
        Spid = Server.AddSession(Me)
        db = Server.Open(Database)
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim payload = ReadMessage(type, status)
                If payload Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : PreLogin()
                    Case &H10 : If Not Login(payload) Then Exit Do
                    Case &H1, &H3
                        If (status And 8) <> 0 Then ResetConnection()
                        Dim start = BitConverter.ToInt32(payload, 0)
                        If type = 1 Then
                            Execute(Encoding.Unicode.GetString(payload, start, payload.Length - start), Nothing, False)
                        Else
                            Rpc(payload, start)
                        End If
                    ' Any other message type, an attention (cancel) request among them, ends the
                    ' session here. SQL Server would instead cancel the running request and keep
                    ' the connection open.
                    Case Else : Exit Do
                End Select
            Loop
        Catch ex As Exception
            If Not (TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException) Then Console.Error.WriteLine(ex)
        Finally
            Close()
        End Try
    End Sub

    ''' <summary>Ends the session (KILL): the connection is reset, so a client's pool sees it is gone.</summary>
    Public Sub Close()
        SyncLock Me
            If closed Then Return
            closed = True
        End SyncLock
        Server.RemoveSession(Spid)
        If client IsNot Nothing Then
            client.LingerState = New LingerOption(True, 0)
            client.Close()
        End If
        db?.Dispose()
    End Sub

    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            status = If(message.Length = 0, header(1), status)
            Dim body = ReadExactly((CInt(header(2)) << 8 Or header(3)) - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) <> 0 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim got = 0
        While got < count
            Dim n = stream.Read(data, got, count - got)
            If n = 0 Then Return Nothing
            got += n
        End While
        Return data
    End Function

    ''' <summary>Version 15.0, encryption not supported, no MARS.</summary>
    Private Sub PreLogin()
        writer.Bytes({0, 0, 16, 0, 6, 1, 0, 22, 0, 1, 4, 0, 23, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2, 0})
        writer.Flush(True)
    End Sub

    Private Function LoginText(payload As Byte(), at As Integer) As String
        Return Encoding.Unicode.GetString(payload, BitConverter.ToUInt16(payload, at), 2 * BitConverter.ToUInt16(payload, at + 2))
    End Function

    ''' <summary>LOGIN7: user sa with any password; Initial Catalog must name a database.</summary>
    Private Function Login(payload As Byte()) As Boolean
        Dim user = LoginText(payload, 40)
        Dim serverName = LoginText(payload, 52)
        instance = serverName.Substring(serverName.IndexOf("\"c) + 1).ToUpperInvariant()
        Dim wanted = LoginText(payload, 68)
        ' An empty Initial Catalog gives master here, whereas SQL Server would use the login's
        ' default database.
        Dim found = If(wanted = "", "master", Server.Find(wanted))
        ' Only the user name is checked, and only sa is let in. The password field is never read,
        ' whereas SQL Server verifies it.
        If found Is Nothing OrElse Not user.Equals("sa", StringComparison.OrdinalIgnoreCase) Then
            If found Is Nothing Then writer.Message(True, 4060, 11, "Cannot open database """ & wanted & """ requested by the login. The login failed.")
            writer.Message(True, 18456, 14, "Login failed for user '" & user & "'.")
            writer.Done(&HFD, DoneError, 0, 0)
            writer.Flush(True)
            Return False
        End If
        Const product As String = "Microsoft SQL Server"
        writer.B(&HAD) : writer.U16(10 + 2 * product.Length)
        writer.Bytes({1, &H74, 0, 0, 4}) : writer.BVarChar(product) : writer.Bytes({15, 0, 7, &HD0})
        UseDatabase(found)
        loginDatabase = found
        writer.B(&HE3) : writer.U16(8) : writer.Bytes({7, 5, &H11, &H4, &HD0, 0, 0, 0})
        writer.EnvChange(4, CStr(TdsWriter.PacketSize), CStr(TdsWriter.PacketSize))
        writer.Done(&HFD, 0, 0, 0)
        writer.Flush(True)
        Return True
    End Function

    ''' <summary>A pooled connection taken again: back to the login's database.</summary>
    Private Sub ResetConnection()
        writer.B(&HE3) : writer.U16(3) : writer.Bytes({18, 0, 0})
        If Database <> loginDatabase Then UseDatabase(loginDatabase)
    End Sub

    Private Sub UseDatabase(name As String)
        Dim found = Known(name)
        db.Dispose()
        db = Server.Open(found)
        writer.EnvChange(1, found, Database)
        Database = found
    End Sub

    ''' <summary>sp_executesql: the statement, its declarations, then the named nvarchar or int values.</summary>
    Private Sub Rpc(p As Byte(), pos As Integer)
        pos += If(BitConverter.ToUInt16(p, pos) = &HFFFF, 4, 2 + 2 * BitConverter.ToUInt16(p, pos)) + 2
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While pos < p.Length
            Dim name = Encoding.Unicode.GetString(p, pos + 1, 2 * p(pos))
            pos += 1 + 2 * p(pos) + 1
            If p(pos) = &H26 Then ' INTN: its size, then the value's length (0 for NULL) and bytes
                ' Int values are passed on as text, so SQLite binds them as strings, unlike SQL
                ' Server, which keeps the declared int type.
                values.Add(New KeyValuePair(Of String, Object)(name.TrimStart("@"c), If(p(pos + 2) = 0, Nothing, CStr(BitConverter.ToInt32(p, pos + 3)))))
                pos += 3 + p(pos + 2)
                Continue While
            End If
            ' Only INTN (0x26) and nvarchar or nchar parameters are decoded here. Any other type
            ' throws NotSupportedException, which reaches Run's catch and closes the session. SQL
            ' Server accepts every RPC parameter type.
            If p(pos) <> &HE7 AndAlso p(pos) <> &HEF Then Throw New NotSupportedException("parameter type " & p(pos))
            pos += 8
            Dim length = BitConverter.ToUInt16(p, pos)
            values.Add(New KeyValuePair(Of String, Object)(name.TrimStart("@"c), If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(p, pos + 2, length))))
            pos += 2 + If(length = &HFFFF, 0, length)
        End While
        ' The declaration string, values(1), is skipped unread, so passed parameters are not
        ' checked against it as SQL Server checks them.
        Execute(CStr(values(0).Value), values.Skip(2).ToDictionary(Function(v) v.Key, Function(v) v.Value, StringComparer.OrdinalIgnoreCase), True)
    End Sub

    ''' <summary>Runs a batch and sends its response; gives the error's text, or Nothing when all ran.</summary>
    Public Function Execute(sql As String, parameters As Dictionary(Of String, Object), isRpc As Boolean) As String
        Dim failure As String = Nothing
        For Each statement In SqlText.Statements(sql)
            Try
                Run(statement, If(parameters, New Dictionary(Of String, Object)), If(isRpc, &HFF, &HFD))
            Catch ex As Exception When TypeOf ex Is SqlFault OrElse TypeOf ex Is SqliteException OrElse TypeOf ex Is IOException
                Dim fault = If(TryCast(ex, SqlFault), Translate(ex))
                writer.Message(True, fault.Number, fault.Severity, fault.Message)
                failure = fault.Message
                Exit For
            End Try
        Next
        If isRpc Then writer.B(&H79) : writer.I32(0)
        writer.Done(If(isRpc, &HFE, &HFD), If(failure Is Nothing, 0, DoneError), 0, 0)
        writer.Flush(True)
        Return failure
    End Function

    ''' <summary>SQL Server's number for what SQLite or the file system refused.</summary>
    Private Function Translate(ex As Exception) As SqlFault
        Dim text = Regex.Replace(ex.Message, "^SQLite Error \d+: '(.*)'\.$", "$1", RegexOptions.Singleline)
        Dim m = Regex.Match(text, "^no such table: (?:temp\.|main\.)?(.+)$")
        If m.Success Then Return New SqlFault(208, "Invalid object name '" & m.Groups(1).Value & "'.")
        m = Regex.Match(text, "^no such column: (.+)$")
        If m.Success Then Return New SqlFault(207, "Invalid column name '" & m.Groups(1).Value & "'.")
        m = Regex.Match(text, "^table (.+) already exists$")
        If m.Success Then Return New SqlFault(2714, "There is already an object named '" & m.Groups(1).Value & "' in the database.")
        m = Regex.Match(text, "near ""(.*)"": syntax error")
        If m.Success Then Return New SqlFault(102, "Incorrect syntax near '" & m.Groups(1).Value & "'.")
        If TypeOf ex Is IOException Then Return New SqlFault(3201, "Cannot open backup device. Operating system error: " & text)
        Return New SqlFault(50000, text)
    End Function

    Private Function Value(t As Token, parameters As Dictionary(Of String, Object)) As String
        If t.Kind <> "p"c Then Return t.Text
        If Not parameters.ContainsKey(t.Text) Then Throw New SqlFault(137, "Must declare the scalar variable ""@" & t.Text & """.", 15)
        Return CStr(parameters(t.Text))
    End Function

    ''' <summary>The value after "word =" (or after the word alone), or Nothing.</summary>
    Private Function After(s As List(Of Token), word As String, parameters As Dictionary(Of String, Object)) As String
        Dim i = s.FindIndex(Function(t) t.IsWord(word))
        If i < 0 OrElse i + 1 >= s.Count Then Return Nothing
        Return Value(s(If(s(i + 1).Text = "=" AndAlso i + 2 < s.Count, i + 2, i + 1)), parameters)
    End Function

    ''' <summary>The file after DISK =, with trailing spaces dropped as Windows drops them.</summary>
    Private Function Disk(s As List(Of Token), parameters As Dictionary(Of String, Object)) As String
        Return After(s, "DISK", parameters).TrimEnd(" "c)
    End Function

    Private Function Has(s As List(Of Token), word As String) As Boolean
        Return s.Exists(Function(t) t.IsWord(word))
    End Function

    Private Function Known(name As String) As String
        Dim found = Server.Find(name)
        If found Is Nothing Then Throw New SqlFault(911, "Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
        Return found
    End Function

    Private Sub Run(s As List(Of Token), parameters As Dictionary(Of String, Object), done As Integer)
        Dim head = s(0).Text.ToUpperInvariant()
        Dim second = If(s.Count > 1, s(1).Text.ToUpperInvariant(), "")
        If head = "USE" Then
            UseDatabase(s(1).Text)
        ElseIf head = "CREATE" AndAlso second = "DATABASE" Then
            Server.Create(s(2).Text, True)
        ElseIf head = "BACKUP" Then
            Dim name = Known(s(2).Text)
            Dim target = Disk(s, parameters)
            ' Only BACKUP DATABASE writes a set. BACKUP LOG and other forms finish here without
            ' writing anything, unlike SQL Server.
            If second = "DATABASE" AndAlso Not target.Equals("NUL", StringComparison.OrdinalIgnoreCase) Then
                BackupSets.Append(target, name, If(After(s, "NAME", parameters), ""), Has(s, "INIT"))
            End If
        ElseIf head = "RESTORE" AndAlso second = "HEADERONLY" Then
            Dim sets = BackupSets.Read(Disk(s, parameters))
            writer.Rows(New List(Of String) From {"BackupName", "DatabaseName", "Position"},
                        sets.Select(Function(b, i) New Object() {b.Name, b.Database, CLng(i + 1)}).ToList())
            writer.Done(done, DoneMore Or DoneCount, &HC1, sets.Count)
            Return
        ElseIf head = "RESTORE" Then
            Restore(s, parameters)
        ElseIf head = "ALTER" AndAlso second = "DATABASE" Then
            ' Only the word after RECOVERY is kept, in Server.Recovery. No other ALTER DATABASE
            ' option has any effect here.
            Server.Recovery(Known(s(2).Text)) = After(s, "RECOVERY", parameters).ToUpperInvariant()
        ElseIf head = "DBCC" AndAlso second = "SHRINKFILE" Then
            ' The target size and other arguments are ignored. The _Data name vacuums the whole
            ' file, and the _log name does nothing. Logical names are taken to be the database
            ' name plus those suffixes.
            Dim logical = Value(s(3), parameters)
            If logical.Equals(Database & "_Data", StringComparison.OrdinalIgnoreCase) Then
                Using vacuum = db.CreateCommand()
                    vacuum.CommandText = "VACUUM"
                    vacuum.ExecuteNonQuery()
                End Using
            ElseIf Not logical.Equals(Database & "_log", StringComparison.OrdinalIgnoreCase) Then
                Throw New SqlFault(8985, "Could not locate file '" & logical & "' for database '" & Database & "' in sys.database_files.")
            End If
        ElseIf head = "KILL" Then
            Dim target = CInt(s(1).Text)
            If target = Spid Then Throw New SqlFault(6104, "Cannot use KILL to kill your own process.")
            Dim victim = Server.SessionList().FirstOrDefault(Function(x) x.Spid = target)
            If victim Is Nothing Then Throw New SqlFault(6106, "Process ID " & target & " is not an active process ID.")
            victim.Close()
        Else
            RunSqlite(s, parameters, done, head)
            Return
        End If
        writer.Done(done, DoneMore, 0, 0)
    End Sub

    Private Sub RunSqlite(s As List(Of Token), parameters As Dictionary(Of String, Object), done As Integer, head As String)
        Dim systemUsed As New HashSet(Of String)
        Dim text = SqlText.ToSqlite(s, systemUsed)
        For Each name In systemUsed
            FillSystemTable(name)
        Next
        Using cmd = db.CreateCommand()
            cmd.CommandText = text
            For Each p In parameters
                If Regex.IsMatch(text, "@" & Regex.Escape(p.Key) & "\b", RegexOptions.IgnoreCase) Then cmd.Parameters.AddWithValue("@" & p.Key, If(p.Value, DBNull.Value))
            Next
            If head = "SELECT" Then
                Dim names As New List(Of String), rows As New List(Of Object())
                Using reader = cmd.ExecuteReader()
                    For c = 0 To reader.FieldCount - 1
                        names.Add(reader.GetName(c))
                    Next
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        rows.Add(row)
                    End While
                End Using
                writer.Rows(names, rows)
                writer.Done(done, DoneMore Or DoneCount, &HC1, rows.Count)
            Else
                Dim count = cmd.ExecuteNonQuery()
                Dim command = Array.IndexOf({"INSERT", "DELETE", "UPDATE"}, head)
                If command < 0 Then
                    writer.Done(done, DoneMore, 0, 0)
                Else
                    writer.Done(done, DoneMore Or DoneCount, &HC3 + command, count)
                End If
            End If
        End Using
    End Sub

    ''' <summary>The system views as temp tables of this session's connection, filled as they stand now.</summary>
    Private Sub FillSystemTable(name As String)
        Dim columns As String
        Dim rows As New List(Of Object())
        Dim names = Server.Names()
        ' Each view carries only the columns named below, a small part of what SQL Server's views
        ' return.
        Select Case name
            Case "tables"
                columns = "name"
                Using cmd = db.CreateCommand()
                    cmd.CommandText = "SELECT name FROM main.sqlite_master WHERE type = 'table'"
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            rows.Add({reader.GetString(0)})
                        End While
                    End Using
                End Using
            Case "master_files"
                columns = "database_id, name, physical_name"
                For Each n In names
                    rows.Add({Server.DbId(n), n & "_Data", Server.FilePath(n)})
                    rows.Add({Server.DbId(n), n & "_log", Path.ChangeExtension(Server.FilePath(n), ".ldf")})
                Next
            Case "sysdatabases"
                columns = "dbid, name"
                rows.AddRange(names.Select(Function(n) New Object() {Server.DbId(n), n}))
            Case "sysprocesses"
                columns = "spid, dbid"
                rows.AddRange(Server.SessionList().Select(Function(x) New Object() {x.Spid, Server.DbId(x.Database)}))
            Case "sysservers"
                columns = "srvname, srvproduct"
                rows.Add({"localhost\" & instance, "SQL Server"})
            Case Else
                Throw New SqlFault(208, "Invalid object name 'sys." & name & "'.")
        End Select
        Dim count = columns.Split(","c).Length
        Using cmd = db.CreateCommand()
            cmd.CommandText = "CREATE TEMP TABLE IF NOT EXISTS " & name & " (" & columns & "); DELETE FROM temp." & name
            cmd.ExecuteNonQuery()
            cmd.CommandText = "INSERT INTO temp." & name & " VALUES (" & String.Join(", ", Enumerable.Range(0, count).Select(Function(c) "@p" & c)) & ")"
            For Each row In rows
                cmd.Parameters.Clear()
                For c = 0 To count - 1
                    cmd.Parameters.AddWithValue("@p" & c, row(c))
                Next
                cmd.ExecuteNonQuery()
            Next
        End Using
    End Sub

    ''' <summary>
    ''' RESTORE DATABASE: set FILE = n of the file goes over the database, while INFO messages
    ''' "n パーセント処理されました。" report every STATS percent, as a Japanese-language server sends them.
    ''' </summary>
    Private Sub Restore(s As List(Of Token), parameters As Dictionary(Of String, Object))
        Dim path = Disk(s, parameters)
        Dim sets = BackupSets.Read(path)
        Dim position = CInt(If(After(s, "FILE", parameters), "1"))
        If position < 1 OrElse position > sets.Count Then Throw New SqlFault(3206, "Cannot find file ID " & position & " on device '" & path & "'.")
        Dim chosen = sets(position - 1)
        ' No exclusive-access check is made, so other sessions may keep the database open while it
        ' is overwritten, where SQL Server would refuse the restore with an error.
        Dim target = If(Server.Find(s(2).Text), s(2).Text)
        If Not chosen.Database.Equals(target, StringComparison.OrdinalIgnoreCase) AndAlso Not Has(s, "REPLACE") Then
            Throw New SqlFault(3154, "The backup set holds a backup of a database other than the existing '" & target & "' database.")
        End If
        Dim stats = CInt(If(After(s, "STATS", parameters), "0"))
        If stats > 0 Then
            For percent = stats To 100 Step stats
                writer.Message(False, 3211, 0, percent & " パーセント処理されました。")
                writer.Flush(False)
                ' The progress messages are paced by a fixed 100 ms pause and all go out before
                ' any data is copied, not as real restore work advances.
                Thread.Sleep(100)
            Next
        End If
        Dim temporary = IO.Path.GetTempFileName()
        Try
            File.WriteAllBytes(temporary, chosen.Data)
            Using source As New SqliteConnection("Data Source=" & temporary & ";Pooling=False"), destination = Server.Open(target)
                source.Open()
                source.BackupDatabase(destination)
            End Using
        Finally
            File.Delete(temporary)
        End Try
    End Sub
End Class
