' Stand-in for the phone that forwards SMS messages (a device, not rebuilt here): it does the phone's half
' of the exchange with UDPdemo. Usage: Phone.exe "SMS text" [host, default 127.0.0.1]
Public Module Phone

    Public Sub Main(ByVal args As String())
        Send(args(0), If(args.Length > 1, args(1), "127.0.0.1"))
    End Sub

    ' Announces a free TCP port to UDP port 4446 of host, answers the connection that comes back
    ' with the SMS text and returns what the program wrote first.
    Public Function Send(ByVal SMSText As String, ByVal host As String) As String
        Dim listener As New TcpListener(IPAddress.Any, 0)
        listener.Start()
        Dim announcement As Byte() = Encoding.ASCII.GetBytes(CType(listener.LocalEndpoint, IPEndPoint).Port.ToString())
        Using udp As New UdpClient()
            udp.Send(announcement, announcement.Length, host, 4446)
        End Using
        Using client As TcpClient = listener.AcceptTcpClient()
            listener.Stop()
            Dim stream As NetworkStream = client.GetStream()
            Dim received(99) As Byte
            Dim count As Integer = stream.Read(received, 0, received.Length)
            Dim sendBytes As Byte() = Encoding.ASCII.GetBytes(SMSText)
            stream.Write(sendBytes, 0, sendBytes.Length)
            Return Encoding.ASCII.GetString(received, 0, count)
        End Using
    End Function
End Module
