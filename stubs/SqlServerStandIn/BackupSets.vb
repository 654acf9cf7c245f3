' Stand-in for SQL Server: a backup file holds one or more sets, each a whole SQLite database.
Imports System.IO
Imports Microsoft.Data.Sqlite

Public Class BackupSet
    Public Database As String
    Public Name As String
    Public Data As Byte()
End Class

Public Module BackupSets
    Private Const Marker As String = "SQL Server stand-in backup set"

    ''' <summary>BACKUP DATABASE: INIT starts the file anew, NOINIT adds the set after those there.</summary>
    Public Sub Append(path As String, database As String, name As String, init As Boolean)
        Dim copy = IO.Path.GetTempFileName()
        File.Delete(copy)
        Try
            Using cn = Server.Open(database), cmd = cn.CreateCommand()
                cmd.CommandText = "VACUUM INTO @copy"
                cmd.Parameters.AddWithValue("@copy", copy)
                cmd.ExecuteNonQuery()
            End Using
            ' Sets are written as a marker, the two names and a whole SQLite copy, which is a
            ' layout SQL Server itself cannot read.
            Using w As New BinaryWriter(New FileStream(path, If(init, FileMode.Create, FileMode.Append)))
                Dim data = File.ReadAllBytes(copy)
                w.Write(Marker) : w.Write(database) : w.Write(name) : w.Write(data.Length) : w.Write(data)
            End Using
        Finally
            File.Delete(copy)
        End Try
    End Sub

    Public Function Read(path As String) As List(Of BackupSet)
        Dim sets As New List(Of BackupSet)
        Using r As New BinaryReader(File.OpenRead(path))
            While r.BaseStream.Position < r.BaseStream.Length
                If r.ReadString() <> Marker Then Throw New SqlFault(3241, "The media family on device '" & path & "' is incorrectly formed.")
                sets.Add(New BackupSet With {.Database = r.ReadString(), .Name = r.ReadString(), .Data = r.ReadBytes(r.ReadInt32())})
            End While
        End Using
        Return sets
    End Function
End Module
