' Records an application error as one row per code location in the ErrorLog table, counting
' repeats instead of adding new rows. LogError shortens and quote-doubles the error text, builds
' one SQL batch that inserts a first occurrence or updates the existing row, and runs it on its
' own OLE DB connection built from CnxnString. Every exception inside it is caught and dropped, so
' a failed log write never raises into the caller's own Catch block.
Imports System.Data.OleDb

Module ErrorLog
    ''' <summary>
    ''' A row is identified by ModuleName, ProcedureName, ErrorLineNumber, AppName and AppVersion,
    ''' and callers pass Erl as ErrorLineNumber.
    ''' </summary>
    Public Sub LogError(ModuleName As String,
                        ProcedureName As String,
                        ErrorLineNumber As Integer,
                        ErrorDescription As String,
                        SQLStatement As String,
                        Optional EventDesc As String = "")
10:
        Dim strInsert As String
20:
        Dim strUserName As String, strMachineName As String, strVersion As String
30:
        Dim cnxnErrorLog As OleDbConnection
40:
        Dim cmdErrorLog As OleDbCommand
50:
        Try
60:
            ' CurrentUserName is the constant in modGeneExpert, so every row records the same user
            ' name.
            strUserName = CurrentUserName
70:
            SQLStatement = Replace(SQLStatement, "'", "''")
80:
            ' The longer driver prefix must be replaced before the shorter one it contains; in the
            ' other order "[Microsoft][ODBC SQL Server Driver][SQL Server]" would become
            ' "[SQL][SQL Server]".
            ErrorDescription = Replace(ErrorDescription, "[Microsoft][ODBC SQL Server Driver][SQL Server]", "[MSSQL]")
90:
            ErrorDescription = Replace(ErrorDescription, "[Microsoft][ODBC SQL Server Driver]", "[SQL]")
100:
            ' Quote doubling comes after the prefix replacements, so it also covers the shortened
            ' text.
            ErrorDescription = Replace(ErrorDescription, "'", "''")
110:
            ' Only Major.Minor is kept, so builds 3.2.1 and 3.2.7 both log as "3.2" and share
            ' rows.
            strVersion = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor
120:
            strMachineName = My.Computer.Name
130:
            ' A first occurrence is inserted with EventCounter 1 and eMailed 0. A repeat refreshes
            ' the text, machine, user and time and adds 1 to EventCounter, with a NULL counter
            ' taken as 0. EventDesc is written only on insert.
            strInsert = "IF NOT EXISTS " &
                "    (SELECT * FROM ErrorLog WHERE " &
                "     ModuleName = '" & ModuleName & "'" &
                "      AND ProcedureName = '" & ProcedureName & "'" &
                "      AND ErrorLineNumber = '" & ErrorLineNumber & "'" &
                "      AND AppName = '" & My.Application.Info.AssemblyName & "'" &
                "      AND AppVersion = '" & strVersion & "')" &
            "   INSERT INTO ErrorLog (" &
                "    ModuleName, ProcedureName, ErrorLineNumber, SQLStatement," &
                "     ErrorDescription, UserName, MachineName, DateTime, Eventdesc, AppName, AppVersion, EventCounter, eMailed)" &
            "   VALUES  ('" & ModuleName & "', " &
                "           '" & ProcedureName & "', " &
                "           '" & ErrorLineNumber & "', " &
                "           '" & SQLStatement & "', " &
                "           '" & ErrorDescription & "', " &
                "           '" & strUserName & "', " &
                "           '" & strMachineName & "', " &
                "           getdate() , " &
                "           '" & Replace(EventDesc, "'", "''") & "', " &
                "           '" & My.Application.Info.AssemblyName & "', " &
                "           '" & strVersion & "', " &
                "           '1', '0') " &
                "ELSE "
140:
            ' ELSE UPDATE...
            strInsert = strInsert &
                "  UPDATE ErrorLog  " &
                " SET SQLStatement = '" & SQLStatement & "', " &
                "  ErrorDescription = '" & ErrorDescription & "', " &
                "  MachineName = '" & strMachineName & "', " &
                "  DateTime = getdate(), " &
                "  UserName = '" & strUserName & "', " &
                "  EventCounter = COALESCE(EventCounter, 0) + 1, " &
                "  AppName = '" & My.Application.Info.AssemblyName & "' " &
                "  WHERE ModuleName = '" & ModuleName & "' " &
                "  AND ProcedureName = '" & ProcedureName & "' " &
                "  AND ErrorLineNumber = '" & ErrorLineNumber & "' " &
                "  AND AppName = '" & My.Application.Info.AssemblyName & "' " &
                "  AND AppVersion = '" & strVersion & "' "
150:
            ' Log the error
            cnxnErrorLog = New OleDbConnection(CnxnString)
            ' The connection is disposed in Finally whether Open or ExecuteNonQuery succeeds or
            ' throws, and the exception then reaches the outer Catch.
            Try
160:
                ' Instantiate a command object ...
                cmdErrorLog = New OleDbCommand(strInsert, cnxnErrorLog)
170:
                ' Open the connection...
                cnxnErrorLog.Open()
180:
                ' Log the error in the database ...
                cmdErrorLog.ExecuteNonQuery()
190:
            Finally
                'Ensure the cnxn is closed and disposed of
                If Not cnxnErrorLog Is Nothing Then cnxnErrorLog.Dispose()
            End Try
200:
        Catch ex As Exception
210:
        End Try
    End Sub
End Module
