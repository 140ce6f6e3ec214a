''' <summary>
''' What MessageServer and MessageClient share: raising events on the creator's thread (the form's
''' UI thread, through its SynchronizationContext), the read loop of one connection, and sending.
''' </summary>
Public MustInherit Class SocketEndpoint
    Implements IDisposable

    ''' <summary>
    ''' Read when the instance is constructed, so events are posted to the creator's context; an
    ''' endpoint created where Current is Nothing raises its events straight on the socket threads.
    ''' </summary>
    Private ReadOnly _context As SynchronizationContext = SynchronizationContext.Current
    Protected Disposed As Boolean

    Public Event ConnectionAccepted As EventHandler(Of ConnectionEventArgs)
    Public Event ConnectionClosed As EventHandler(Of ConnectionEventArgs)
    Public Event MessageReceived As EventHandler(Of MessageReceivedEventArgs)

    Protected Sub Raise(action As Action)
        If Disposed Then Return
        If _context Is Nothing Then
            action()
        Else
            ' Disposed is checked again when the posted call runs, so an event queued before
            ' Dispose is dropped instead of reaching handlers afterwards.
            _context.Post(Sub(state) If Not Disposed Then action(), Nothing)
        End If
    End Sub

    Protected Sub OnAccepted(host As HostInfo)
        Raise(Sub() RaiseEvent ConnectionAccepted(Me, New ConnectionEventArgs(host)))
    End Sub

    ''' <summary>Reads until the remote end closes, raising MessageReceived for each chunk.</summary>
    Protected Sub ReadLoop(host As HostInfo)
        Dim buffer(8191) As Byte
        Try
            Dim stream = host.Client.GetStream()
            Do
                Dim count = stream.Read(buffer, 0, buffer.Length)
                If count <= 0 Then Exit Do
                Dim chars(count - 1) As Char
                For i = 0 To count - 1
                    ' Each byte becomes the character with the same code, so 0xE9 gives é and no
                    ' UTF-8 decoding happens; a chunk ends wherever Read returned, not at a
                    ' message boundary.
                    chars(i) = ChrW(buffer(i))
                Next
                Dim text As New String(chars)
                Raise(Sub() RaiseEvent MessageReceived(Me, New MessageReceivedEventArgs(host, text)))
            Loop
        Catch ex As Exception
        End Try
        ' Reached on a zero-byte read and on any exception alike; Closed runs before
        ' ConnectionClosed is raised, so a server's host list no longer holds the host when
        ' handlers see it.
        host.Client.Close()
        Closed(host)
        Raise(Sub() RaiseEvent ConnectionClosed(Me, New ConnectionEventArgs(host)))
    End Sub

    Protected Overridable Sub Closed(host As HostInfo)
    End Sub

    Protected Shared Function Write(host As HostInfo, text As String) As Boolean
        If host Is Nothing OrElse host.Client Is Nothing Then Return False
        Try
            Dim bytes(text.Length - 1) As Byte
            For i = 0 To text.Length - 1
                ' The reverse of ReadLoop's mapping: only the low byte of each character is kept,
                ' so ChrW(&H141) goes out as &H41.
                bytes(i) = CByte(AscW(text(i)) And &HFF)
            Next
            host.Client.GetStream().Write(bytes, 0, bytes.Length)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Protected Shared Sub StartThread(work As ThreadStart)
        Dim thread As New Thread(work)
        thread.IsBackground = True
        thread.Start()
    End Sub

    Public MustOverride Sub Dispose() Implements IDisposable.Dispose
End Class
