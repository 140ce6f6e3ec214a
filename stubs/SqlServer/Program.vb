' SQL Server stand-in (no SQL Server runs here): listens on 127.0.0.1 at the given port, speaks
' enough TDS for SqlClient (see TdsSession) and runs each batch on SQLite (see SqlRunner).
' Usage: SqlServerStandIn PORT DATABASE-FILE [SCRIPT.sql ...]; the scripts run first, in order.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Function Main(args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServerStandIn PORT DATABASE-FILE [SCRIPT.sql ...]")
            Return 2
        End If
        Dim runner As New SqlRunner(args(1))
        For i = 2 To args.Length - 1
            runner.RunScript(args(i))
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient(), runner)
            Dim thread As New Thread(AddressOf session.Run)
            thread.IsBackground = True
            thread.Start()
        Loop
    End Function
End Module
