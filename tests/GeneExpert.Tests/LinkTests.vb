Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports Xunit

Public Class LinkTests
    <Fact>
    Public Sub AsServerTheAnalyserIsListedWhileConnected()
        Dim form = OpenForm()
        Try
            Dim host As String
            Using analyser As New TestAnalyser(15001)
                Assert.True(Pump(Function() form.hostsComboBox.Items.Count = 1))
                Assert.Equal(0, form.hostsComboBox.SelectedIndex)
                host = form.hostsComboBox.SelectedItem.ToString()
                Assert.Equal("127.0.0.1:" & CType(analyser.Client.Client.LocalEndPoint, IPEndPoint).Port, host)
                Assert.Equal("Information: Connection accepted from " & host, Messages(form)(0))
            End Using
            ' The form learns of the close through its message loop, hence Pump rather than an
            ' immediate check.
            Assert.True(Pump(Function() form.hostsComboBox.Items.Count = 0))
            Assert.Equal(-1, form.hostsComboBox.SelectedIndex)
            Assert.Equal("Information: Connection from " & host & " closed", Messages(form)(0))
        Finally
            CloseForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub AsServerAConnectionFromAnotherAddressThanAllowedIsRefused()
        Dim form = OpenForm()
        Try
            Using analyser As New TestAnalyser(15001, "127.0.0.2")
                Assert.Null(analyser.Send(ENQ, 1))
                Assert.Empty(form.hostsComboBox.Items)
                Assert.DoesNotContain(Messages(form), Function(m) m.StartsWith("Information: Connection accepted"))
            End Using
        Finally
            CloseForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub AsClientTheProgramConnectsAtStartAndAgainWhenTheAnalyserCloses()
        Dim form = OpenForm()
        Try
            ' Nothing listens on 15002 yet, so the connect made at start-up fails.
            Assert.True(Pump(Function() Messages(form).Contains("Information: Connection Failed to 127.0.0.1:15002")))
        Finally
            CloseForm(form)
        End Try
        Dim listener As New TcpListener(IPAddress.Loopback, 15002)
        listener.Start()
        form = OpenForm()
        Try
            Assert.True(Pump(Function() listener.Pending()))
            Using analyser As New TestAnalyser(listener.AcceptTcpClient())
                Assert.True(Pump(Function() Messages(form).Contains("Information: Connection accepted to 127.0.0.1:15002")))
                Assert.Equal(ACK, analyser.Send(ENQ))
                Assert.Equal("Sent to server: ACK", Messages(form)(0))
            End Using
            ' Closing the analyser's end makes the form connect again, which shows up as a second
            ' pending connection.
            Assert.True(Pump(Function() listener.Pending()))
            Using again = listener.AcceptTcpClient()
                ' Checked without pumping, as the close is expected to be logged before the
                ' reconnect is pending.
                Assert.Contains("Information: The connection was closed by the server", Messages(form))
                Assert.True(Pump(Function() Messages(form).Where(Function(m) m = "Information: Connection accepted to 127.0.0.1:15002").Count() = 2))
            End Using
        Finally
            CloseForm(form)
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AstmExchangeIsAcknowledgedAndLoggedNewestFirst()
        WithAnalyser(Sub(form, analyser)
            Assert.Equal(ACK, analyser.Send(ENQ))
            Dim frame1 = Frame(1, "H|\^&|||GeneXpert^ASTM" & vbCr, False)
            Assert.Equal(ACK, analyser.Send(frame1))
            Assert.Null(analyser.Send(EOT, 0.5))
            Assert.Equal({"Received from client : EOT", "Sent to client: ACK", "Received from client : " & frame1,
                          "Sent to client: ACK", "Received from client : ENQ"}, Messages(form).Take(5))

            ' Started before the send: it reads the frame on the analyser side and answers with
            ' byte 6 (ACK) while SendMessageToClient runs on the test thread.
            Dim received = Task.Run(Function()
                                        Dim buffer(99) As Byte
                                        Dim count = analyser.Client.GetStream().Read(buffer, 0, 100)
                                        analyser.Client.GetStream().Write({6}, 0, 1)
                                        Return New String(buffer.Take(count).Select(Function(b) ChrW(b)).ToArray())
                                    End Function)
            Assert.True(form.SendMessageToClient("Q|1"))
            ' No frame number here: the checksum sums Q, |, 1, CR and ETX, 81+124+49+13+3 = 270,
            ' and 270 mod 256 = 14, written 0E.
            Assert.Equal(STX & "Q|1" & vbCr & ETX & "0E" & vbCrLf, received.Result)

            For i = 1 To 30
                analyser.Send(ENQ)
            Next
            ' The 30 ENQs add 60 lines, yet the grid keeps only the 50 newest.
            Assert.Equal(50, Messages(form).Count)
            Assert.Equal("Sent to client: ACK", Messages(form)(0))
        End Sub)
    End Sub

    <Fact>
    Public Sub AMessageCutOverSeveralFramesIsJoinedBeforeItIsFiled()
        WithAnalyser(Sub(form, analyser)
            ' The cuts fall mid-record: frame 1 ends with "O|1" and frame 2 with "POSITIVE^", so
            ' no single frame holds the whole result.
            Dim message = ResultMessage("40001", "MRSA", "MRSA", "POSITIVE")
            Assert.Equal(ACK, analyser.Send(ENQ))
            Assert.Equal(ACK, analyser.Send(Frame(1, message.Substring(0, 30), False)))
            Assert.Equal(ACK, analyser.Send(Frame(2, message.Substring(30, 40), False)))
            Assert.Equal(ACK, analyser.Send(Frame(3, message.Substring(70), True), 20))
            ' Sample 40001 is looked up as 200000040001; a positive MRSA result files one isolate
            ' with an empty qualifier.
            Assert.Equal({"MRSA DNA detected|"}, IsolatesOf(200000040001))
        End Sub)
    End Sub

    <Fact>
    Public Sub EotAndEnqInOneChunkStartANewMessageAndDropThePartOne()
        WithAnalyser(Sub(form, analyser)
            Dim partOne = ResultMessage("40011", "MRSA", "MRSA", "POSITIVE")
            Assert.Equal(ACK, analyser.Send(ENQ))
            ' Frame 1 stops before the L terminator record and is not marked last.
            Assert.Equal(ACK, analyser.Send(Frame(1, partOne.Substring(0, partOne.IndexOf("L|")), False)))
            ' EOT and ENQ arrive in one read; the single ACK answers the ENQ that opens the second
            ' message.
            Assert.Equal(ACK, analyser.Send(EOT & ENQ))
            Assert.Equal(ACK, analyser.Send(Frame(1, ResultMessage("40012", "MRSA", "MRSA", "NEGATIVE"), True), 20))
            Assert.Equal({"MRSA DNA not detected|"}, IsolatesOf(200000040012))
            Assert.Empty(IsolatesOf(200000040011))
        End Sub)
    End Sub

    <Fact>
    Public Sub AResultRecordsRunTimeIsReadDayFirstWhateverTheCulture()
        Dim record As New ResultRecord
        ' The culture is set to en-US, whose dates are month first; 201910071231 must still give 7
        ' October 2019, 12:31.
        InCulture("en-US", Sub() record.Parse("R|1|MRSA|||POSITIVE|||||||201910071231|||^A"))
        Assert.Equal("07/Oct/2019 12:31:00", record.RunDateTime)
    End Sub

    <Fact>
    Public Sub ClosingTheWindowIsCancelledAndExitNeedsThePassword()
        Dim form = OpenForm()
        Try
            form.Close()
            System.Windows.Forms.Application.DoEvents()
            Assert.False(form.IsDisposed)
            Assert.True(form.Visible)
            ' Armed before the click, since the password prompt is modal and PerformClick returns
            ' only when it closes; the timer ticks inside the prompt's loop and enters a wrong
            ' password.
            AnswerNextDialog("wrong", True)
            form.mnuExit.PerformClick()
            Assert.True(form.Visible)
        Finally
            CloseForm(form)
        End Try
    End Sub
End Class
