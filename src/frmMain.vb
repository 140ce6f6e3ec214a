' Runs a desktop interface that trades framed laboratory messages over two TCP links: a listening
' server whose connected hosts appear in a combo box, and an outgoing client that rebuilds itself
' when the far end closes. Each received message is logged to a grid by UpdateInfo and passed to
' RxGeneExpert, which acknowledges it, joins continuation frames and splits the text into records.
' At a terminator record, the collected results go to ParseGeneExpert, which maps them per profile
' to test codes and stores isolates, comments or faeces rows. The send methods frame outgoing text
' and poll the ACK flag that the receive path sets.
Imports NetAcquireSocket
Partial Friend Class frmMain
    ''' <summary>
    ''' Set to True by any key press in the allowed-connection box, whether or not the text changes;
    ''' nothing here resets it.
    ''' </summary>
    Public blnSetAllowConnectionFrom As Boolean = False
    ''' <summary>
    ''' Listening socket for incoming connections. The loopback address and port here are only
    ''' starting values: frmMain_Load replaces the instance with one built from saved settings, and
    ''' because the field is WithEvents the server_ handlers follow the new instance.
    ''' </summary>
    Public WithEvents server As New MessageServer("127.0.0.1", 12345)
    ''' <summary>
    ''' Mirrors the items in hostsComboBox; entries are added and removed in the same connection
    ''' handlers, so the two stay in step.
    ''' </summary>
    Private ReadOnly hosts As New List(Of HostInfo)()
    ''' <summary>
    ''' Name of this machine, read once when the form is created.
    ''' </summary>
    Private ReadOnly host As String = Environment.MachineName
    ''' <summary>
    ''' Outgoing connection. frmMain_Load and client_ConnectionClosed both assign new instances, and
    ''' WithEvents keeps the client_ handlers attached to whichever instance is current.
    ''' </summary>
    Public WithEvents client As New MessageClient("127.0.0.1", 12346)
    Private WithEvents Button1 As Button
    ''' <summary>
    ''' True after client_ConnectionAccepted and False after client_ConnectionFailed;
    ''' client_ConnectionClosed does not change it.
    ''' </summary>
    Dim ClientConnected As Boolean
    ''' <summary>
    ''' RQ starts empty and is replaced when RxGeneExpertRequests reads a Q record.
    ''' </summary>
    Dim R As ResultRecord
    ''' <summary>
    ''' RxGeneExpertRequests reads RQ.SampleID both for its trace lines and to decide when the query
    ''' flag clears on EOT.
    ''' </summary>
    Dim RQ As New ResultRecord
    ''' <summary>
    ''' Replaced with a fresh, empty collection each time RxGeneExpert handles an L record.
    ''' </summary>
    Private Obs As New BusinessLogicLayer.SystemObjects.Observation.ObservationCollection
    Private Ob As New BusinessLogicLayer.SystemObjects.Observation
    Dim QSampleID As String = ""
    ''' <summary>
    ''' Text gathered from intermediate frames, the ones cut at ETB. RxGeneExpert puts it in front
    ''' of the final ETX frame. It is cleared on ENQ, on EOT or at an L record, so a final frame
    ''' without an L record leaves it in place.
    ''' </summary>
    Dim FullMessage As String = ""
    ''' <summary>
    ''' Every received message with trailing whitespace removed, joined in arrival order, including
    ''' ACK messages. It is written to the trace when a final frame arrives and is cleared at the
    ''' same points as FullMessage.
    ''' </summary>
    Dim FullMessageRaw As String = ""

    ''' <summary>
    ''' Messages read by the listening server come from a connected host, so the text is tagged
    ''' CLIENT and RxGeneExpert answers through SendMessageToClient. In these handlers Erl reports
    ''' the numeric statement label last passed, which is why the statements carry labels.
    ''' </summary>
    Private Sub server_MessageReceived(sender As Object, e As MessageReceivedEventArgs) Handles server.MessageReceived
10:     Try
20:         UpdateInfo(e.Message, "<", "Received from client ")
30:         RxGeneExpert(e.Message, "CLIENT")
40:
        Catch ex As Exception
50:         Dim strError As String = Err.Description
60:         Dim lngErrNo As Integer = Erl()
70:         ErrorLog.LogError("frmMain", "server_MessageReceived", lngErrNo, strError, "", "")
80:
        End Try

    End Sub


    ''' <summary>
    ''' Adds the new host to both the combo box and the hosts list. If nothing was selected, index 0
    ''' is chosen, so SendMessageToClient, which sends to the selected item, has a target as soon as
    ''' the first host connects. The status icon shows connected even when other hosts were already
    ''' attached.
    ''' </summary>
    Private Sub server_ConnectionAccepted(sender As Object, e As ConnectionEventArgs) Handles server.ConnectionAccepted
10:     Dim hostInfo = e.Host
20:     Try
30:         Me.hostsComboBox.Items.Add(hostInfo)
40:         If Me.hostsComboBox.SelectedItem Is Nothing Then
50:             Me.hostsComboBox.SelectedIndex = 0
60:
            End If
70:         Me.hosts.Add(hostInfo)
80:         UpdateInfo("Connection accepted from " & hostInfo.ToString, "!", "Information")
90:         Me.lblListenerStatus.Image = My.Resources.connected_48
100:
        Catch ex As Exception
110:        Dim strError As String = Err.Description
120:        Dim lngErrNo As Integer = Erl()
130:        ErrorLog.LogError("frmMain", "server_ConnectionAccepted", lngErrNo, strError, "", "")
140:
        End Try

    End Sub

    ''' <summary>
    ''' The index, and whether the closed host was the selected one, are read before Items.Remove,
    ''' because removal changes the selection. The status icon shows not connected after any host
    ''' closes, even if others remain.
    ''' </summary>
    Private Sub server_ConnectionClosed(sender As Object, e As ConnectionEventArgs) Handles server.ConnectionClosed
10:     Dim hostInfo = e.Host
20:     Dim index As Integer = Me.hostsComboBox.SelectedIndex
30:     Dim selectedHostClosed As Boolean = hostInfo.Equals(Me.hostsComboBox.SelectedItem)
40:     Try
50:         Me.hostsComboBox.Items.Remove(hostInfo)
60:         UpdateInfo(String.Format("Connection from {0} closed", hostInfo), "!", "Information")
70:         Me.hosts.Remove(hostInfo)
80:         If selectedHostClosed Then
90:             Dim count As Integer = Me.hostsComboBox.Items.Count
                ' No hosts are left, so the selection stays empty.
                If (count = 0) Then
100:
                Else
                    ' Keeps the selection at the same position, or one back if the removed host
                    ' was last. Three hosts with index 2 selected and closed: the count becomes 2,
                    ' equal to the index, so index 1 is chosen. With index 0 closed, the count of
                    ' 2 differs, so index 0 now points at the former second host.
                    If (count = index) Then
110:                    Me.hostsComboBox.SelectedIndex = index - 1
120:
                    Else
130:                    Me.hostsComboBox.SelectedIndex = index
140:
                    End If
                End If
            End If
150:        Me.lblListenerStatus.Image = My.Resources.notconnected_48
160:
        Catch ex As Exception
170:        Dim strError As String = Err.Description
180:        Dim lngErrNo As Integer = Erl()
190:        ErrorLog.LogError("frmMain", "server_ConnectionClosed", lngErrNo, strError, "", "")
200:
        End Try
    End Sub
    ''' <summary>
    ''' Marks the outgoing link down and shows the not-connected icon; no retry is started here.
    ''' </summary>
    Private Sub client_ConnectionFailed(sender As Object, e As ConnectionEventArgs) Handles client.ConnectionFailed
10:     Try
20:         Me.UpdateInfo("Connection Failed to " & e.Host.ToString, "!", "Information")
30:         ClientConnected = False
40:         Me.lblTalkerStatus.Image = My.Resources.notconnected_48
50:
        Catch ex As Exception
60:         Dim strError As String = Err.Description
70:         Dim lngErrNo As Integer = Erl()
80:         ErrorLog.LogError("frmMain", "client_ConnectionFailed", lngErrNo, strError, "", "")
90:
        End Try
    End Sub
    ''' <summary>
    ''' Marks the outgoing link up and shows the connected icon.
    ''' </summary>
    Private Sub client_ConnectionAccepted(sender As Object, e As ConnectionEventArgs) Handles client.ConnectionAccepted
10:     Try
20:         Dim hostInfo = e.Host
30:         Me.UpdateInfo("Connection accepted to " & hostInfo.ToString, "!", "Information")
40:         ClientConnected = True
50:         Me.lblTalkerStatus.Image = My.Resources.connected_48
60:
        Catch ex As Exception
70:         Dim strError As String = Err.Description
80:         Dim lngErrNo As Integer = Erl()
90:         ErrorLog.LogError("frmMain", "client_ConnectionAccepted", lngErrNo, strError, "", "")
100:
        End Try
    End Sub


    ''' <summary>
    ''' Messages read on the outgoing link are tagged SERVER, so RxGeneExpert replies through
    ''' SendMessageToServer.
    ''' </summary>
    Private Sub client_MessageReceived(sender As Object, e As MessageReceivedEventArgs) Handles client.MessageReceived
10:     Try
20:         UpdateInfo(e.Message, "<", "Received from server ")
30:         RxGeneExpert(e.Message, "SERVER")
40:
        Catch ex As Exception
50:         Dim strError As String = Err.Description
60:         Dim lngErrNo As Integer = Erl()
70:         ErrorLog.LogError("frmMain", "client_MessageReceived", lngErrNo, strError, "", "")
80:
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the outgoing link: the old client is disposed, and a new one is created from the
    ''' remote address and port boxes and connected at once. CInt throws on a non-numeric port box;
    ''' the error is logged and client stays the disposed instance. Assigning the WithEvents field
    ''' moves the client_ handlers to the new object.
    ''' </summary>
    Private Sub client_ConnectionClosed(sender As Object, e As ConnectionEventArgs) Handles client.ConnectionClosed
10:     Try
20:         UpdateInfo("The connection was closed by the server", "!", "Information")
30:         client.Dispose()
40:         Me.lblTalkerStatus.Image = My.Resources.notconnected_48
50:         client = New MessageClient(txtGeneExpertRemoteIPAddress.Text, CInt(txtGeneExpertRemotePort.Text))
60:         client.Connect()
70:
        Catch ex As Exception
80:         Dim strError As String = Err.Description
90:         Dim lngErrNo As Integer = Erl()
100:        ErrorLog.LogError("frmMain", "client_ConnectionClosed", lngErrNo, strError, "", "")
110:
        End Try
    End Sub
    ''' <summary>
    ''' Adds one row to the top of the message grid with a timestamp, the title and the text. The
    ''' icon is chosen by Direction: '&lt;' received, '&gt;' sent, '!' system.
    ''' </summary>
    Sub UpdateInfo(ByVal Message As String, ByVal Direction As String, Optional ByVal MessageTitle As String = "")
        ' Two-digit day, abbreviated month, two-digit year and 24-hour time, taken from the local
        ' clock.
        Dim MessageDateTime As String = Format(Now(), "dd/MMM/yy HH:mm:ss")
        Try
            ' A message that is exactly one of the single control constants is replaced by its
            ' name, so the grid shows readable text. Framed messages never match and are shown as
            ' they are, control characters included.
            Select Case Message
                Case ENQ
                    Message = "ENQ"
                Case ACK
                    Message = "ACK"
                Case NAK
                    Message = "NAK"
                Case EOT
                    Message = "EOT"
            End Select
            ' A Direction other than the three handled values adds no row.
            Select Case Direction
                Case "<"
                    gMessages.Rows.Insert(0, MessageDateTime, MessageTitle & ": " & Message, My.Resources.arrow_in)
                Case ">"
                    gMessages.Rows.Insert(0, MessageDateTime, MessageTitle & ": " & Message, My.Resources.arrow_out)
                Case "!"
                    gMessages.Rows.Insert(0, MessageDateTime, MessageTitle & ": " & Message, My.Resources.arrow_system)
            End Select
            ' Rows are inserted at index 0, so the last row is the oldest. When an insert brings
            ' the count to 51, that row is removed, which holds the grid at 50 entries.
            If gMessages.Rows.Count > 50 Then
                gMessages.Rows.RemoveAt(gMessages.Rows.Count - 1)
            End If
        Catch ex As Exception
            Dim strError As String = Err.Description
            Dim lngErrNo As Integer = Erl()
            ErrorLog.LogError("frmMain", "UpdateInfo", lngErrNo, strError, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Sends to the host selected in hostsComboBox. Anything other than the ENQ, EOT and ACK
    ''' constants is wrapped in a frame first. With waitforack, the method clears the shared
    ''' ReceivedACK flag and spins, calling DoEvents so socket events can run RxGeneExpert, which
    ''' sets the flag when an ACK arrives. It returns True on an ACK. It returns False once DateDiff
    ''' reports more than 2 seconds. Without the wait it returns True at once. A failed send adds a
    ''' system row and returns False.
    ''' </summary>
    Public Function SendMessageToClient(ByVal message As String, Optional ByVal waitforack As Boolean = True) As Boolean
10:     Try
20:
30:
40:         If message <> ENQ And message <> EOT And message <> ACK Then
                ' The checksum covers the body, the trailing CR and ETX, but not the leading STX.
                ' The frame sent is STX, body, CR, ETX, two checksum characters, then CR LF.
                Dim lngCheckSum As Long
                ' Taking the right two characters of '00' plus the hex text always gives two
                ' characters. A checksum of 10 gives 'A', padded to '00A', kept as '0A'. A
                ' checksum of 300 gives '12C', kept as '2C', so only the low byte survives.
                Dim strCheckSum As String
50:             lngCheckSum = CalcCheckSum(message & vbCr & ETX)
60:             strCheckSum = Strings.Right("00" & Hex(lngCheckSum), 2)
70:             message = STX & message & vbCr & ETX & strCheckSum & vbCrLf
80:
            End If
90:         Dim hostInfo As HostInfo = Me.hostsComboBox.SelectedItem
100:        If server.Send(hostInfo, message) Then
110:            UpdateInfo(message, ">", "Sent to client")
120:            If waitforack Then
130:                Dim dtmTic As Date = Now
140:                ReceivedACK = False
150:                Do Until ReceivedACK = True
160:                    System.Windows.Forms.Application.DoEvents()
170:                    If DateDiff(DateInterval.Second, dtmTic, Now) > 2 Then
180:                        Exit Do
                        End If
200:
                    Loop
210:                Return ReceivedACK
                Else
230:                Return True
                End If
            Else
270:            UpdateInfo("Error sending message to client", "!")
290:
300:            Return False
            End If
        Catch ex As Exception
320:        ErrorLog.LogError("frmMain", "SendMessageToClient", Err.Erl, Err.Description, "", "")
330:        Return False
        End Try
    End Function

    ''' <summary>
    ''' Same framing and ACK wait as SendMessageToClient, but sent over the outgoing client link. A
    ''' failed send returns False without adding a row to the message grid.
    ''' </summary>
    Public Function SendMessageToServer(ByVal message As String, Optional ByVal waitforack As Boolean = True) As Boolean
10:     Try
20:
30:         If message <> ENQ And message <> EOT And message <> ACK Then
                ' Same checksum rule as the client version: body plus CR and ETX, STX excluded.
                Dim lngCheckSum As Long
                Dim strCheckSum As String

40:             lngCheckSum = CalcCheckSum(message & vbCr & ETX)
50:             strCheckSum = Strings.Right("00" & Hex(lngCheckSum), 2)
60:             message = STX & message & vbCr & ETX & strCheckSum & vbCrLf
70:
            End If
80:         If client.SendSocketMessage(message) Then
90:             UpdateInfo(message, ">", "Sent to server")
100:            If waitforack Then
110:                Dim dtmTic = Now
120:                ReceivedACK = False
130:                Do Until ReceivedACK = True
140:                    System.Windows.Forms.Application.DoEvents()
150:                    If DateDiff(DateInterval.Second, dtmTic, Now) > 2 Then
160:                        Exit Do
                        End If
180:
                    Loop
190:                Return ReceivedACK
                Else
210:                Return True
                End If
            Else
240:            Return False
            End If
        Catch ex As Exception
280:        ErrorLog.LogError("frmMain", "SendMessageToServer", Err.Erl, Err.Description, "", "")
290:        Return False
        End Try
    End Function
    ''' <summary>
    ''' Handles one received message and acknowledges it on the link it came from. After a fixed
    ''' pause, control messages are matched first. Anything else is treated as a frame: the leading
    ''' STX and frame number are removed, text up to ETB is saved in FullMessage, and text up to ETX
    ''' is joined to it and split on CR into records. Records are read by their first letter.
    ''' Results sit in a local collection, and only the SampleID and ProfileName current at the L
    ''' record are passed to ParseGeneExpert. So the O, R and L records must all arrive within one
    ''' ETX-terminated message.
    ''' </summary>
    Public Sub RxGeneExpert(ByVal m As String, ByVal MessageReceivedFrom As String)
        ' Static, so the value survives between calls; a Q record sets it.
        Static blnQueryExpected As Boolean
10:     Dim lngMicroTimeOut As Long = 10000
        ' Start time in ticks for the pause below. A tick is 100 nanoseconds, so lngMicroTimeOut *
        ' 50 = 500,000 ticks holds each call for about 50 milliseconds on the UI thread before the
        ' message is handled.
        Dim dtmStartingTime As Long
20:     dtmStartingTime = Now().Ticks
30:     Dim RecordArray As String() = Nothing
50:     Dim RecordCollection As New Microsoft.VisualBasic.Collection
60:     Dim SampleID As String = ""
70:     Dim ProfileName As String = ""
80:     Try
90:         Do Until Now().Ticks >= (dtmStartingTime + (lngMicroTimeOut * 50))
            Loop
100:        FullMessageRaw = FullMessageRaw & m.TrimEnd
110:        Select Case m.TrimEnd
                ' Sets the flag that the send methods' wait loops poll; an ACK is not answered.
                Case ACK ' Received ACK
120:                LogTrace("(" & MessageReceivedFrom & ")R: " & m, "")
130:                ReceivedACK = True
140:
                ' Start of a transmission, whether ENQ arrives alone or straight after an EOT in
                ' the same read. It is acknowledged and both buffers are cleared, so text left
                ' from an unfinished earlier message is dropped.
                Case ENQ, EOT & ENQ ' Received New Message
150:                LogTrace("(" & MessageReceivedFrom & ")R: " & m, "")
160:                If (MessageReceivedFrom = "CLIENT") Then
170:                    SendMessageToClient(ACK, False)
180:
                    Else
190:                    SendMessageToServer(ACK, False)
200:
                    End If
210:                LogTrace("(" & MessageReceivedFrom & ")S: ACK", "")
220:                FullMessage = ""
                    ' Cleared after the ENQ has already been appended above, so the raw trace
                    ' starts empty for the new transmission.
                    FullMessageRaw = ""
230:
                ' End of transmission. It is not acknowledged, and both buffers are cleared, which
                ' drops any ETB text still waiting for a final frame.
                Case EOT
240:                LogTrace("(" & MessageReceivedFrom & ")R: " & m, "")
250:                FullMessage = ""
                    ' Same reset as for ENQ; results already handled at an L record are not
                    ' affected.
                    FullMessageRaw = ""
260:
                ' Framed data. A message that starts with STX loses two characters, the STX and
                ' the frame number, so '<STX>1H|...' leaves 'H|...'; otherwise only the first
                ' character is dropped. A message shorter than that throws; the error is logged
                ' and the frame is not acknowledged. Text that contains neither ETB nor ETX is
                ' discarded but still acknowledged. Every frame that gets through, intermediate or
                ' final, is acknowledged after handling on the link it came in on.
                Case Else ' Anything else GET THE MESSAGE
270:                If m.StartsWith(STX) Then
280:                    m = m.Substring(2)
290:
                    Else
300:                    m = m.Substring(1)
310:
                    End If
320:                If m.Contains(ETB) Then
330:                    m = m.Substring(0, m.IndexOf(ETB))
340:                    FullMessage = FullMessage & m
350:
                    ElseIf m.Contains(ETX) Then
360:                    m = m.Substring(0, m.IndexOf(ETX))
370:                    m = FullMessage & m
380:                    LogTrace(FullMessageRaw, "")
390:                    RecordArray = m.Split(vbCr)
400:                    For Each Record As String In RecordArray
410:                        Record = Record.Trim
420:                        LogTrace(Record, "")
430:                        Select Case Mid(Record, 1, 1)
                                ' Header records carry nothing used here.
                                Case "H"
440:
                                ' Fields are read with GetMessageComponent by field and component
                                ' index. A later O record in the same message replaces both
                                ' values, and all results collected so far are then passed on
                                ' under the later sample.
                                Case "O"
450:                                SampleID = GetMessageComponent(Record, 2, 0)
460:                                ProfileName = GetMessageComponent(Record, 4, 3)
470:
                                ' Splitting on '|' must give more than 8 parts, meaning at least 8
                                ' pipes, or the record is skipped without notice. Each kept record
                                ' gets a new ResultRecord stamped with the SampleID and
                                ' ProfileName current at that point; the shared field R is reused
                                ' to hold it.
                                Case "R"
480:                                If Record.Split("|").Count > 8 Then
490:                                    R = New ResultRecord
500:                                    R.SampleID = SampleID
510:                                    R.Analyser = ProfileName
520:                                    R.Code = GetMessageComponent(Record, 2, 3)
530:                                    R.Result = GetMessageComponent(Record, 3, 0)
540:                                    R.ValidatedBy = GetMessageComponent(Record, 10, 0)
550:                                    RecordCollection.Add(R)
560:
                                    End If
570:
                                ' Patient records are ignored.
                                Case "P"
580:
                                ' A query record only sets the static flag; no reply is built on
                                ' this path.
                                Case "Q"
590:                                blnQueryExpected = True
600:
                                ' Comment records are ignored.
                                Case "C"
610:
                                ' Terminator record. Results are processed only if at least one R
                                ' record was kept. The buffers, the order values and the Obs
                                ' collection are then reset for the next message, even when
                                ' processing logged an error.
                                Case "L"
620:                                If RecordCollection.Count > 0 Then
630:                                    ParseGeneExpert(SampleID, ProfileName, RecordCollection)
640:
                                    End If
650:                                FullMessage = ""
                                    ' Cleared here too, so the raw text traced for the next
                                    ' message starts fresh.
                                    FullMessageRaw = ""
660:                                SampleID = ""
670:                                ProfileName = ""
680:                                Obs = Nothing
690:                                Obs = New BusinessLogicLayer.SystemObjects.Observation.ObservationCollection
700:
                            End Select
                        Next
710:
                    End If
720:                If MessageReceivedFrom = "CLIENT" Then
730:                    SendMessageToClient(ACK, False)
740:
                    Else
750:                    SendMessageToServer(ACK, False)
760:
                    End If
770:                LogTrace("(" & MessageReceivedFrom & ")S: ACK", "")
780:
            End Select
790:
        Catch ex As Exception
800:
810:
820:        Dim lngErrNo As Integer = Erl()
830:        Dim strError As String = ex.Message
840:        ErrorLog.LogError("frmMain", "RxGeneExpert", lngErrNo, strError, "", "")
850:
        End Try

    End Sub
    ''' <summary>
    ''' Turns one sample's results into stored findings. The profile name is tested against
    ''' configured lists in a fixed order, and only the first list that matches runs, so a profile
    ''' listed twice takes the earlier branch. Each branch reduces the results to flags, picks a
    ''' mapping key, and sets strTestCode only when GetAnalyserTestCodeMapping returns True. A
    ''' missing mapping therefore leaves it empty and skips AddIsolate, and that is why strTestCode
    ''' is cleared between lookups. The C. difficile branch stores no isolate: it builds PCR text
    ''' from list entries and saves a faeces row under FSampleID, updating one if it exists.
    ''' </summary>
    Private Sub ParseGeneExpert(ByVal SampleID As String, ByVal ProfileName As String, ByVal ResultCollection As Microsoft.VisualBasic.Collection)
10:     Try
20:         Dim oCodeMapping As New BusinessLogicLayer.SystemObjects.AnalyserTestCodeMapping
30:         Dim strTestCode As String = ""
            ' The sample ID with MICROOFFSET added, used for comments and the faeces row. "12345"
            ' with the default offset becomes 200000012345. A non-numeric SampleID throws here, so
            ' nothing is stored. AddIsolate is passed the unoffset ID: AddIsolateBelriza adds the
            ' offset itself, and AddIsolateCalrito uses the ID as is.
50:         Dim FSampleID As String = (SampleID + CDbl(OptionSettings.GetOptionSetting("MICROOFFSET", "200000000000", ""))).ToString
60:         Dim oList As New BusinessLogicLayer.SystemObjects.List
70:         Dim blnInvalidResult As Boolean = False
80:         For Each Result As ResultRecord In ResultCollection
90:             If BusinessLogicLayer.SystemObjects.List.ListExistByName(Result.Result, "MicroResultsInvalid") Then
100:                blnInvalidResult = True
110:
                End If
120:
            Next
130:        If blnInvalidResult Then
140:            Select Case ProfileName.ToUpper()
                    ' The invalid check runs before any profile branch. If any result text is in
                    ' the MicroResultsInvalid list, nothing is stored and the method returns. Only
                    ' a profile whose upper-cased name is exactly SARS-COV-2 gets the configured
                    ' failure comment first; the configured lists used below are not consulted
                    ' here. An empty comment setting makes AddComment return without writing.
                    Case Is = "SARS-COV-2"
150:                    AddComment(FSampleID, OptionSettings.GetOptionSetting("SARSCV2FailedMicroCSComment", "", ""), "MicroCS", Now.ToString)
160:
                End Select
170:            Return
            End If
            'MRSA 
190:        If ItemExistsInTheList(ProfileName, "GeneXpertProfileMRSA") Then
200:            Dim blnMRSA As Boolean = False
210:            For Each Result As ResultRecord In ResultCollection
220:                If Result.Result.ToUpper = "POSITIVE" Or Result.Result.ToUpper = "DETECTED" Then
230:                    blnMRSA = True
240:
                    End If
250:
                Next
260:            If blnMRSA Then
270:                If oCodeMapping.GetAnalyserTestCodeMapping("MRSAND") Then strTestCode = oCodeMapping.NetAcquireTestCode
280:
                Else
290:                If oCodeMapping.GetAnalyserTestCodeMapping("NMR1") Then strTestCode = oCodeMapping.NetAcquireTestCode
300:
                End If
310:            If strTestCode <> "" Then AddIsolate(SampleID, strTestCode)
320:
            ElseIf ItemExistsInTheList(ProfileName, "GeneXpertProfileSARSCOV2") Then
330:            Dim blnSarsCoV2 As Boolean = False
340:            Dim blnSarsCoV2Ind As Boolean = False
350:            For Each Result As ResultRecord In ResultCollection
360:                If Result.Result.ToUpper = "POSITIVE" Or Result.Result.ToUpper = "DETECTED" Then
370:                    blnSarsCoV2 = True
380:
                    ElseIf Result.Result.ToUpper = "PRESUMPTIVE POSITIVE" Or Result.Result.ToUpper = "PRESUMPTIVE POS" Then
390:                    blnSarsCoV2 = True
400:                    blnSarsCoV2Ind = True
410:
                    End If
420:
                Next
430:            If blnSarsCoV2 Then
440:                If blnSarsCoV2Ind Then
450:                    If oCodeMapping.GetAnalyserTestCodeMapping("COV2IND") Then strTestCode = oCodeMapping.NetAcquireTestCode
460:                    If strTestCode <> "" Then
470:                        AddIsolate(SampleID, strTestCode, OptionSettings.GetOptionSetting("SARSCV2IndQualifier", "", ""))
480:                        AddComment(FSampleID, OptionSettings.GetOptionSetting("SARSCV2IndMicroCSComment", "", ""), "MicroCS", Now.ToString)
490:                        AddComment(FSampleID, OptionSettings.GetOptionSetting("SARSCV2IndMicroConsultantComment", "", ""), "MicroConsultant", Now.ToString)
500:
                        End If
510:
                    Else
520:                    If oCodeMapping.GetAnalyserTestCodeMapping("COV2POS") Then strTestCode = oCodeMapping.NetAcquireTestCode
530:                    If strTestCode <> "" Then
540:                        AddIsolate(SampleID, strTestCode, OptionSettings.GetOptionSetting("SARSCV2PosQualifier", "", ""))
550:                        AddComment(FSampleID, OptionSettings.GetOptionSetting("SARSCV2PosMicroCSComment", "", ""), "MicroCS", Now.ToString)
560:                        AddComment(FSampleID, OptionSettings.GetOptionSetting("SARSCV2PosMicroConsultantComment", "", ""), "MicroConsultant", Now.ToString)
570:
                        End If
580:
                    End If
590:
                Else
600:                If oCodeMapping.GetAnalyserTestCodeMapping("COV2NEG") Then strTestCode = oCodeMapping.NetAcquireTestCode
610:                If strTestCode <> "" Then
620:                    AddIsolate(SampleID, strTestCode, OptionSettings.GetOptionSetting("SARSCV2NegQualifier", "", ""))
630:                    AddComment(FSampleID, OptionSettings.GetOptionSetting("SARSCV2NegMicroCSComment", "", ""), "MicroCS", Now.ToString)
640:                    AddComment(FSampleID, OptionSettings.GetOptionSetting("SARSCV2NegMicroConsultantComment", "", ""), "MicroConsultant", Now.ToString)
650:
                    End If
660:
                End If
670:
            ElseIf ItemExistsInTheList(ProfileName, "GeneXpertProfileSARSCOV2PLUS") Then
680:            Dim blnSarsCoV2 As Boolean = False
690:            Dim blnSarsCoV2Ind As Boolean = False
700:            Dim blnFLUA As Boolean = False
710:            Dim blnFLUB As Boolean = False
720:            Dim blnRSV As Boolean = False
730:            For Each Result As ResultRecord In ResultCollection
740:                If Result.Code = "SARSCOV2" Or Result.Code = "SARS-CoV-2" Then
750:                    If Result.Result.ToUpper = "POSITIVE" Or Result.Result.ToUpper = "DETECTED" Then
760:                        blnSarsCoV2 = True
770:
                        ElseIf Result.Result.ToUpper = "PRESUMPTIVE POSITIVE" Or Result.Result.ToUpper = "PRESUMPTIVE POS" Then
780:                        blnSarsCoV2 = True
790:                        blnSarsCoV2Ind = True
800:
                        End If
810:
                    End If
820:
                Next

830:            If blnSarsCoV2 Then
840:                If blnSarsCoV2Ind Then
850:                    If oCodeMapping.GetAnalyserTestCodeMapping("COV2IND") Then strTestCode = oCodeMapping.NetAcquireTestCode
860:                    If strTestCode <> "" Then
870:                        AddIsolate(SampleID, strTestCode, OptionSettings.GetOptionSetting("SARSFLURSVPLUSIndQualifier", "", ""))
880:
                        End If
890:
                    Else
900:                    If oCodeMapping.GetAnalyserTestCodeMapping("COV2POS") Then strTestCode = oCodeMapping.NetAcquireTestCode
910:                    If strTestCode <> "" Then
920:                        AddIsolate(SampleID, strTestCode, OptionSettings.GetOptionSetting("SARSFLURSVPLUSPosQualifier", "", ""))
930:
                        End If
940:
                    End If
950:
                Else
960:                If oCodeMapping.GetAnalyserTestCodeMapping("COV2NEG") Then strTestCode = oCodeMapping.NetAcquireTestCode
970:                If strTestCode <> "" Then
980:                    AddIsolate(SampleID, strTestCode, OptionSettings.GetOptionSetting("SARSFLURSVPLUSNegQualifier", "", ""))
990:
                    End If
1000:
                End If
            ' Cleared so the flu and RSV lookups below cannot reuse the SARS-CoV-2 code. Flu and
            ' RSV count as positive only on POSITIVE or POS, not DETECTED. When all three are
            ' negative, a combined IABN mapping, if present, is stored once without a qualifier;
            ' otherwise separate IAN and IBN rows are stored, and RSVN always follows. With any
            ' positive, each virus gets its own positive or negative code. Negative comments are
            ' added only when SARS-CoV-2 is also negative, otherwise positive ones. Here they do
            ' not depend on any mapping being found.
            strTestCode = ""
1010:           For Each Result As ResultRecord In ResultCollection
1020:               If Result.Result.ToUpper = "POSITIVE" Or Result.Result.ToUpper = "POS" Then
1030:                   If Result.Code.ToUpper = "FLUA" Then
1040:                       blnFLUA = True
1050:
                        ElseIf Result.Code.ToUpper = "FLUB" Then
1060:                       blnFLUB = True
1070:
                        ElseIf Result.Code.ToUpper = "RSV" Then
1080:                       blnRSV = True
1090:
                        End If
1100:
                    End If
1110:
                Next
1120:           If blnFLUA = False And blnFLUB = False And blnRSV = False Then
1130:               If oCodeMapping.GetAnalyserTestCodeMapping("IABN") Then strTestCode = oCodeMapping.NetAcquireTestCode
1140:               If strTestCode = "" Then
1150:                   If oCodeMapping.GetAnalyserTestCodeMapping("IAN") Then strTestCode = oCodeMapping.NetAcquireTestCode
1160:                   If strTestCode <> "" Then AddIsolate(SampleID, strTestCode, OptionSettings.GetOptionSetting("SARSFLURSVPLUSNegQualifier", "", ""))
1170:                   strTestCode = ""
1180:                   If oCodeMapping.GetAnalyserTestCodeMapping("IBN") Then strTestCode = oCodeMapping.NetAcquireTestCode
1190:                   If strTestCode <> "" Then AddIsolate(SampleID, strTestCode, OptionSettings.GetOptionSetting("SARSFLURSVPLUSNegQualifier", "", ""))
1200:
                    Else
1210:                   AddIsolate(SampleID, strTestCode)
1220:
                    End If
1230:               strTestCode = ""
1240:               If oCodeMapping.GetAnalyserTestCodeMapping("RSVN") Then strTestCode = oCodeMapping.NetAcquireTestCode
1250:               If strTestCode <> "" Then AddIsolate(SampleID, strTestCode, OptionSettings.GetOptionSetting("SARSFLURSVPLUSNegQualifier", "", ""))
1260:               strTestCode = ""
1270:
                Else
1280:               If blnFLUA Then
1290:                   If oCodeMapping.GetAnalyserTestCodeMapping("IAP") Then strTestCode = oCodeMapping.NetAcquireTestCode
1300:                   If strTestCode <> "" Then AddIsolate(SampleID, strTestCode, OptionSettings.GetOptionSetting("SARSFLURSVPLUSPosQualifier", "", ""))
1310:
                    Else
1320:                   If oCodeMapping.GetAnalyserTestCodeMapping("IAN") Then strTestCode = oCodeMapping.NetAcquireTestCode
1330:                   If strTestCode <> "" Then AddIsolate(SampleID, strTestCode, OptionSettings.GetOptionSetting("SARSFLURSVPLUSNegQualifier", "", ""))
1340:
                    End If
1350:               strTestCode = ""
1360:               If blnFLUB Then
1370:                   If oCodeMapping.GetAnalyserTestCodeMapping("IBP") Then strTestCode = oCodeMapping.NetAcquireTestCode
1380:                   If strTestCode <> "" Then AddIsolate(SampleID, strTestCode, OptionSettings.GetOptionSetting("SARSFLURSVPLUSPosQualifier", "", ""))
1390:
                    Else
1400:                   If oCodeMapping.GetAnalyserTestCodeMapping("IBN") Then strTestCode = oCodeMapping.NetAcquireTestCode
1410:                   If strTestCode <> "" Then AddIsolate(SampleID, strTestCode, OptionSettings.GetOptionSetting("SARSFLURSVPLUSNegQualifier", "", ""))
1420:
                    End If
1430:               strTestCode = ""
1440:               If blnRSV Then
1450:                   If oCodeMapping.GetAnalyserTestCodeMapping("IRP") Then strTestCode = oCodeMapping.NetAcquireTestCode
1460:                   If strTestCode <> "" Then AddIsolate(SampleID, strTestCode, OptionSettings.GetOptionSetting("SARSFLURSVPLUSPosQualifier", "", ""))
1470:
                    Else
1480:                   If oCodeMapping.GetAnalyserTestCodeMapping("RSVN") Then strTestCode = oCodeMapping.NetAcquireTestCode
1490:                   If strTestCode <> "" Then AddIsolate(SampleID, strTestCode, OptionSettings.GetOptionSetting("SARSFLURSVPLUSNegQualifier", "", ""))
1500:
                    End If
1510:               strTestCode = ""
1520:
                End If
1530:           If blnFLUA = False And blnFLUB = False And blnRSV = False And blnSarsCoV2 = False Then
1540:               AddComment(FSampleID, OptionSettings.GetOptionSetting("SARSFLURSVPLUSNegMicroCSComment", "", ""), "MicroCS", Now.ToString)
1550:               AddComment(FSampleID, OptionSettings.GetOptionSetting("SARSFLURSVPLUSNegMicroConsultantComment", "", ""), "MicroConsultant", Now.ToString)
1560:
                Else
1570:               AddComment(FSampleID, OptionSettings.GetOptionSetting("SARSFLURSVPLUSPosMicroCSComment", "", ""), "MicroCS", Now.ToString)
1580:               AddComment(FSampleID, OptionSettings.GetOptionSetting("SARSFLURSVPLUSPosMicroConsultantComment", "", ""), "MicroConsultant", Now.ToString)
1590:
                End If
1600:
            ElseIf ItemExistsInTheList(ProfileName, "GeneXpertProfileCPESCREEN") Then
1610:           Dim blnCPESCREEN As Boolean = False
1620:           For Each Result As ResultRecord In ResultCollection
1630:               If Result.Result.ToUpper = "DETECTED" Then
1640:                   blnCPESCREEN = True
1650:
                    End If
1660:
                Next
1670:           If blnCPESCREEN Then
1680:               If oCodeMapping.GetAnalyserTestCodeMapping("PCR2") Then strTestCode = oCodeMapping.NetAcquireTestCode
1690:
                Else
1700:               If oCodeMapping.GetAnalyserTestCodeMapping("CFN") Then strTestCode = oCodeMapping.NetAcquireTestCode
1710:
                End If
1720:           If strTestCode <> "" Then AddIsolate(SampleID, strTestCode)
1730:

            ElseIf ItemExistsInTheList(ProfileName, "GeneXpertProfileFLUSCREEN") Then
1740:           Dim blnFLUA As Boolean = False
1750:           Dim blnFLUB As Boolean = False
1760:           Dim blnRSV As Boolean = False
1770:           For Each Result As ResultRecord In ResultCollection
1780:               If Result.Result.ToUpper = "POSITIVE" Or Result.Result.ToUpper = "POS" Then
1790:                   If Result.Code.ToUpper = "FLUA" Then
1800:                       blnFLUA = True
1810:
                        ElseIf Result.Code.ToUpper = "FLUB" Then
1820:                       blnFLUB = True
1830:
                        ElseIf Result.Code.ToUpper = "RSV" Then
1840:                       blnRSV = True
1850:
                        End If
1860:
                    End If
1870:
                Next
1880:           If blnFLUA = False And blnFLUB = False And blnRSV = False Then
1890:               If oCodeMapping.GetAnalyserTestCodeMapping("IABN") Then strTestCode = oCodeMapping.NetAcquireTestCode
1900:               If strTestCode = "" Then
1910:                   If oCodeMapping.GetAnalyserTestCodeMapping("IAN") Then strTestCode = oCodeMapping.NetAcquireTestCode
1920:                   If strTestCode <> "" Then AddIsolate(SampleID, strTestCode)
1930:                   strTestCode = ""
1940:                   If oCodeMapping.GetAnalyserTestCodeMapping("IBN") Then strTestCode = oCodeMapping.NetAcquireTestCode
1950:                   If strTestCode <> "" Then AddIsolate(SampleID, strTestCode)
1960:
                    Else
1970:                   AddIsolate(SampleID, strTestCode)
1980:
                    End If
1990:               strTestCode = ""
2000:               If oCodeMapping.GetAnalyserTestCodeMapping("RSVN") Then strTestCode = oCodeMapping.NetAcquireTestCode
2010:               If strTestCode <> "" Then AddIsolate(SampleID, strTestCode)
2020:
                Else
2030:               If blnFLUA Then
2040:                   If oCodeMapping.GetAnalyserTestCodeMapping("IAP") Then strTestCode = oCodeMapping.NetAcquireTestCode
2050:
                    Else
2060:                   If oCodeMapping.GetAnalyserTestCodeMapping("IAN") Then strTestCode = oCodeMapping.NetAcquireTestCode
2070:
                    End If
2080:               If strTestCode <> "" Then AddIsolate(SampleID, strTestCode)
2090:               strTestCode = ""
2100:               If blnFLUB Then
2110:                   If oCodeMapping.GetAnalyserTestCodeMapping("IBP") Then strTestCode = oCodeMapping.NetAcquireTestCode
2120:
                    Else
2130:                   If oCodeMapping.GetAnalyserTestCodeMapping("IBN") Then strTestCode = oCodeMapping.NetAcquireTestCode
2140:
                    End If
2150:               If strTestCode <> "" Then AddIsolate(SampleID, strTestCode)
2160:               strTestCode = ""
2170:               If blnRSV Then
2180:                   If oCodeMapping.GetAnalyserTestCodeMapping("IRP") Then strTestCode = oCodeMapping.NetAcquireTestCode
2190:
                    Else
2200:                   If oCodeMapping.GetAnalyserTestCodeMapping("RSVN") Then strTestCode = oCodeMapping.NetAcquireTestCode
2210:
                    End If
2220:               If strTestCode <> "" Then AddIsolate(SampleID, strTestCode)
2230:
                End If
2240:
            ElseIf ItemExistsInTheList(ProfileName, "GeneXpertProfileNOROVIRUS") Then
2250:           Dim blnNG1 As Boolean = False
2260:           Dim blnNG2 As Boolean = False
2270:           For Each Result As ResultRecord In ResultCollection
2280:               If Result.Result.ToUpper = "DETECTED" Then
2290:                   If Result.Code.ToUpper = "NG1" Then
2300:                       blnNG1 = True
2310:
                        ElseIf Result.Code.ToUpper = "NG2" Then
2320:                       blnNG2 = True
2330:
                        End If
2340:
                    End If
2350:
                Next
2360:           If blnNG1 = False And blnNG2 = False Then
2370:               If oCodeMapping.GetAnalyserTestCodeMapping("NN") Then strTestCode = oCodeMapping.NetAcquireTestCode
2380:
                ElseIf blnNG1 = True And blnNG2 = False Then
2390:               If oCodeMapping.GetAnalyserTestCodeMapping("NP1") Then strTestCode = oCodeMapping.NetAcquireTestCode
2400:
                ElseIf blnNG1 = False And blnNG2 = True Then
2410:               If oCodeMapping.GetAnalyserTestCodeMapping("NP2") Then strTestCode = oCodeMapping.NetAcquireTestCode
2420:
                ElseIf blnNG1 = True And blnNG2 = True Then
2430:               If oCodeMapping.GetAnalyserTestCodeMapping("NP12") Then strTestCode = oCodeMapping.NetAcquireTestCode
2440:
                End If
2450:           If strTestCode <> "" Then AddIsolate(SampleID, strTestCode)
2460:
            ElseIf ItemExistsInTheList(ProfileName, "GeneXpertProfileVRESCREEN") Then
2470:           Dim blnVanA As Boolean = False
2480:           Dim blnVanB As Boolean = False
2490:           For Each Result As ResultRecord In ResultCollection
2500:               If Result.Result.ToUpper = "DETECTED" Or Result.Result.ToUpper = "POSITIVE" Or Result.Result.ToUpper = "POS" Then
2510:                   If Result.Code = "vanA" Then
2520:                       blnVanA = True
2530:
                        ElseIf Result.Code = "vanB" Then
2540:                       blnVanB = True
2550:
                        End If
2560:
                    End If
2570:
                Next
2580:           If blnVanA = False And blnVanB = False Then
2590:               If oCodeMapping.GetAnalyserTestCodeMapping("VDN") Then strTestCode = oCodeMapping.NetAcquireTestCode
2600:               If strTestCode <> "" Then AddIsolate(SampleID, strTestCode)
2610:               strTestCode = ""
2620:
                ElseIf blnVanA = True And blnVanB = False Then
2630:               If oCodeMapping.GetAnalyserTestCodeMapping("PCR1") Then strTestCode = oCodeMapping.NetAcquireTestCode
2640:               If strTestCode <> "" Then AddIsolate(SampleID, strTestCode)
2650:               strTestCode = ""
2660:
                ElseIf blnVanA = False And blnVanB = True Then
2670:               If oCodeMapping.GetAnalyserTestCodeMapping("VDN") Then strTestCode = oCodeMapping.NetAcquireTestCode
2680:               If strTestCode <> "" Then AddIsolate(SampleID, strTestCode)
2690:               strTestCode = ""
2700:
                ElseIf blnVanA = True And blnVanB = True Then
2710:               If oCodeMapping.GetAnalyserTestCodeMapping("PCR1") Then strTestCode = oCodeMapping.NetAcquireTestCode
2720:               If strTestCode <> "" Then AddIsolate(SampleID, strTestCode)
2730:
                End If
2740:
            ElseIf ItemExistsInTheList(ProfileName, "GeneXpertProfileCDIFFSCREEN") Then
2750:           Dim blnPCR027 As Boolean = False, blnPCRBT As Boolean = False
2760:           Dim blnPCRTCD As Boolean = False

2770:           Dim StrPCR As String = ""
2780:           Dim StrPCRDetail As String = ""

2790:           Dim Faeces As New BusinessLogicLayer.SystemObjects.Faeces


2800:           For Each Result As ResultRecord In ResultCollection
2810:               If Result.Result.ToUpper = "DETECTED" Or Result.Result.ToUpper = "POSITIVE" Or Result.Result.ToUpper = "POS" Then
2820:                   If Result.Code = "027" Then
2830:                       blnPCR027 = True
2840:
                        ElseIf Result.Code = "BT" Then
2850:                       blnPCRBT = True
2860:
                        ElseIf Result.Code = "TCD" Then
2870:                       blnPCRTCD = True
2880:
                        End If
2890:
                    End If
2900:
                Next

2910:           If blnPCR027 = False And blnPCRBT = False And blnPCRTCD = False Then
2920:               If oCodeMapping.GetAnalyserTestCodeMapping("PCRNEG") Then strTestCode = oCodeMapping.NetAcquireTestCode
2930:               If strTestCode <> "" Then
2940:                   If oList.GetList(strTestCode, "CDIFFPCR") Then
2950:                       StrPCR = oList.Text
2960:                       If oList.Def <> "" Then
2970:                           StrPCR = StrPCR & "|" & oList.Def.Split("|")(1) & "|" & oList.Def.Split("|")(0)
2980:
                            End If
2990:
                        End If
3000:
                    End If
3010:               strTestCode = ""
3020:               If oCodeMapping.GetAnalyserTestCodeMapping("PCRDETNEG") Then strTestCode = oCodeMapping.NetAcquireTestCode
3030:               If strTestCode <> "" Then
3040:                   If oList.GetList(strTestCode, "CDIFFPCRDETAIL") Then
3050:                       StrPCRDetail = oList.Text
3060:
                        End If
3070:
                    End If
3080:
                Else
3090:               If oCodeMapping.GetAnalyserTestCodeMapping("PCRPOS") Then strTestCode = oCodeMapping.NetAcquireTestCode
3100:               If strTestCode <> "" Then
3110:                   If oList.GetList(strTestCode, "CDIFFPCR") Then
3120:                       StrPCR = oList.Text
3130:                       If oList.Def <> "" Then
3140:                           StrPCR = StrPCR & "|" & oList.Def.Split("|")(1) & "|" & oList.Def.Split("|")(0)
3150:
                            End If
3160:
                        End If
3170:
                    End If
3180:               strTestCode = ""
3190:               If blnPCR027 = True Then
3200:                   If oCodeMapping.GetAnalyserTestCodeMapping("PCRDET027") Then strTestCode = oCodeMapping.NetAcquireTestCode
3210:
                    Else
3220:                   If oCodeMapping.GetAnalyserTestCodeMapping("PCRDETNON027") Then strTestCode = oCodeMapping.NetAcquireTestCode
3230:
                    End If
3240:               If strTestCode <> "" Then
3250:                   If oList.GetList(strTestCode, "CDIFFPCRDETAIL") Then
3260:                       StrPCRDetail = oList.Text
3270:
                        End If
3280:
                    End If

3290:
                End If
3300:           If StrPCR <> "" Or StrPCRDetail <> "" Then
3310:               Faeces.SampleID = FSampleID
3320:               Faeces.PCR = StrPCR
3330:               Faeces.PCRDetail = StrPCRDetail
3340:               Faeces.DateTimeOfRecord = Now()
3350:               If BusinessLogicLayer.SystemObjects.Faeces.FaecesExists(FSampleID) Then
3360:                   Faeces.Save(BusinessLogicLayer.SystemObjects.Faeces.ESaveAction.ESaveActionUpdate)
3370:
                    Else
3380:                   Faeces.Save(BusinessLogicLayer.SystemObjects.Faeces.ESaveAction.ESaveActionAdd)
3390:
                    End If
3400:
                End If
3410:
            End If
3420:
        Catch ex As Exception
3430:       ErrorLog.LogError("frmMain", "ParseGeneExpert", Err.Erl, Err.Description, "", "")
3440:
        End Try
    End Sub
    ''' <summary>
    ''' Stores an isolate for the organism mapped from OrgCode, keyed by the SampleID without
    ''' offset. An unknown code stores nothing. If an isolate for that organism already exists, it
    ''' is replaced only when GetPrintValidLog finds no 'M' entry for the sample; otherwise the
    ''' existing row stays and nothing is added. New rows take the first free isolate number, a
    ''' fixed user name and the given run time. CDbl throws on a non-numeric SampleID, and the error
    ''' is logged. strSQL is never assigned, so the log entry carries an empty SQL field.
    ''' </summary>
    Private Sub AddIsolateCalrito(ByVal SampleID As String, ByVal OrgCode As String, ByVal Qualifier As String, ByVal RunDateTime As String)
10:     Dim strSQL As String = ""
20:     Dim blnAdd As Boolean = True
30:     Try
40:         Dim Isolate As New BusinessLogicLayer.SystemObjects.Isolate
50:         Dim PrintValidLog As New BusinessLogicLayer.SystemObjects.PrintValidLog
60:         Dim oOrganism As New BusinessLogicLayer.SystemObjects.Organism
70:         If oOrganism.GetOrganism(OrgCode) Then
80:             If BusinessLogicLayer.SystemObjects.Isolate.IsolateExists(CDbl(SampleID), oOrganism.Name) Then
90:                 blnAdd = False
100:                If Not PrintValidLog.GetPrintValidLog(SampleID, "M") Then
110:                    BusinessLogicLayer.SystemObjects.Isolate.Delete(SampleID, oOrganism.Name)
120:                    blnAdd = True
130:
                    End If
140:
                End If
150:            If blnAdd Then
160:                Isolate.SampleID = SampleID
170:                Isolate.IsolateNumber = BusinessLogicLayer.SystemObjects.IsolateBelriza.GetFirstFreeIsolateNumber(SampleID)
180:                Isolate.OrganismGroup = oOrganism.GroupName
190:                Isolate.OrganismName = oOrganism.Name
200:                Isolate.Qualifier = Qualifier
210:                Isolate.HealthLink = 0
220:                Isolate.UserName = "GeneXpert"
230:                Isolate.RecordDateTime = RunDateTime
240:                Isolate.Save(BusinessLogicLayer.SystemObjects.Isolate.ESaveAction.ESaveActionAdd)
250:
                End If
260:
            End If
270:
        Catch ex As Exception
280:        ErrorLog.LogError("frmMain", "AddIsolateCalrito", Err.Erl, Err.Description, strSQL, "")
290:
        End Try
    End Sub
    ''' <summary>
    ''' Adds the MICROOFFSET setting to SampleID the same way ParseGeneExpert builds FSampleID. For
    ''' a known organism, it then deletes any isolate row for that sample and organism before adding
    ''' a new one, so a re-run replaces earlier rows without any validation check. Single quotes in
    ''' the organism name are doubled to keep the SQL string literal intact. New rows have Valid,
    ''' NonReportable and Healthlink set to 0 or False and carry the current time. Errors are logged
    ''' under the name AddIsolate, the same as the dispatcher's.
    ''' </summary>
    Private Sub AddIsolateBelriza(ByVal SampleID As String, ByVal OrgCode As String, ByVal Qualifier As String)
10:     Try
20:         Dim oOrganism As New BusinessLogicLayer.SystemObjects.Organism
30:         Dim strSQL As String = ""
40:         Dim FullMSampleID As String = (SampleID + CDbl(OptionSettings.GetOptionSetting("MICROOFFSET", "200000000000", ""))).ToString
50:         If oOrganism.GetOrganism(OrgCode) Then
60:             strSQL = "DELETE FROM Isolates WHERE SampleID = " & FullMSampleID & " AND OrganismName = '" & Replace(oOrganism.Name, "'", "''") & "'"
70:             ExecuteNonQuery(CommandType.Text, strSQL)
80:             Dim objIsolate As New BusinessLogicLayer.SystemObjects.IsolateBelriza
90:             objIsolate.SampleID = FullMSampleID
100:            objIsolate.IsolateNumber = BusinessLogicLayer.SystemObjects.IsolateBelriza.GetFirstFreeIsolateNumber(FullMSampleID)
110:            objIsolate.OrganismGroup = oOrganism.GroupName
120:            objIsolate.OrganismName = oOrganism.Name
130:            objIsolate.Qualifier = Qualifier
140:            objIsolate.Valid = 0
150:            objIsolate.Healthlink = False
160:            objIsolate.NonReportable = 0
170:            objIsolate.RecordDateTime = Now()
180:            objIsolate.Save(BusinessLogicLayer.SystemObjects.IsolateBelriza.ESaveAction.ESaveActionAdd)
190:
            End If
200:
        Catch ex As Exception
210:        ErrorLog.LogError("frmMain", "AddIsolate", Err.Erl, Err.Description, "", "")
220:
        End Try
    End Sub
    ''' <summary>
    ''' Only a SiteName of "CALRITO" (any case) takes the Calrito path. Every other site goes to
    ''' AddIsolateBelriza.
    ''' </summary>
    Private Sub AddIsolate(ByVal SampleID As String, ByVal OrgCode As String, Optional ByVal Qualifier As String = "")
10:     Try
20:         If SiteName.ToUpper = "CALRITO" Then
30:             AddIsolateCalrito(SampleID, OrgCode, Qualifier, Now.ToString)
40:
            Else
50:             AddIsolateBelriza(SampleID, OrgCode, Qualifier)
60:
            End If
70:
        Catch ex As Exception
80:         ErrorLog.LogError("frmMain", "AddIsolate", Err.Erl, Err.Description, "", "")
90:
        End Try
    End Sub
    ''' <summary>
    ''' Writes a comment to the observation row for a sample and discipline. An empty comment does
    ''' nothing, so unset comment settings are skipped. An existing row gets the comment appended
    ''' after a space and trimmed, but only if its text does not already contain the comment as a
    ''' substring. So 'A' plus 'B' becomes 'A B', and sending 'B' again changes nothing. Without a
    ''' row, a new one is added with a fixed user name and RunDateTime. The local Obs hides the form
    ''' field of the same name.
    ''' </summary>
    Private Sub AddComment(ByVal SampleID As String, ByVal Comment As String, ByVal Discipline As String, ByVal RunDateTime As String)
10:     Try
20:         If Comment = "" Then Return
30:         Dim Obs = New BusinessLogicLayer.SystemObjects.Observation
40:         If Obs.GetObservation(SampleID, Discipline) Then
50:             If Not Obs.Comment.Contains(Comment) Then
60:                 Obs.Comment += " " & Comment
70:                 Obs.Comment = Obs.Comment.Trim
80:                 Obs.Save(BusinessLogicLayer.SystemObjects.Observation.ESaveAction.ESaveActionUpdate)
90:
                End If
100:
            Else
110:            Obs.SampleID = SampleID
120:            Obs.Discipline = Discipline
130:            Obs.Comment = Comment
140:            Obs.UserName = "GeneXpert"
150:            Obs.DateTimeOfRecord = RunDateTime
160:            Obs.Save(BusinessLogicLayer.SystemObjects.Observation.ESaveAction.ESaveActionAdd)
170:
            End If
180:
        Catch ex As Exception
190:        ErrorLog.LogError("frmMain", "AddComment", Err.Erl, Err.Description, "", "")
200:
        End Try
    End Sub
    ''' <summary>
    ''' Handles a message on the query path and always answers through SendMessageToServer, whatever
    ''' MessageReceivedFrom says. It pauses the same 50 milliseconds as RxGeneExpert. ENQ and framed
    ''' H, Q and L records are acknowledged, and ACK sets ReceivedACK. EOT is not acknowledged.
    ''' Frames without a leading STX, and framed records of any other type, get no ACK.
    ''' </summary>
    Public Sub RxGeneExpertRequests(ByVal m As String, ByVal MessageReceivedFrom As String)
        ' Static, so it survives between messages: a Q record sets it, and EOT clears it only once
        ' RQ has a non-empty SampleID.
        Static blnQueryExpected As Boolean
10:     Dim lngMicroTimeOut As Long = 10000
        ' Start time in ticks for the pause loop that follows.
        Dim dtmStartingTime As Long
20:     dtmStartingTime = Now().Ticks
50:     Try
60:         Do Until Now().Ticks >= (dtmStartingTime + (lngMicroTimeOut * 50))
            Loop
70:         Select Case m.TrimEnd
                ' Releases the wait loop in SendMessageToServer or SendMessageToClient.
                Case ACK ' Received ACK
80:                 LogTrace("(" & MessageReceivedFrom & ")R: " & m, "")
90:                 ReceivedACK = True
100:
                ' Only a bare ENQ starts a transmission here. An EOT and ENQ read together fall to
                ' the frame branch and are logged as having no STX.
                Case ENQ ' Received New Message
110:                LogTrace("(" & MessageReceivedFrom & ")R: " & m, "")
120:                SendMessageToServer(ACK, False)
130:                LogTrace("(" & MessageReceivedFrom & ")S: ACK", "")
140:
                ' EOT sends no ACK. The flag clears only when the parsed query gave a sample ID,
                ' so a query without one leaves the flag set.
                Case EOT
150:                LogTrace("(" & MessageReceivedFrom & ")R: " & m, "")
160:                If blnQueryExpected Then
170:                    If RQ.SampleID <> "" Then
180:
190:                        blnQueryExpected = False
200:
                        End If
210:
                    End If
220:
                ' Only the STX is removed here, so the frame number stays as the first character
                ' and the record type is read from the second: '<STX>1Q|...' becomes '1Q|...', and
                ' Mid$(m, 2, 1) gives 'Q'. If the text ends in CR, it is cut at its first CR, so
                ' anything after that CR is dropped.
                Case Else ' Anything else GET THE MESSAGE
230:                If Mid$(m, 1, 1) <> STX Then
240:                    LogTrace("(" & MessageReceivedFrom & ")R: ", "No STX received")
250:
                    Else
260:                    m = Mid$(m, 2)
270:                    If m.EndsWith(vbCr) Then m = Mid$(m, 1, m.IndexOf(vbCr))
280:                    Select Case Mid$(m, 2, 1)
                            ' Header: logged and acknowledged, with no other action.
                            Case Is = "H"
290:                            LogTrace("(" & MessageReceivedFrom & ")R: " & m, "")
300:                            SendMessageToServer(ACK, False)
310:                            LogTrace("(" & MessageReceivedFrom & ")S: ACK", "")
320:
                            ' RQ is replaced, not updated, so only the latest query is kept.
                            ' RQ.Parse reads it from the frame text, which still starts with the
                            ' frame number.
                            Case Is = "Q"
330:                            RQ = New ResultRecord
340:                            RQ.Parse(m)
350:                            blnQueryExpected = True
360:                            LogTrace("(" & MessageReceivedFrom & ")R: " & m, RQ.SampleID)
370:                            SendMessageToServer(ACK, False)
380:                            LogTrace("(" & MessageReceivedFrom & ")S: ACK", RQ.SampleID)
390:
                            ' Terminator: logged with the last query's sample ID and acknowledged.
                            Case Is = "L"
400:                            LogTrace("(" & MessageReceivedFrom & ")R: " & m, RQ.SampleID)
410:                            SendMessageToServer(ACK, False)
420:                            LogTrace("(" & MessageReceivedFrom & ")S: ACK", RQ.SampleID)
430:
                        End Select
440:
                    End If
450:
            End Select
460:
        Catch ex As Exception
470:
480:
490:        Dim lngErrNo As Integer = Erl()
500:        Dim strError As String = ex.Message
510:        ErrorLog.LogError("frmMain", "RxGeneExpertRequests", lngErrNo, strError, "", "")
520:
        End Try
    End Sub
    ''' <summary>
    ''' Cancels every close request, including the one made by mnuExit_Click, so closing the window
    ''' does not stop the interface.
    ''' </summary>
    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Exits only after the configured password is typed; the comparison ignores case. Cancelling
    ''' the prompt returns an empty string, which does not match, so nothing happens.
    ''' </summary>
    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click

        Dim strResponse As String = ""

        strResponse = InputBox("Password required to close interface!")
        If strResponse.ToUpper = "CHANGEME" Then
            ' Both sockets and the tray icon are disposed before leaving, so the icon does not
            ' stay in the notification area.
            Me.server.Dispose()
            Me.client.Dispose()
            Me.NotifyIcon1.Dispose()
            ' frmMain_FormClosing cancels this Close; the End statement that follows is what stops
            ' the process.
            Me.Close()
            End
        End If
    End Sub
    Private Sub txtAllowConnection_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtAllowConnection.KeyPress
        blnSetAllowConnectionFrom = True
    End Sub
    ''' <summary>
    ''' Loads settings and builds the live sockets after GetINI. Port boxes are filled through Val
    ''' and Format$, so a missing or non-numeric value shows as '0'. Only the remote port is clamped
    ''' to 1..65535: '70000' becomes '65535', and an empty setting becomes '0' and then '1'. The
    ''' outgoing client is built and connected only when the remote address is set. An install path
    ''' containing 'Test' shows the training label. Any exception is shown in a message box rather
    ''' than logged.
    ''' </summary>
    Private Sub frmMain_Load(eventSender As Object, eventArgs As EventArgs) Handles MyBase.Load
10:     Try
20:         GetINI()
30:         Me.Text = "NetAcquire - GeneExpert Interface - Version " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
40:         Me.txtGeneExpertLocalIPAddress.Text = OptionSettings.GetOptionSetting("GeneExpertLocalIPAddressB", "", "")
50:         Me.txtGeneExpertRemoteIPAddress.Text = OptionSettings.GetOptionSetting("GeneExpertRemoteIPAddressB", "", "")
60:         Me.txtAllowConnection.Text = OptionSettings.GetOptionSetting("GeneExpertAllowConnectionFromB", "", "")
70:         Me.txtGeneExpertLocalPort.Text = Format$(Val(OptionSettings.GetOptionSetting("GeneExpertLocalPortB", "", "")))
80:         Me.txtGeneExpertRemotePort.Text = Format$(Val(OptionSettings.GetOptionSetting("GeneExpertRemotePortB", "", "")))
90:         If Val(Me.txtGeneExpertRemotePort.Text) < 1 Then
                ' A remote port below 1, including the '0' from an empty setting, is raised to 1.
                Me.txtGeneExpertRemotePort.Text = "1"
            End If
100:        If Val(Me.txtGeneExpertRemotePort.Text) > 65535 Then
                ' Upper bound of the TCP port range.
                Me.txtGeneExpertRemotePort.Text = "65535"
            End If
110:        lngTimeOut = OptionSettings.GetOptionSetting("GeneExpertTimeOut", "10", "")
120:        Me.lblTimeOut.Text = lngTimeOut
130:        Me.txtHours.Text = OptionSettings.GetOptionSetting("GeneExpertEligibleHours", "48", "")
140:        lngEligibleHours = CInt(Me.txtHours.Text)
150:        Me.chkHB.Checked = OptionSettings.GetOptionSetting("GeneExpert_HeartBeatLIS2GeneExpert", 0, "")
160:        intMessageSendingDelay = OptionSettings.GetOptionSetting("GeneExpertMessagingSendingDelay", "5000", "")
170:        If InStr(My.Application.Info.DirectoryPath, "Test") > 0 Then
180:            Me.lblTraining.Visible = True
190:
            Else
200:            Me.lblTraining.Visible = False
210:
            End If
220:        server = New MessageServer(txtGeneExpertLocalIPAddress.Text, CInt(txtGeneExpertLocalPort.Text))
230:        server.RemoteServerName = txtAllowConnection.Text
240:        If Me.txtGeneExpertRemoteIPAddress.Text <> "" And Me.txtGeneExpertRemotePort.Text <> "" Then
250:            client = New MessageClient(txtGeneExpertRemoteIPAddress.Text, CInt(txtGeneExpertRemotePort.Text))
260:            client.Connect()
270:
            End If
280:
        Catch ex As Exception
290:        Dim strError As String = Err.Description
300:        Dim lngErrNo As Integer = Erl()
310:        MessageBox.Show("frmMain_Load " & lngErrNo & " " & strError)
320:
        End Try
    End Sub

    ''' <summary>
    ''' Saves the address, port and allowed-connection boxes under the same keys that frmMain_Load
    ''' reads. The sockets are not rebuilt here, which is why a restart is asked for. Timeout,
    ''' eligible hours and heartbeat are not saved by this menu.
    ''' </summary>
    Private Sub mnuSaveSettings_Click(sender As Object, e As EventArgs) Handles mnuSaveSettings.Click
10:     Try
20:         OptionSettings.SaveOptionSetting("GeneExpertLocalIPAddressB", Me.txtGeneExpertLocalIPAddress.Text, "")
30:         OptionSettings.SaveOptionSetting("GeneExpertLocalPortB", Me.txtGeneExpertLocalPort.Text, "")
40:         OptionSettings.SaveOptionSetting("GeneExpertRemoteIPAddressB", Me.txtGeneExpertRemoteIPAddress.Text, "")
50:         OptionSettings.SaveOptionSetting("GeneExpertRemotePortB", Me.txtGeneExpertRemotePort.Text, "")
60:         OptionSettings.SaveOptionSetting("GeneExpertAllowConnectionFromB", Me.txtAllowConnection.Text, "")
70:         MsgBox("Please restart application for new changes to take effect.", vbInformation)
80:
        Catch ex As Exception
90:         ErrorLog.LogError("frmMain", "mnuSaveSettings_Click", Err.Erl, Err.Description, "", "")
100:
        End Try
    End Sub
End Class
