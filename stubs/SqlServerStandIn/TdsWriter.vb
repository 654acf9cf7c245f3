' Stand-in for SQL Server: builds the TDS tokens of a response and sends them as packets.
Imports System.IO
Imports System.Text

Public Class TdsWriter
    Public Const PacketSize As Integer = 4096
    Private ReadOnly buffer As New MemoryStream
    Private ReadOnly output As Stream
    Private packetId As Byte = 1

    Public Sub New(output As Stream)
        Me.output = output
    End Sub

    Public Sub B(value As Integer)
        buffer.WriteByte(CByte(value And 255))
    End Sub

    Public Sub U16(value As Integer)
        B(value) : B(value >> 8)
    End Sub

    Public Sub I32(value As Integer)
        buffer.Write(BitConverter.GetBytes(value), 0, 4)
    End Sub

    Public Sub I64(value As Long)
        buffer.Write(BitConverter.GetBytes(value), 0, 8)
    End Sub

    Public Sub Bytes(value As Byte())
        buffer.Write(value, 0, value.Length)
    End Sub

    Public Sub BVarChar(text As String)
        B(text.Length) : Bytes(Encoding.Unicode.GetBytes(text))
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        B(&HE3) : U16(3 + 2 * (newValue.Length + oldValue.Length))
        B(type) : BVarChar(newValue) : BVarChar(oldValue)
    End Sub

    ''' <summary>ERROR (0xAA) or INFO (0xAB) token.</summary>
    Public Sub Message(isError As Boolean, number As Integer, severity As Integer, text As String)
        ' The server name is fixed, and an empty procedure name and line number 1 are always sent.
        ' A real SQL Server reports its own instance name and the actual procedure and line.
        Const serverName As String = "STANDIN"
        B(If(isError, &HAA, &HAB))
        U16(4 + 1 + 1 + 2 + 2 * text.Length + 1 + 2 * serverName.Length + 1 + 4)
        I32(number) : B(1) : B(severity)
        U16(text.Length) : Bytes(Encoding.Unicode.GetBytes(text))
        BVarChar(serverName) : BVarChar("")
        I32(1)
    End Sub

    ''' <summary>DONE (0xFD), DONEPROC (0xFE) or DONEINPROC (0xFF).</summary>
    Public Sub Done(token As Integer, status As Integer, command As Integer, count As Long)
        B(token) : U16(status) : U16(command) : I64(count)
    End Sub

    ''' <summary>COLMETADATA and ROW tokens; a column is int when all its values are whole numbers, else nvarchar.</summary>
    Public Sub Rows(names As List(Of String), values As List(Of Object()))
        ' Column types come from the values, int or nvarchar, not from a table definition as in
        ' SQL Server. So an all-NULL column is always sent as nvarchar.
        Dim isInt(names.Count - 1) As Boolean
        For index = 0 To names.Count - 1
            Dim c = index
            isInt(c) = values.Any(Function(r) TypeOf r(c) Is Long) AndAlso values.All(Function(r) TypeOf r(c) Is Long OrElse IsDBNull(r(c)))
        Next
        B(&H81) : U16(names.Count)
        For c = 0 To names.Count - 1
            I32(0) : U16(1)
            If isInt(c) Then
                B(&H26) : B(4)
            Else
                B(&HE7) : U16(8000) : Bytes({&H11, &H4, &HD0, 0, 0})
            End If
            BVarChar(names(c))
        Next
        For Each row In values
            B(&HD1)
            For c = 0 To names.Count - 1
                If IsDBNull(row(c)) Then
                    If isInt(c) Then B(0) Else U16(&HFFFF)
                ElseIf isInt(c) Then
                    B(4) : I32(CInt(row(c)))
                Else
                    Dim text = Encoding.Unicode.GetBytes(Convert.ToString(row(c)))
                    U16(text.Length) : Bytes(text)
                End If
            Next
        Next
    End Sub

    ''' <summary>Sends what is buffered as tabular-result packets; the last packet of a response ends the message.</summary>
    Public Sub Flush(last As Boolean)
        Dim data = buffer.ToArray()
        buffer.SetLength(0)
        If output Is Nothing Then Return
        Dim offset = 0
        Do
            Dim size = Math.Min(PacketSize - 8, data.Length - offset)
            Dim final = last AndAlso offset + size = data.Length
            Dim header As Byte() = {4, CByte(If(final, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, packetId, 0}
            packetId = CByte((packetId + 1) And 255)
            output.Write(header, 0, 8)
            output.Write(data, offset, size)
            offset += size
        Loop While offset < data.Length
        output.Flush()
    End Sub
End Class
