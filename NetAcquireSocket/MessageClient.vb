''' <summary>
''' One outgoing connection. Connect works in the background and ends in ConnectionAccepted or
''' ConnectionFailed; ConnectionClosed follows when the remote end closes.
''' </summary>
Public Class MessageClient
    Inherits SocketEndpoint

    Private ReadOnly _host As HostInfo

    Public Event ConnectionFailed As EventHandler(Of ConnectionEventArgs)

    Public Sub New(address As String, port As Integer)
        _host = New HostInfo(address, port)
    End Sub

    Public Sub Connect()
        StartThread(AddressOf ConnectAndRead)
    End Sub

    Private Sub ConnectAndRead()
        Try
            Dim client As New TcpClient()
            client.Connect(_host.Address, _host.Port)
            _host.Client = client
        Catch ex As Exception
            Raise(Sub() RaiseEvent ConnectionFailed(Me, New ConnectionEventArgs(_host)))
            Return
        End Try
        OnAccepted(_host)
        ReadLoop(_host)
    End Sub

    Public Function SendSocketMessage(text As String) As Boolean
        Return Write(_host, text)
    End Function

    Public Overrides Sub Dispose()
        Disposed = True
        If _host.Client IsNot Nothing Then _host.Client.Close()
    End Sub
End Class
