' Writes a diagnostic message to the TraceGeneExpert table with a timestamp, the analyser name and
' an optional sample ID. LogTrace opens its own OLE DB connection from CnxnString for each message
' and passes any failure to ErrorLog.LogError.
Imports System.Data.OleDb

Module modTrace

    ''' <summary>
    ''' An omitted SampleID is stored as an empty string.
    ''' </summary>
    Public Sub LogTrace(ByVal strTraceMessage As String, Optional ByVal SampleID As String = "")
10:
        Dim strSQL As String = ""
        Dim cnxnLogTrace As OleDbConnection	'http://www.connectionstrings.com/
        Dim cmdLogTrace As OleDbCommand
20:
        Try
30:
            ' The message is cut to 3980 characters before quotes are doubled. The month
            ' abbreviation in DateTime is English, whatever the culture.
            strSQL = "INSERT INTO TraceGeneExpert (" & _
                "    Trace, DateTime, Analyser, SampleID ) " & _
                "  VALUES  (" & _
                "'" & AddTicks(Left(strTraceMessage, 3980)) & "', " & _
                "'" & Now.ToString("dd/MMM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "', " & _
                "          'GeneExpert', " & _
                "           '" & Replace(SampleID, "'", "''") & "') "
40:
            ' A new connection is made for each message and disposed in Finally, even when the
            ' insert fails.
            cnxnLogTrace = New OleDbConnection(CnxnString)
            Try
50:
                cmdLogTrace = New OleDbCommand(strSQL, cnxnLogTrace)
60:
                cnxnLogTrace.Open()
70:
                cmdLogTrace.ExecuteNonQuery()
80:
            Finally
                If Not cnxnLogTrace Is Nothing Then cnxnLogTrace.Dispose()
            End Try
90:
        Catch ex As Exception
100:
            Dim strError As String = Err.Description
110:
            Dim lngErl = Erl
120:
            ' LogError does not call LogTrace and drops its own failures, so a failed trace ends
            ' here.
            ErrorLog.LogError("modTrace.vb", "LogTrace", lngErl, strError, strSQL)
130:
        End Try
    End Sub


End Module
