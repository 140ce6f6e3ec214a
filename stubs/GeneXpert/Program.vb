' Stand-in for a GeneXpert analyser (a device, not rebuilt): sends one result message, read from a
' file with one record per line, the way the ASTM low-level protocol does: ENQ, frames of at most
' 240 characters (STX, frame number, text, ETB or ETX on the last, checksum, CR LF), then EOT,
' waiting for ACK after the ENQ and after each frame. It prints each reply and exits 1 when one is
' missing or is not ACK.
' Usage: GeneXpertStandIn connect HOST PORT FILE    (the program listens: "NetAcquire As Server")
'        GeneXpertStandIn listen PORT FILE          (the program connects: "NetAcquire As Client")
Module Program
    Private Const MaxText As Integer = 240
    Private Const ReplyTimeout As Integer = 15000

    Function Main(args() As String) As Integer
        Dim client As TcpClient
        Dim file As String
        If args.Length = 4 AndAlso args(0) = "connect" Then
            client = New TcpClient(args(1), CInt(args(2)))
            file = args(3)
        ElseIf args.Length = 3 AndAlso args(0) = "listen" Then
            Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(1)))
            listener.Start()
            Console.WriteLine("waiting on 127.0.0.1:" & args(1))
            client = listener.AcceptTcpClient()
            listener.Stop()
            file = args(2)
        Else
            Console.Error.WriteLine("usage: GeneXpertStandIn connect HOST PORT FILE | listen PORT FILE")
            Return 2
        End If
        Console.WriteLine("connected to " & client.Client.RemoteEndPoint.ToString())
        Dim text = String.Join(vbCr, IO.File.ReadAllLines(file).Where(Function(l) l.Trim() <> "")) & vbCr
        Dim ok = SendAndWait(client, ChrW(5), "ENQ")
        Dim number = 1
        Dim offset = 0
        While ok AndAlso offset < text.Length
            Dim part = text.Substring(offset, Math.Min(MaxText, text.Length - offset))
            offset += part.Length
            Dim body = (number Mod 8).ToString() & part & If(offset < text.Length, ChrW(23), ChrW(3))
            Dim sum = body.Sum(Function(c) AscW(c)) Mod 256
            ok = SendAndWait(client, ChrW(2) & body & sum.ToString("X2") & vbCrLf, "frame " & (number Mod 8))
            number += 1
        End While
        Send(client, ChrW(4))
        Console.WriteLine("sent EOT")
        client.Close()
        Return If(ok, 0, 1)
    End Function

    Private Sub Send(client As TcpClient, text As String)
        Dim bytes = Encoding.GetEncoding(28591).GetBytes(text)
        client.GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    Private Function SendAndWait(client As TcpClient, text As String, what As String) As Boolean
        Send(client, text)
        client.ReceiveTimeout = ReplyTimeout
        Dim buffer(255) As Byte
        Dim count As Integer
        Try
            count = client.GetStream().Read(buffer, 0, buffer.Length)
        Catch ex As IOException
            count = 0
        End Try
        Dim reply = If(count = 0, "no reply", If(buffer(0) = 6, "ACK", If(buffer(0) = 21, "NAK", "unexpected reply")))
        Console.WriteLine("sent " & what & ", got " & reply)
        Return reply = "ACK"
    End Function
End Module
