' All tests share UDP port 4446, so they stay in this one class and run one after another.
Public Class Form1Tests

    <Fact>
    Public Sub SplashEndsByItselfAndMessagesAreReceived()
        ' Each test runs on the thread that creates the form, so form controls are read directly
        ' and messages are pumped only through WaitFor.
        OnForm(Sub(form)
                   Dim progress As ProgressBar = form.Controls.OfType(Of ProgressBar)().Single()
                   ' The 15-second limit leaves room beyond the splash time, and the test also
                   ' requires the listening socket to be open before any phone announces itself.
                   Assert.True(WaitFor(Function() Not progress.Visible AndAlso PortTaken(), 15))
                   ' After the splash, the form is expected to have a normal resizable border and
                   ' no background picture.
                   Assert.Equal(FormBorderStyle.Sizable, form.FormBorderStyle)
                   Assert.Null(form.BackgroundImage)
                   Announce(form, "Welcome")
                   Assert.Equal("Message 1", Labels(form)(0).Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub PhoneIsAnsweredAndItsTextShown()
        OnForm(Sub(form)
                   StartListening(form)
                   Assert.Equal("Message received", Announce(form, "See you at noon"))
                   ' A text that reaches the program in two parts is shown whole.
                   Dim phone As New TcpListener(IPAddress.Loopback, 0)
                   phone.Start()
                   ' Only the receiving thread is run here, against a listener this test owns, so
                   ' the test can control how the text is split.
                   Task.Run(Sub() form.TCPThread(IPAddress.Loopback, CType(phone.LocalEndpoint, IPEndPoint).Port))
                   Using client As TcpClient = phone.AcceptTcpClient()
                       client.GetStream().Write(Encoding.ASCII.GetBytes("Lunch "), 0, 6)
                       ' The pause makes the two halves likely to arrive as separate reads, so the
                       ' program must join them before showing "Lunch at one".
                       Thread.Sleep(300)
                       client.GetStream().Write(Encoding.ASCII.GetBytes("at one"), 0, 6)
                   End Using
                   phone.Stop()
                   Assert.True(WaitFor(Function() Labels(form).Any(Function(label) label.Text = "Lunch at one")))
               End Sub)
    End Sub

    <Fact>
    Public Sub MessagesAreNumberedEachBelowTheLast()
        OnForm(Sub(form)
                   form.DisplaySMS("First")
                   form.DisplaySMS(New String("W"c, 400))
                   Dim shown As List(Of Label) = Labels(form)
                   ' Each message is expected to add a "Message n" header label and then its text
                   ' label, in the order the messages arrived.
                   Assert.Equal({"Message 1", "First", "Message 2"}, shown.Take(3).Select(Function(label) label.Text))
                   For i As Integer = 1 To 3
                       ' For i = 1 to 3, each label's top must be at or below the previous label's
                       ' bottom, so no two labels overlap.
                       Assert.True(shown(i).Top >= shown(i - 1).Bottom)
                   Next
                   ' The 400-character text is expected to span the screen width and wrap onto
                   ' more lines than "First", which makes that label taller.
                   Assert.Equal(Screen.PrimaryScreen.Bounds.Right, shown(3).Width)
                   Assert.True(shown(3).Height > shown(1).Height)
               End Sub)
    End Sub

    <Fact>
    Public Sub BadAnnouncementsAreSkipped()
        OnForm(Sub(form)
                   StartListening(form)
                   Dim nobody As New TcpListener(IPAddress.Loopback, 0)
                   nobody.Start()
                   nobody.Stop()
                   Using udp As New UdpClient()
                       ' The three announcements are not a number, a number above the highest port
                       ' 65535, and a port whose listener was already stopped, so connecting to it
                       ' fails.
                       For Each announcement As String In {"phone", "70000", CType(nobody.LocalEndpoint, IPEndPoint).Port.ToString()}
                           udp.Send(Encoding.ASCII.GetBytes(announcement), announcement.Length, "127.0.0.1", 4446)
                       Next
                   End Using
                   Announce(form, "Still listening")
                   Assert.Equal("Message 1", Labels(form)(0).Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub ClosingStopsListeningAndFreesThePort()
        Dim listening As Thread = Nothing
        OnForm(Sub(form) listening = StartListening(form))
        ' The form was closed by OnForm, so the listening thread must end by itself within 5
        ' seconds.
        Assert.True(listening.Join(5000))
        Assert.False(PortTaken())
    End Sub

    Private Shared Sub OnForm(ByVal test As Action(Of Form1))
        Dim form As New Form1()
        Try
            form.Show()
            test(form)
        Finally
            ' Closing in Finally releases port 4446 even when an assertion fails, so the next test
            ' can bind it.
            form.Close()
        End Try
    End Sub

    ' Starts the listening thread as the splash's last tick does, and waits until it holds port 4446.
    Private Shared Function StartListening(ByVal form As Form1) As Thread
        Dim listening As New Thread(AddressOf form.DataGramThread)
        listening.Start()
        Assert.True(WaitFor(AddressOf PortTaken))
        Return listening
    End Function

    ' The phone stand-in announces itself and sends the text; returns what the program wrote to the phone.
    Private Shared Function Announce(ByVal form As Form1, ByVal text As String) As String
        ' Phone.Send blocks until the program connects back, so it runs on another task while this
        ' thread keeps pumping messages.
        Dim sending As Task(Of String) = Task.Run(Function() Phone.Send(text, "127.0.0.1"))
        Assert.True(WaitFor(Function() sending.IsCompleted AndAlso Labels(form).Any(Function(label) label.Text = text)))
        Return sending.Result
    End Function

    Private Shared Function Labels(ByVal form As Form1) As List(Of Label)
        Return form.Controls.OfType(Of Label)().ToList()
    End Function

    Private Shared Function PortTaken() As Boolean
        ' Listeners from any process count, not only those of this form.
        Return NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveUdpListeners().Any(Function(endPoint) endPoint.Port = 4446)
    End Function

    ' Pumps the form's messages until the condition holds; the splash's timer needs 10 seconds of this.
    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 5) As Boolean
        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        While Not condition() AndAlso Date.Now < deadline
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        ' The condition is checked once more so that it counts even if it became true just as the
        ' deadline passed.
        Return condition()
    End Function
End Class
