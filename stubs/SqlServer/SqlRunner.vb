' SQL Server stand-in: runs a T-SQL batch on SQLite (Mono.Data.Sqlite) and returns the TDS
' tokens of its results. It bends only what the program sends and SQLite does not take: the
' [dbo]. prefix, IF [NOT] EXISTS (SELECT ...) ... ELSE ..., and 'dd/MMM/yyyy HH:mm:ss' date
' literals, which are stored as ISO text so that they read back as dates; a day, month and year
' literal in another language's month names or separators is refused, as SQL Server refuses it.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Class SqlRunner
    Private ReadOnly _db As SqliteConnection

    Public Sub New(file As String)
        _db = New SqliteConnection("Data Source=" & file)
        _db.Open()
    End Sub

    Public Sub RunScript(path As String)
        Using command As New SqliteCommand(Bend(IO.File.ReadAllText(path)), _db)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The batch's result sets and row counts, or SQLite's error as an SQL error.</summary>
    Public Function Run(sql As String) As Byte()
        Dim tokens As New TokenWriter()
        SyncLock _db
            Try
                Execute(sql, tokens)
            Catch ex As Exception
                ' Tokens already written for the batch are thrown away and only one error with an
                ' error DONE is sent, so results of statements before the failing one never reach
                ' the client, unlike SQL Server, which sends them.
                tokens = New TokenWriter()
                tokens.ErrorToken(ex.Message)
                tokens.Done(&H2, 0)
            End Try
        End SyncLock
        Return tokens.ToArray()
    End Function

    Private Sub Execute(sql As String, tokens As TokenWriter)
        ' Only an IF EXISTS or IF NOT EXISTS at the very start of the batch is taken apart; any
        ' other T-SQL IF goes to SQLite as written, and SQLite has no IF statement.
        Dim test = Regex.Match(sql, "^\s*IF\s+(NOT\s+)?EXISTS\s*\(", RegexOptions.IgnoreCase)
        If test.Success Then
            Dim open = test.Index + test.Length - 1
            Dim close = FindOutsideQuotes(sql, open, ")")
            Dim found As Boolean
            Using command As New SqliteCommand("SELECT EXISTS(" & Bend(sql.Substring(open + 1, close - open - 1)) & ")", _db)
                found = Convert.ToInt64(command.ExecuteScalar()) <> 0
            End Using
            If test.Groups(1).Success Then found = Not found
            Dim rest = sql.Substring(close + 1)
            Dim elseAt = FindOutsideQuotes(rest, 0, "ELSE")
            If found Then
                Execute(If(elseAt < 0, rest, rest.Substring(0, elseAt)), tokens)
            Else
                Execute(If(elseAt < 0, "", rest.Substring(elseAt + 4)), tokens)
            End If
            Return
        End If
        Dim results As New List(Of Tuple(Of String(), ColumnKind(), List(Of Object())))
        Dim affected As Integer
        Using command As New SqliteCommand(Bend(sql), _db)
            Using reader = command.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then results.Add(ReadAll(reader))
                Loop While reader.NextResult()
                reader.Close()
                affected = Math.Max(reader.RecordsAffected, 0)
            End Using
        End Using
        If results.Count = 0 Then
            ' A batch without result sets gets one DONE carrying SQLite's total row count, where
            ' SQL Server sends one DONE for each statement.
            tokens.Done(&H10, affected)
            Return
        End If
        For i = 0 To results.Count - 1
            tokens.ColMetadata(results(i).Item1, results(i).Item2)
            For Each row In results(i).Item3
                tokens.Row(row, results(i).Item2)
            Next
            tokens.Done(CUShort(If(i < results.Count - 1, &H11, &H10)), results(i).Item3.Count)
        Next
    End Sub

    Private Shared Function ReadAll(reader As SqliteDataReader) As Tuple(Of String(), ColumnKind(), List(Of Object()))
        Dim count = reader.FieldCount
        Dim names(count - 1) As String
        Dim kinds(count - 1) As ColumnKind
        For i = 0 To count - 1
            names(i) = reader.GetName(i)
            kinds(i) = KindOf(reader.GetDataTypeName(i), reader.GetFieldType(i))
        Next
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim row(count - 1) As Object
            For i = 0 To count - 1
                Try
                    row(i) = reader.GetValue(i)
                Catch ex As FormatException
                    row(i) = DBNull.Value
                End Try
            Next
            rows.Add(row)
        End While
        Return Tuple.Create(names, kinds, rows)
    End Function

    ''' <summary>The TDS type for a column, from its declared SQL type or else its value type.</summary>
    Private Shared Function KindOf(declared As String, fieldType As Type) As ColumnKind
        Dim t = If(declared, "").ToUpperInvariant()
        If t.Contains("CHAR") OrElse t.Contains("TEXT") Then Return ColumnKind.NVarChar
        If t.Contains("BIGINT") Then Return ColumnKind.BigInt
        If t.Contains("BIT") Then Return ColumnKind.Bit
        If t.Contains("INT") Then Return ColumnKind.Int
        If t.Contains("DATE") OrElse t.Contains("TIME") Then Return ColumnKind.DateTime
        If t.Contains("FLOA") OrElse t.Contains("REAL") OrElse t.Contains("DOUB") OrElse t.Contains("NUMERIC") OrElse t.Contains("DECIMAL") Then Return ColumnKind.Float
        If fieldType Is GetType(Long) OrElse fieldType Is GetType(Integer) Then Return ColumnKind.BigInt
        If fieldType Is GetType(Double) Then Return ColumnKind.Float
        If fieldType Is GetType(Boolean) Then Return ColumnKind.Bit
        If fieldType Is GetType(Date) Then Return ColumnKind.DateTime
        Return ColumnKind.NVarChar
    End Function

    ''' <summary>Index of the closing parenthesis that matches the one at start, or of the first
    ''' ELSE, counting only what stands outside quotes.</summary>
    Private Shared Function FindOutsideQuotes(sql As String, start As Integer, target As String) As Integer
        Dim depth = 0
        Dim quoted = False
        For i = start To sql.Length - 1
            Dim c = sql(i)
            If c = "'"c Then quoted = Not quoted
            If quoted Then Continue For
            If target = ")" Then
                If c = "("c Then depth += 1
                If c = ")"c Then depth -= 1
                If depth = 0 Then Return i
            ElseIf String.Compare(sql, i, "ELSE", 0, 4, StringComparison.OrdinalIgnoreCase) = 0 AndAlso
                    (i = 0 OrElse Not Char.IsLetterOrDigit(sql(i - 1))) AndAlso
                    (i + 4 >= sql.Length OrElse Not Char.IsLetterOrDigit(sql(i + 4))) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Private Shared Function Bend(sql As String) As String
        sql = Regex.Replace(sql, "\[dbo\]\.|\bdbo\.", "", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "'(\d{1,2}[/.-]\p{L}+\.?[/.-]\d{4} \d{1,2}:\d{2}:\d{2})'",
            Function(m)
                Dim value As Date
                If Date.TryParseExact(m.Groups(1).Value, "d/MMM/yyyy H:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, value) Then
                    Return "'" & value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
                End If
                Throw New FormatException("Conversion failed when converting date and/or time from character string.")
            End Function)
    End Function
End Class
