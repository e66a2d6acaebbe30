' Stand-in for Microsoft SQL Server for this project's tests and runs: a small TDS server over SQLite.
' This file is the entry point: `mono TdsServer.exe INSTANCE PORT DATAFOLDER` listens for TDS on
' 127.0.0.1:PORT and answers the SQL Server Resolution Protocol (MC-SQLR) on UDP 127.0.0.1:1434, so
' that "localhost\INSTANCE" in a connection string finds the port.

Public Module Program

    Public Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: mono TdsServer.exe INSTANCE PORT DATAFOLDER")
            Return 2
        End If
        Dim instance = args(0)
        Dim port = Integer.Parse(args(1), CultureInfo.InvariantCulture)
        Dim dataDir = Path.GetFullPath(args(2))
        Directory.CreateDirectory(dataDir)
        SqlEngine.RegisterFunctions()

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim ssrp As New Thread(Sub() RunSsrp(instance, port)) With {.IsBackground = True}
        ssrp.Start()
        Console.WriteLine("TdsServer: instance {0} on 127.0.0.1:{1}, databases in {2}", instance, port, dataDir)

        Dim serverName = Dns.GetHostName() & "\" & instance
        Dim spid = 50
        Do
            Dim client = listener.AcceptTcpClient()
            spid += 1
            Dim session As New TdsSession(client, dataDir, serverName, spid)
            Dim t As New Thread(AddressOf session.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    ''' <summary>MC-SQLR: CLNT_UCAST_INST (0x04 + instance name) gets SVR_RESP (0x05, length, text) when the
    ''' name is ours; CLNT_BCAST_EX / CLNT_UCAST_EX (0x02 / 0x03) get it always.</summary>
    Private Sub RunSsrp(instance As String, port As Integer)
        Dim udp As UdpClient
        Try
            udp = New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
        Catch ex As SocketException
            Console.WriteLine("TdsServer: cannot listen on UDP 127.0.0.1:1434 ({0}); use localhost,{1} instead of localhost\{2}", ex.Message, port, instance)
            Return
        End Try
        Dim text = String.Format("ServerName;{0};InstanceName;{1};IsClustered;No;Version;14.0.1000.169;tcp;{2};;", Dns.GetHostName(), instance, port)
        Dim data = Encoding.ASCII.GetBytes(text)
        Dim response(data.Length + 2) As Byte
        response(0) = 5
        response(1) = CByte(data.Length And 255)
        response(2) = CByte(data.Length >> 8)
        Buffer.BlockCopy(data, 0, response, 3, data.Length)
        Do
            Try
                Dim remote As New IPEndPoint(IPAddress.Any, 0)
                Dim request = udp.Receive(remote)
                If request.Length = 0 Then Continue Do
                If request(0) = 4 Then
                    Dim wanted = Encoding.ASCII.GetString(request, 1, request.Length - 1).TrimEnd(ChrW(0)).Trim()
                    If Not String.Equals(wanted, instance, StringComparison.OrdinalIgnoreCase) Then Continue Do
                ElseIf request(0) <> 2 AndAlso request(0) <> 3 Then
                    Continue Do
                End If
                udp.Send(response, response.Length, remote)
            Catch ex As SocketException
            End Try
        Loop
    End Sub
End Module
