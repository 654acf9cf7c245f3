' Stand-in for SQL Server: listens for TDS on TCP 1433 and answers the SQL Server Browser's
' instance request on UDP 1434, on loopback only. Usage: SqlServerStandIn <data folder>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program
    Public Server As Catalog

    Sub Main(args As String())
        Server = New Catalog(If(args.Length > 0, args(0), "sqldata"))
        Dim empty = Server.Names().Count = 0
        Server.Create("master", False)
        If empty Then
            Dim seed As New Session(Nothing)
            Dim failure = seed.Execute(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "seed.sql")), Nothing, False)
            If failure IsNot Nothing Then Console.Error.WriteLine("seed: " & failure)
            seed.Close()
        End If
        For Each address In {IPAddress.Loopback, IPAddress.IPv6Loopback}
            Try
                Dim listener As New TcpListener(address, 1433)
                listener.Start()
                Start(Sub() Accept(listener))
                Dim udp As New UdpClient(New IPEndPoint(address, 1434))
                Start(Sub() Browser(udp))
            Catch ex As SocketException
                Console.Error.WriteLine(address.ToString() & ": " & ex.Message)
            End Try
        Next
        Console.WriteLine("SQL Server stand-in ready, data in " & Server.Folder)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Private Sub Start(work As ThreadStart)
        Dim t As New Thread(work)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Accept(listener As TcpListener)
        While True
            Dim client = listener.AcceptTcpClient()
            Dim s As New Session(client)
            Start(AddressOf s.Run)
        End While
    End Sub

    ''' <summary>SSRP: a CLNT_UCAST_INST request (0x04 and the instance name) gets the TCP port.</summary>
    Private Sub Browser(udp As UdpClient)
        While True
            Dim remote As IPEndPoint = Nothing
            Dim request = udp.Receive(remote)
            If request.Length < 2 OrElse request(0) <> 4 Then Continue While
            Dim instance = Encoding.ASCII.GetString(request, 1, request.Length - 1).TrimEnd(ChrW(0))
            ' Any instance name gets an answer here, always with version 15.0.2000.5 and TCP port
            ' 1433, whereas the real Browser answers only for instances that are installed.
            Dim text = Encoding.ASCII.GetBytes("ServerName;" & Dns.GetHostName() & ";InstanceName;" & instance &
                                               ";IsClustered;No;Version;15.0.2000.5;tcp;1433;;")
            Dim answer(text.Length + 2) As Byte
            answer(0) = 5
            answer(1) = CByte(text.Length And 255)
            answer(2) = CByte(text.Length >> 8)
            text.CopyTo(answer, 3)
            udp.Send(answer, answer.Length, remote)
        End While
    End Sub
End Module
