''' <summary>
''' Shows a splash screen whose progress bar advances on each timer tick. When the bar is full, the
''' form maximizes and starts a background listener on UDP port 4446 in multicast group 224.0.0.1.
''' Each datagram names, as ASCII digits, a TCP port on its sender. The form connects back to that
''' port, sends an acknowledgement, reads the reply text and hands it to the UI thread, which stacks
''' a numbered heading label and a message label down the form.
''' </summary>
Public Class Form1
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Used with Invoke so that DisplaySMS runs on the UI thread rather than on the listener
    ''' thread, since the labels belong to the form.
    ''' </summary>
    Private Delegate Sub UpdateDisplay(ByVal SMSfromPhone As String)
    Dim mcastSocket As System.Net.Sockets.Socket
    ''' <summary>
    ''' Set once at load and used as the wrap width for message labels.
    ''' </summary>
    Dim ScreenWidth As Integer

    'required by the Windows Form Designer
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objScreen As Screen

        objScreen = Screen.PrimaryScreen
        ScreenWidth = objScreen.Bounds.Right

    End Sub

    Public Sub DataGramThread()

        ' The listener binds to every local interface on this port, then joins the multicast group
        ' so that group traffic reaches the socket.
        Dim udpPort As Integer = 4446
        Dim bytes(99) As [Byte]

        mcastSocket = New System.Net.Sockets.Socket( _
                System.Net.Sockets.AddressFamily.InterNetwork, _
                System.Net.Sockets.SocketType.Dgram, _
                System.Net.Sockets.ProtocolType.Udp)

        Dim iep As System.Net.EndPoint = New System.Net.IPEndPoint(System.Net.IPAddress.Any, udpPort)
        mcastSocket.Bind(iep)

        Dim mcastAddress As System.Net.IPAddress = System.Net.IPAddress.Parse("224.0.0.1")
        Dim mcastOption As System.Net.Sockets.MulticastOption = New System.Net.Sockets.MulticastOption(mcastAddress)
        mcastSocket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.IP, System.Net.Sockets.SocketOptionName.AddMembership, mcastOption)

        ' ReceiveFrom overwrites this endpoint with the sender's address, which is later used as
        ' the TCP target.
        Dim tempRemoteEP As System.Net.EndPoint = New System.Net.IPEndPoint(System.Net.IPAddress.Any, 0)

        Try
            While 1 <> 0
                Try
                    ' Blocks until a datagram arrives. Only the first 100 bytes fit in the buffer.
                    Dim received As Integer = mcastSocket.ReceiveFrom(bytes, tempRemoteEP)
                    Dim port As Integer
                    Dim ipAddress As System.Net.IPAddress
                    ipAddress = CType(tempRemoteEP, System.Net.IPEndPoint).Address
                    ' A datagram that does not parse as a valid port is silently ignored.
                    ' TCPThread runs inline, so no new datagram is read until that connection
                    ' finishes.
                    If TryGetPort(bytes, received, port) Then
                        TCPThread(ipAddress, port)
                    End If
                Catch ex As System.Net.Sockets.SocketException
                End Try
            End While
        Catch ex As System.Exception
        End Try

    End Sub

    Private Function TryGetPort(ByVal data As [Byte](), ByVal count As Integer, ByRef port As Integer) As Boolean
        Try
            ' Trailing NUL padding is stripped before parsing. For example, "5000" becomes 5000,
            ' while text such as "abc" makes CInt throw, giving False.
            port = CInt(System.Text.Encoding.ASCII.GetString(data, 0, count).TrimEnd(ControlChars.NullChar))
        Catch ex As System.Exception
            Return False
        End Try
        ' Port 0 and anything above 65535 are rejected, so the accepted range is 1 to 65535.
        Return port > System.Net.IPEndPoint.MinPort AndAlso port <= System.Net.IPEndPoint.MaxPort
    End Function

    Public Sub TCPThread(ByVal smartPhoneAddress As System.Net.IPAddress, ByVal smartPhonePort As Integer)

        Dim tcpClient As System.Net.Sockets.TcpClient
        Dim receivedByteArray(1024) As [Byte]
        Dim SMSMessage As String
        Dim networkStream As System.Net.Sockets.NetworkStream
        Dim SMSdel As New UpdateDisplay(AddressOf Me.DisplaySMS)

        Try
            tcpClient = New System.Net.Sockets.TcpClient
            tcpClient.Connect(smartPhoneAddress, smartPhonePort)
            networkStream = tcpClient.GetStream()
            Dim sendBytes As [Byte]() = System.Text.Encoding.ASCII.GetBytes("Message received")
            networkStream.Write(sendBytes, 0, sendBytes.Length)
            Dim received As Integer = 0
            Dim count As Integer
            Do
                ' Reads until the peer closes (Read returns 0) or the 1025-byte buffer is full.
                ' Any longer text is cut off.
                count = networkStream.Read(receivedByteArray, received, receivedByteArray.Length - received)
                received += count
            Loop While count > 0 AndAlso received < receivedByteArray.Length
            SMSMessage = System.Text.Encoding.ASCII.GetString(receivedByteArray, 0, received)
            networkStream.Close()
            ' Invoke waits for the UI thread to add the labels before this call returns.
            Me.Invoke(SMSdel, SMSMessage)
        Catch ex As Exception
            If Not networkStream Is Nothing Then
                networkStream.Close()
            End If
            If Not tcpClient Is Nothing Then
                tcpClient.Close()
            End If
        End Try

    End Sub

    Public Sub DisplaySMS(ByVal SMSmessage As String)

        Dim objLabelBlock As New Label
        Dim objLabelSms As New Label

        Dim BlockGraphics As Graphics
        Dim SmsGraphics As Graphics

        Dim SmsFullSize As Size
        Dim NumberOfCR As Integer

        'display message count
        BlockGraphics = objLabelBlock.CreateGraphics()
        SmsGraphics = objLabelSms.CreateGraphics()

        ' messageCount and nextLabelTop are only changed here, on the UI thread, so successive
        ' messages stack without overlapping.
        messageCount += 1
        objLabelBlock.Font = New Font("Arial", 20)
        objLabelBlock.Text = "Message " & messageCount
        objLabelBlock.Location = New Point(15, nextLabelTop)
        Dim blockSize As Size = BlockGraphics.MeasureString(objLabelBlock.Text, objLabelBlock.Font).ToSize
        objLabelBlock.ClientSize = New Size(blockSize.Width + 10, blockSize.Height + 10)
        Me.Controls.Add(objLabelBlock)
        BlockGraphics.Dispose()
        nextLabelTop += objLabelBlock.Height

        ' display Sms message
        objLabelSms.Font = New Font("Arial", 20)
        objLabelSms.Text = SMSmessage
        objLabelSms.BackColor = Color.FromName("white")
        objLabelSms.Location = New Point(0, nextLabelTop)
        SmsFullSize = SmsGraphics.MeasureString(objLabelSms.Text, objLabelSms.Font).ToSize
        ' A message wider than the screen is given more rows. For a 2300-pixel message on a
        ' 1000-pixel screen, 2.3 rounds to 2, so the label is three text rows tall.
        If SmsFullSize.Width + 1 > ScreenWidth Then
            NumberOfCR = SmsFullSize.Width / ScreenWidth
            objLabelSms.ClientSize = New Size(ScreenWidth, SmsFullSize.Height * (NumberOfCR + 1))
        Else
            objLabelSms.ClientSize = New Size(SmsFullSize.Width + 1, SmsFullSize.Height)
        End If
        Me.Controls.Add(objLabelSms)
        SmsGraphics.Dispose()

        nextLabelTop += objLabelSms.Height

    End Sub

    Private Sub Form1_Closed(ByVal sender As Object, _
                ByVal e As System.EventArgs) Handles MyBase.Closed

        If Not mcastSocket Is Nothing Then
            ' Closing the socket releases the blocked ReceiveFrom on the listener thread.
            mcastSocket.Close()
        End If

    End Sub

    Dim messageCount As Integer
    Dim nextLabelTop As Integer

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        Dim t1 As New System.Threading.Thread(AddressOf Me.DataGramThread)
        ProgressBar1.Value = ProgressBar1.Value + 1
        ' The listener starts only once, on the tick that fills the bar. After that the timer is
        ' disabled, so the thread objects built on other ticks are never started. IsBackground
        ' lets the process exit while the thread is still blocked on receive.
        If ProgressBar1.Value = ProgressBar1.Maximum Then
            Me.WindowState = FormWindowState.Maximized
            Me.BackgroundImage = Nothing
            Me.FormBorderStyle = FormBorderStyle.Sizable
            Me.Timer1.Enabled = False
            Me.ProgressBar1.Visible = False
            t1.IsBackground = True
            t1.Start()
        End If

    End Sub
End Class
