' Maps rows of the PrintValidLog table to objects and writes them back. Reads run SELECT text
' through ExecuteDataReader and pass the reader to PopulatePrintValidLogList or
' PopulatePrintValidLog, which copy each non-null column into the matching property. A row is
' identified by SampleID together with Department, and GetPrintValidLog, PrintValidLogExists and
' the update branch of Save all build the same WHERE clause from that pair. Save turns the current
' property values into an INSERT or UPDATE statement and returns what ExecuteNonQuery returns. The
' reading methods close the reader themselves once they reach the end of its rows.
Namespace BusinessLogicLayer.SystemObjects
Public Class PrintValidLog
    Private _SampleID As Double
    Private _Department As String
    ''' <summary>
    ''' Printed and Valid are written into the SQL unquoted as numbers, unlike the text and date
    ''' columns, which are quoted.
    ''' </summary>
    Private _Printed As Byte
    Private _Valid As Byte
    Private _PrintedBy As String
    Private _PrintedDateTime As Date
    Private _ValidatedBy As String
    Private _ValidatedDateTime As Date
    Private _SignOff As Boolean
    Private _SignOffBy As String
    Private _SignOffDateTime As Date

    Property SampleID() As Double
        Get
            Return _SampleID
        End Get
        Set(ByVal value As Double)
            _SampleID = value
        End Set
    End Property
    Property Department() As String
        Get
            Return _Department
        End Get
        Set(ByVal value As String)
            _Department = value
        End Set
    End Property
    Property Printed() As Byte
        Get
            Return _Printed
        End Get
        Set(ByVal value As Byte)
            _Printed = value
        End Set
    End Property
    Property Valid() As Byte
        Get
            Return _Valid
        End Get
        Set(ByVal value As Byte)
            _Valid = value
        End Set
    End Property
    Property PrintedBy() As String
        Get
            Return _PrintedBy
        End Get
        Set(ByVal value As String)
            _PrintedBy = value
        End Set
    End Property
    Property PrintedDateTime() As Date
        Get
            Return _PrintedDateTime
        End Get
        Set(ByVal value As Date)
            _PrintedDateTime = value
        End Set
    End Property
    Property ValidatedBy() As String
        Get
            Return _ValidatedBy
        End Get
        Set(ByVal value As String)
            _ValidatedBy = value
        End Set
    End Property
    Property ValidatedDateTime() As Date
        Get
            Return _ValidatedDateTime
        End Get
        Set(ByVal value As Date)
            _ValidatedDateTime = value
        End Set
    End Property
    Property SignOff() As Boolean
        Get
            Return _SignOff
        End Get
        Set(ByVal value As Boolean)
            _SignOff = value
        End Set
    End Property
    Property SignOffBy() As String
        Get
            Return _SignOffBy
        End Get
        Set(ByVal value As String)
            _SignOffBy = value
        End Set
    End Property
    Property SignOffDateTime() As Date
        Get
            Return _SignOffDateTime
        End Get
        Set(ByVal value As Date)
            _SignOffDateTime = value
        End Set
    End Property

    Public Shared Function PopulatePrintValidLog(PrintValidLogInstance As PrintValidLog, PrintValidLogReader As SqlClient.SqlDataReader) As Boolean
        With PrintValidLogInstance
            ' A column is copied only when it is not DBNull, so a null column leaves the property
            ' as it was. On a new instance that is the type default: 0, Nothing, Date.MinValue or
            ' False. Assigning the Object from the reader to a typed property relies on late-bound
            ' conversion, so a column of an unconvertible type throws out of this method.
            If Not PrintValidLogReader("SampleID") Is DBNull.Value Then .SampleID = PrintValidLogReader("SampleID")
            If Not PrintValidLogReader("Department") Is DBNull.Value Then .Department = PrintValidLogReader("Department")
            If Not PrintValidLogReader("Printed") Is DBNull.Value Then .Printed = PrintValidLogReader("Printed")
            If Not PrintValidLogReader("Valid") Is DBNull.Value Then .Valid = PrintValidLogReader("Valid")
            If Not PrintValidLogReader("PrintedBy") Is DBNull.Value Then .PrintedBy = PrintValidLogReader("PrintedBy")
            If Not PrintValidLogReader("PrintedDateTime") Is DBNull.Value Then .PrintedDateTime = PrintValidLogReader("PrintedDateTime")
            If Not PrintValidLogReader("ValidatedBy") Is DBNull.Value Then .ValidatedBy = PrintValidLogReader("ValidatedBy")
            If Not PrintValidLogReader("ValidatedDateTime") Is DBNull.Value Then .ValidatedDateTime = PrintValidLogReader("ValidatedDateTime")
            If Not PrintValidLogReader("SignOff") Is DBNull.Value Then .SignOff = PrintValidLogReader("SignOff")
            If Not PrintValidLogReader("SignOffBy") Is DBNull.Value Then .SignOffBy = PrintValidLogReader("SignOffBy")
            If Not PrintValidLogReader("SignOffDateTime") Is DBNull.Value Then .SignOffDateTime = PrintValidLogReader("SignOffDateTime")
        End With
        ' Always returns True; a failure shows up only as an exception from the conversions above.
        Return True
    End Function
    ''' <summary>
    ''' Returns Nothing rather than an empty collection when the reader is Nothing, already closed,
    ''' or has no rows, so callers must test for Nothing before using the list. The reader is closed
    ''' when it has no rows and after the last row, but not when it arrived closed.
    ''' </summary>
    Public Shared Function PopulatePrintValidLogList(PrintValidLogReader As SqlClient.SqlDataReader) As PrintValidLogCollection
        Dim ReturnValue As New PrintValidLogCollection
        If PrintValidLogReader Is Nothing Then
            ReturnValue = Nothing
            Return Nothing
        End If
        If PrintValidLogReader.IsClosed Then
            ReturnValue = Nothing
            Return Nothing
        End If
        If PrintValidLogReader.Read = False Then
            ReturnValue = Nothing
            PrintValidLogReader.Close()
            Return Nothing
        End If
        ' The Read in the check above has already moved to the first row, so that row must be
        ' stored here before the loop. Otherwise the loop's own Read would skip it.
        Dim PrintValidLogInstance As PrintValidLog = New PrintValidLog
        PopulatePrintValidLog(PrintValidLogInstance, PrintValidLogReader)
        ReturnValue.Add(PrintValidLogInstance)
        Do While PrintValidLogReader.Read
            Dim PrintValidLogTemp As PrintValidLog = New PrintValidLog
            PopulatePrintValidLog(PrintValidLogTemp, PrintValidLogReader)
            ReturnValue.Add(PrintValidLogTemp)
        Loop
        PrintValidLogReader.Close()
        ' The parameter is ByVal, so this clears only the local copy. The caller's variable still
        ' refers to the now closed reader.
        PrintValidLogReader = Nothing
        Return ReturnValue
    End Function
    ''' <summary>
    ''' This is a plain ArrayList, so items come back as Object and must be cast to PrintValidLog by
    ''' the caller.
    ''' </summary>
    Class PrintValidLogCollection
        Inherits ArrayList
    End Class
    Shared Function GetPrintValidLogList() As PrintValidLogCollection
        Dim SQLStmt As String
        Dim SDR As SqlClient.SqlDataReader
        ' Reads every row of the table with no ORDER BY, so the list order is whatever the server
        ' returns.
        SQLStmt = "SELECT * FROM PrintValidLog"
        SDR = ExecuteDataReader(CommandType.Text, SQLStmt)
        Return PopulatePrintValidLogList(SDR)
    End Function
    ''' <summary>
    ''' Fills this instance from the first row matching the key; any further matching rows are
    ''' ignored. It returns False and leaves the instance untouched when no row matches or the
    ''' reader is unusable.
    ''' </summary>
    Public Function GetPrintValidLog(SampleID As Double, Department As String) As Boolean
        Dim SDR As SqlClient.SqlDataReader
        Dim SQLStmt As String
        ' Department goes through AddTicks before being quoted. This is the same key text that
        ' PrintValidLogExists and the update in Save use, so the three methods select the same
        ' row.
        SQLStmt = " SELECT * FROM PrintValidLog WHERE [SampleID] = " & SampleID & " AND [Department] = '" & AddTicks(Department) & "' "

        SDR = ExecuteDataReader(CommandType.Text, SQLStmt)
        If SDR Is Nothing Then
            Return False
        End If
        If SDR.IsClosed Then
            SDR = Nothing
            Return False
        End If
        If SDR.Read = False Then
            SDR.Close()
            SDR = Nothing
            Return False
        End If
        ' The instance populated here is Me, so a column that is null in the database keeps
        ' whatever value this object already held, such as one from an earlier lookup.
        PopulatePrintValidLog(Me, SDR)
        SDR.Close()
        SDR = Nothing
        Return True
    End Function
    Public Enum ESaveAction
        ESaveActionAdd
        ESaveActionUpdate
    End Enum
    ''' <summary>
    ''' Add inserts a new row. Update rewrites every column of the row matching the current SampleID
    ''' and Department, so Update cannot move a row to a different key. Dates are written as
    ''' dd/MMM/yyyy HH:mm:ss text with English month names, whatever the culture. A date never set is
    ''' sent as 01/Jan/0001 00:00:00. SignOff is sent as quoted text rather than a number.
    ''' </summary>
    Public Function Save(ByVal SaveAction As ESaveAction) As Boolean
        ' SQLStmt stays empty if SaveAction matches neither case, and that empty text is then
        ' passed to ExecuteNonQuery.
        Dim SQLStmt As String = ""

        Select Case SaveAction
            Case ESaveAction.ESaveActionAdd
                ' The column list and the VALUES list must stay in the same order; adding a column
                ' means editing both. It also means matching quoting: numbers bare, text and dates
                ' inside single quotes.
                SQLStmt = "INSERT INTO [dbo].[PrintValidLog] ([SampleID], [Department], [Printed], [Valid], [PrintedBy], [PrintedDateTime], [ValidatedBy], [ValidatedDateTime], [SignOff], [SignOffBy], [SignOffDateTime]) " & _
                    " VALUES (" & _
                    SampleID & ", '" & _
                    AddTicks(Department) & "', " & _
                    Printed & ", " & _
                    Valid & ", '" & _
                    AddTicks(PrintedBy) & "', '" & _
                    PrintedDateTime.ToString("dd/MMM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "', '" & _
                    AddTicks(ValidatedBy) & "', '" & _
                    ValidatedDateTime.ToString("dd/MMM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "', '" & _
                    AddTicks(SignOff) & "', '" & _
                    AddTicks(SignOffBy) & "', '" & _
                    SignOffDateTime.ToString("dd/MMM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "') "
            Case ESaveAction.ESaveActionUpdate
                SQLStmt = "UPDATE [dbo].[PrintValidLog] " & _
                    "SET [SampleID] = " & SampleID & _
                    ", [Department] = '" & AddTicks(Department) & _
                    "', [Printed] = " & Printed & _
                    ", [Valid] = " & Valid & _
                    ", [PrintedBy] = '" & AddTicks(PrintedBy) & _
                    "', [PrintedDateTime] = '" & PrintedDateTime.ToString("dd/MMM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & _
                    "', [ValidatedBy] = '" & AddTicks(ValidatedBy) & _
                    "', [ValidatedDateTime] = '" & ValidatedDateTime.ToString("dd/MMM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & _
                    "', [SignOff] = '" & AddTicks(SignOff) & _
                    "', [SignOffBy] = '" & AddTicks(SignOffBy) & _
                    "', [SignOffDateTime] = '" & SignOffDateTime.ToString("dd/MMM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & _
                    "' WHERE [SampleID] = " & SampleID & " AND [Department] = '" & AddTicks(Department) & "' "
        End Select
        Return ExecuteNonQuery(CommandType.Text, SQLStmt)
    End Function
    ''' <summary>
    ''' Shared check that uses the same key query as GetPrintValidLog. It returns True when
    ''' IsDataReaderOK accepts the reader. Any exception is logged and reported as False, so a
    ''' database failure looks the same to the caller as a missing row.
    ''' </summary>
    Public Shared Function PrintValidLogExists(ByVal SampleID As Double, ByVal Department As String) As Boolean
        Dim SQLStmt As String = ""
        Dim SDR As SqlClient.SqlDataReader

        Try
            SQLStmt = "SELECT * FROM PrintValidLog WHERE [SampleID] = " & SampleID & " AND [Department] = '" & AddTicks(Department) & "' "
            SDR = ExecuteDataReader(CommandType.Text, SQLStmt)
            If IsDataReaderOK(SDR) Then
                SDR.Close()
                Return True
            End If
            ' Closes the reader on the not-found path as well, guarding against ExecuteDataReader
            ' having returned Nothing.
            If Not SDR Is Nothing Then SDR.Close()
            Return False
        Catch ex As Exception
            ErrorLog.LogError("PrintValidLog", "PrintValidLogExists", Erl, Err.Description, SQLStmt, "")
            Return False
        End Try
    End Function
End Class
End Namespace
