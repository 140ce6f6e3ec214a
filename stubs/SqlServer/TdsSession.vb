' SQL Server stand-in: one client connection. PRELOGIN (no TLS) and LOGIN7 (accepted without
' reading the credentials) in plain TDS, then MARS: SMP frames, each DATA frame holding one TDS
' packet of a session (SID). SQL batches go to SqlRunner; replies are cut into 4096-byte packets.
Imports System.Net.Sockets

Public Class TdsSession
    Private Const PacketSize As Integer = 4096
    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _runner As SqlRunner
    Private _lastClientSeq As UInteger
    Private ReadOnly _serverSeq As New Dictionary(Of Integer, UInteger)
    Private ReadOnly _pending As New Dictionary(Of Integer, MemoryStream)

    Public Sub New(client As TcpClient, runner As SqlRunner)
        _client = client
        _stream = client.GetStream()
        _runner = runner
    End Sub

    Public Sub Run()
        Try
            Do
                Dim first = _stream.ReadByte()
                If first < 0 Then Exit Do
                If first = &H53 Then
                    Dim header = ReadExact(15)
                    Dim flags = header(0)
                    Dim sid As Integer = BitConverter.ToUInt16(header, 1)
                    Dim length = CInt(BitConverter.ToUInt32(header, 3))
                    Dim payload = ReadExact(length - 16)
                    If (flags And &H8) <> 0 Then
                        _lastClientSeq = BitConverter.ToUInt32(header, 7)
                        HandlePacket(payload, sid)
                    End If
                Else
                    Dim header = ReadExact(7)
                    Dim length = header(1) * 256 + header(2)
                    Dim packet(length - 1) As Byte
                    packet(0) = CByte(first)
                    Array.Copy(header, 0, packet, 1, 7)
                    Array.Copy(ReadExact(length - 8), 0, packet, 8, length - 8)
                    HandlePacket(packet, -1)
                End If
            Loop
        Catch ex As Exception
        End Try
        _client.Close()
    End Sub

    Private Function ReadExact(count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done = 0
        While done < count
            Dim n = _stream.Read(buffer, done, count - done)
            If n <= 0 Then Throw New IOException("connection closed")
            done += n
        End While
        Return buffer
    End Function

    ''' <summary>One TDS packet (header included) of session sid, or -1 before MARS starts.</summary>
    Private Sub HandlePacket(packet As Byte(), sid As Integer)
        Dim endOfMessage = (packet(1) And &H1) <> 0
        Select Case packet(0)
            Case &H12 ' PRELOGIN: VERSION, ENCRYPTION not supported, INSTOPT, THREADID, MARS on
                Send({0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                      15, 0, 7, &HD0, 0, 0, 2, 0, 1}, sid)
            Case &H10 ' LOGIN7
                Dim tokens As New TokenWriter()
                tokens.LoginAck()
                tokens.Done(0, 0)
                Send(tokens.ToArray(), sid)
            Case &H1 ' SQL_BATCH: ALL_HEADERS, then the UTF-16 text, maybe over several packets
                If Not _pending.ContainsKey(sid) Then _pending(sid) = New MemoryStream()
                _pending(sid).Write(packet, 8, packet.Length - 8)
                If Not endOfMessage Then
                    If sid >= 0 Then SendFrame(&H2, sid, New Byte() {})
                    Return
                End If
                Dim data = _pending(sid).ToArray()
                _pending.Remove(sid)
                Dim skip = CInt(BitConverter.ToUInt32(data, 0))
                Send(_runner.Run(Encoding.Unicode.GetString(data, skip, data.Length - skip)), sid)
            Case &H6 ' ATTENTION
                Dim tokens As New TokenWriter()
                tokens.Done(&H20, 0)
                Send(tokens.ToArray(), sid)
        End Select
    End Sub

    ''' <summary>Sends a reply (packet type 4) in packets of at most PacketSize bytes.</summary>
    Private Sub Send(data As Byte(), sid As Integer)
        Dim offset = 0
        Dim packetId As Byte = 1
        Do
            Dim size = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last = offset + size >= data.Length
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = CByte(If(last, 1, 0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = packetId
            Array.Copy(data, offset, packet, 8, size)
            If sid < 0 Then _stream.Write(packet, 0, packet.Length) Else SendFrame(&H8, sid, packet)
            offset += size
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    ''' <summary>An SMP frame: DATA counts the session's sequence; the window stays 4 ahead of the client.</summary>
    Private Sub SendFrame(flags As Byte, sid As Integer, payload As Byte())
        Dim seq As UInteger = 0
        _serverSeq.TryGetValue(sid, seq)
        If flags = &H8 Then
            seq += 1UI
            _serverSeq(sid) = seq
        End If
        Dim frame(payload.Length + 15) As Byte
        frame(0) = &H53
        frame(1) = flags
        BitConverter.GetBytes(CUShort(sid)).CopyTo(frame, 2)
        BitConverter.GetBytes(CUInt(frame.Length)).CopyTo(frame, 4)
        BitConverter.GetBytes(seq).CopyTo(frame, 8)
        BitConverter.GetBytes(_lastClientSeq + 4UI).CopyTo(frame, 12)
        payload.CopyTo(frame, 16)
        _stream.Write(frame, 0, frame.Length)
    End Sub
End Class
