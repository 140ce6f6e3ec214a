''' <summary>
''' Listens from its constructor on the address (empty means every local address) and port, and
''' keeps one connection per remote host. When RemoteServerName is set, a connection from any
''' other address is closed at once.
''' </summary>
Public Class MessageServer
    Inherits SocketEndpoint

    Private ReadOnly _listener As TcpListener
    Private ReadOnly _hosts As New List(Of HostInfo)

    Public Property RemoteServerName As String = ""

    Public Sub New(address As String, port As Integer)
        Try
            _listener = New TcpListener(If(String.IsNullOrEmpty(address), IPAddress.Any, IPAddress.Parse(address)), port)
            _listener.Start()
            StartThread(AddressOf AcceptLoop)
        Catch ex As Exception
            _listener = Nothing
        End Try
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim client = _listener.AcceptTcpClient()
                Dim remote = CType(client.Client.RemoteEndPoint, IPEndPoint)
                If Not String.IsNullOrEmpty(RemoteServerName) AndAlso remote.Address.ToString() <> RemoteServerName Then
                    client.Close()
                    Continue Do
                End If
                Dim host As New HostInfo(remote.Address.ToString(), remote.Port) With {.Client = client}
                SyncLock _hosts
                    _hosts.Add(host)
                End SyncLock
                OnAccepted(host)
                StartThread(Sub() ReadLoop(host))
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Sub Closed(host As HostInfo)
        SyncLock _hosts
            _hosts.Remove(host)
        End SyncLock
    End Sub

    ''' <summary>Sends the text to a connected host; False when it is not connected or the write fails.</summary>
    Public Function Send(host As HostInfo, text As String) As Boolean
        SyncLock _hosts
            host = _hosts.Find(Function(h) h.Equals(host))
        End SyncLock
        Return Write(host, text)
    End Function

    Public Overrides Sub Dispose()
        Disposed = True
        If _listener IsNot Nothing Then _listener.Stop()
        SyncLock _hosts
            For Each host In _hosts
                host.Client.Close()
            Next
        End SyncLock
    End Sub
End Class
