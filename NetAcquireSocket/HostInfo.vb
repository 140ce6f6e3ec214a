''' <summary>
''' One remote end of a connection. ToString gives "address:port"; two HostInfo are Equal when they
''' name the same remote end.
''' </summary>
Public Class HostInfo
    Public ReadOnly Property Address As String
    Public ReadOnly Property Port As Integer
    Friend Property Client As TcpClient

    Public Sub New(address As String, port As Integer)
        Me.Address = address
        Me.Port = port
    End Sub

    Public Overrides Function ToString() As String
        Return Address & ":" & Port
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, HostInfo)
        Return other IsNot Nothing AndAlso other.Address = Address AndAlso other.Port = Port
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return ToString().GetHashCode()
    End Function
End Class

Public Class ConnectionEventArgs
    Inherits EventArgs
    Public ReadOnly Property Host As HostInfo

    Public Sub New(host As HostInfo)
        Me.Host = host
    End Sub
End Class

Public Class MessageReceivedEventArgs
    Inherits EventArgs
    Public ReadOnly Property Host As HostInfo
    ''' <summary>One chunk as read from the socket, one character per byte.</summary>
    Public ReadOnly Property Message As String

    Public Sub New(host As HostInfo, message As String)
        Me.Host = host
        Me.Message = message
    End Sub
End Class
