' SQL Server stand-in: writes TDS tokens (ENVCHANGE, LOGINACK, COLMETADATA, ROW, DONE, ERROR).
Public Enum ColumnKind
    NVarChar
    Int
    BigInt
    Float
    Bit
    DateTime
End Enum

Public Class TokenWriter
    Private ReadOnly _out As New MemoryStream()
    Private ReadOnly _w As New BinaryWriter(_out)

    Public Function ToArray() As Byte()
        _w.Flush()
        Return _out.ToArray()
    End Function

    Private Sub Text(value As String, lengthBytes As Integer)
        If lengthBytes = 1 Then _w.Write(CByte(value.Length)) Else _w.Write(CUShort(value.Length))
        _w.Write(Encoding.Unicode.GetBytes(value))
    End Sub

    Public Sub LoginAck()
        Const name As String = "SQL Server stand-in"
        ' ENVCHANGE 7 first: the server's collation (LCID 1033, as in the nvarchar columns), which
        ' SqlClient needs to find a column whose name is asked for in another letter case.
        _w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
        _w.Write(CByte(&HAD))
        _w.Write(CUShort(1 + 4 + 1 + name.Length * 2 + 4))
        _w.Write(CByte(1))
        _w.Write(New Byte() {&H74, 0, 0, 4})
        Text(name, 1)
        _w.Write(New Byte() {15, 0, 7, &HD0})
    End Sub

    Public Sub Done(status As UShort, count As Long)
        _w.Write(CByte(&HFD))
        _w.Write(status)
        _w.Write(CUShort(0))
        _w.Write(count)
    End Sub

    Public Sub ErrorToken(message As String)
        Const server As String = "standin"
        _w.Write(CByte(&HAA))
        _w.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4))
        _w.Write(50000)
        _w.Write(CByte(1))
        _w.Write(CByte(16))
        Text(message, 2)
        Text(server, 1)
        Text("", 1)
        _w.Write(1)
    End Sub

    Public Sub ColMetadata(names As String(), kinds As ColumnKind())
        _w.Write(CByte(&H81))
        _w.Write(CUShort(names.Length))
        For i = 0 To names.Length - 1
            _w.Write(0)
            _w.Write(CUShort(&H9))
            Select Case kinds(i)
                Case ColumnKind.NVarChar
                    _w.Write(CByte(&HE7))
                    ' Every text column is declared with the same 8000-byte length whatever its
                    ' SQLite type says, and Row cuts longer values to 8000 bytes, where SQL Server
                    ' reports each column's declared length.
                    _w.Write(CUShort(8000))
                    _w.Write(New Byte() {9, 4, &HD0, 0, &H34})
                Case ColumnKind.Int
                    _w.Write(New Byte() {&H26, 4})
                Case ColumnKind.BigInt
                    _w.Write(New Byte() {&H26, 8})
                Case ColumnKind.Float
                    _w.Write(New Byte() {&H6D, 8})
                Case ColumnKind.Bit
                    _w.Write(New Byte() {&H68, 1})
                Case ColumnKind.DateTime
                    _w.Write(New Byte() {&H6F, 8})
            End Select
            Text(names(i), 1)
        Next
    End Sub

    Public Sub Row(values As Object(), kinds As ColumnKind())
        _w.Write(CByte(&HD1))
        For i = 0 To values.Length - 1
            Dim value = values(i)
            If value Is Nothing OrElse value Is DBNull.Value Then
                If kinds(i) = ColumnKind.NVarChar Then _w.Write(CUShort(&HFFFF)) Else _w.Write(CByte(0))
                Continue For
            End If
            Select Case kinds(i)
                Case ColumnKind.NVarChar
                    Dim bytes = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                    If bytes.Length > 8000 Then ReDim Preserve bytes(7999)
                    _w.Write(CUShort(bytes.Length))
                    _w.Write(bytes)
                Case ColumnKind.Int
                    _w.Write(CByte(4))
                    _w.Write(Convert.ToInt32(value))
                Case ColumnKind.BigInt
                    _w.Write(CByte(8))
                    _w.Write(Convert.ToInt64(value))
                Case ColumnKind.Float
                    _w.Write(CByte(8))
                    _w.Write(Convert.ToDouble(value, Globalization.CultureInfo.InvariantCulture))
                Case ColumnKind.Bit
                    Dim text = TryCast(value, String)
                    _w.Write(CByte(1))
                    _w.Write(CByte(If(If(text Is Nothing, Convert.ToBoolean(value), text.Trim() = "1" OrElse text.Trim().ToUpperInvariant() = "TRUE"), 1, 0)))
                Case ColumnKind.DateTime
                    Dim d = If(TypeOf value Is Date, CDate(value), Date.Parse(value.ToString(), Globalization.CultureInfo.InvariantCulture))
                    _w.Write(CByte(8))
                    _w.Write((d.Date - New Date(1900, 1, 1)).Days)
                    _w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
            End Select
        Next
    End Sub
End Class
