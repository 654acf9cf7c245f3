' Stand-in for SQL Server: the databases (one SQLite file each in the data folder) and the sessions.
Imports System.IO
Imports Microsoft.Data.Sqlite

Public Class Catalog
    Public ReadOnly Folder As String
    Public ReadOnly Sessions As New Dictionary(Of Integer, Session)
    Public ReadOnly Recovery As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private nextSpid As Integer = 51

    Public Sub New(folder As String)
        Me.Folder = Path.GetFullPath(folder)
        Directory.CreateDirectory(Me.Folder)
    End Sub

    Public Function FilePath(db As String) As String
        Return Path.Combine(Folder, db & ".sqlite")
    End Function

    ''' <summary>master first (dbid 1), then the others by name from dbid 5.</summary>
    Public Function Names() As List(Of String)
        Dim list = Directory.GetFiles(Folder, "*.sqlite").Select(Function(f) Path.GetFileNameWithoutExtension(f)).
            Where(Function(n) Not n.Equals("master", StringComparison.OrdinalIgnoreCase)).
            OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase).ToList()
        If File.Exists(FilePath("master")) Then list.Insert(0, "master")
        Return list
    End Function

    Public Function Find(name As String) As String
        Return Names().FirstOrDefault(Function(n) n.Equals(name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function DbId(name As String) As Object
        Dim list = Names()
        Dim i = list.FindIndex(Function(n) n.Equals(name, StringComparison.OrdinalIgnoreCase))
        If i < 0 Then Return Nothing
        ' Ids here follow name order, so adding a database can shift the ids of the others,
        ' whereas SQL Server fixes each id at creation. Ids 2 to 4 are never given here.
        Return If(list(i) = "master", 1, i + 4)
    End Function

    Public Sub Create(name As String, failIfExists As Boolean)
        If Find(name) IsNot Nothing Then
            If failIfExists Then Throw New SqlFault(1801, "Database '" & name & "' already exists. Choose a different database name.")
            Return
        End If
        Open(name).Dispose()
    End Sub

    Public Function Open(db As String) As SqliteConnection
        Dim cn As New SqliteConnection("Data Source=" & FilePath(db) & ";Pooling=False")
        cn.Open()
        cn.CreateFunction(Of String, Object)("DB_ID", Function(n) DbId(n))
        Return cn
    End Function

    Public Function AddSession(s As Session) As Integer
        SyncLock Sessions
            nextSpid += 1
            Sessions(nextSpid) = s
            Return nextSpid
        End SyncLock
    End Function

    Public Sub RemoveSession(spid As Integer)
        SyncLock Sessions
            Sessions.Remove(spid)
        End SyncLock
    End Sub

    Public Function SessionList() As List(Of Session)
        SyncLock Sessions
            Return Sessions.Values.ToList()
        End SyncLock
    End Function
End Class

''' <summary>An error that goes back to the client as a TDS ERROR token.</summary>
Public Class SqlFault
    Inherits Exception
    Public ReadOnly Number As Integer
    Public ReadOnly Severity As Byte

    Public Sub New(number As Integer, message As String, Optional severity As Byte = 16)
        MyBase.New(message)
        Me.Number = number
        Me.Severity = severity
    End Sub
End Class
