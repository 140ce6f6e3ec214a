' Maps a row of the Isolates table, including the Valid and NonReportable columns, to an object
' keyed by sample ID and isolate number. Rows are read through a SqlDataReader. Both
' GetIsolateBelriza overloads fill the current instance from the first match, while
' GetIsolateBelrizaList builds a new instance per row through PopulateIsolateBelrizaList and
' PopulateIsolateBelriza. Save passes its SQL text to LogTrace and then writes the properties back
' as an INSERT or an UPDATE. GetFirstFreeIsolateNumber picks the next isolate number for a sample
' from the numbers already stored, within four slots.
Imports System.Data.SqlClient

Namespace BusinessLogicLayer.SystemObjects

Public Class IsolateBelriza
    Private _SampleID As Double
    Private _IsolateNumber As Long
    Private _OrganismGroup As String
    Private _OrganismName As String
    Private _Qualifier As String
    ''' <summary>
    ''' Written into SQL as a bare number, with no quotes.
    ''' </summary>
    Private _Valid As Long
    Private _UserName As String
    Private _Healthlink As Boolean
    ''' <summary>
    ''' Also written into SQL as a bare number; on reading, a column value outside 0 to 255 cannot
    ''' be converted to Byte and throws.
    ''' </summary>
    Private _NonReportable As Byte
    Private _RecordDateTime As Date

    Public Enum ESaveAction
        ESaveActionAdd
        ESaveActionUpdate
    End Enum

    Public Property SampleID As Double
        Get
            Return _SampleID
        End Get
        Set(value As Double)
            _SampleID = value
        End Set
    End Property

    Public Property IsolateNumber As Long
        Get
            Return _IsolateNumber
        End Get
        Set(value As Long)
            _IsolateNumber = value
        End Set
    End Property

    Public Property OrganismGroup As String
        Get
            Return _OrganismGroup
        End Get
        Set(value As String)
            _OrganismGroup = value
        End Set
    End Property

    Public Property OrganismName As String
        Get
            Return _OrganismName
        End Get
        Set(value As String)
            _OrganismName = value
        End Set
    End Property

    Public Property Qualifier As String
        Get
            Return _Qualifier
        End Get
        Set(value As String)
            _Qualifier = value
        End Set
    End Property

    Public Property Valid As Long
        Get
            Return _Valid
        End Get
        Set(value As Long)
            _Valid = value
        End Set
    End Property

    Public Property UserName As String
        Get
            Return _UserName
        End Get
        Set(value As String)
            _UserName = value
        End Set
    End Property

    Public Property Healthlink As Boolean
        Get
            Return _Healthlink
        End Get
        Set(value As Boolean)
            _Healthlink = value
        End Set
    End Property

    Public Property NonReportable As Byte
        Get
            Return _NonReportable
        End Get
        Set(value As Byte)
            _NonReportable = value
        End Set
    End Property

    Public Property RecordDateTime As Date
        Get
            Return _RecordDateTime
        End Get
        Set(value As Date)
            _RecordDateTime = value
        End Set
    End Property


    ''' <summary>
    ''' Untyped list; PopulateIsolateBelrizaList only ever adds IsolateBelriza instances to it, so
    ''' callers cast each item back.
    ''' </summary>
    Public Class IsolateBelrizaCollection
        Inherits ArrayList

    End Class

    ''' <summary>
    ''' Copies the reader's current row into the properties, skipping any column that holds DBNull,
    ''' so that property keeps its earlier value. The reader must already sit on a row, and it is
    ''' neither moved nor closed here. The result is always True.
    ''' </summary>
    Public Shared Function PopulateIsolateBelriza(IsolateBelrizaInstance As IsolateBelriza, IsolateBelrizaReader As SqlDataReader) As Boolean
        With IsolateBelrizaInstance

            If Not IsolateBelrizaReader("SampleID") Is DBNull.Value Then .SampleID = IsolateBelrizaReader("SampleID")

            If Not IsolateBelrizaReader("IsolateNumber") Is DBNull.Value Then .IsolateNumber = IsolateBelrizaReader("IsolateNumber")

            If Not IsolateBelrizaReader("OrganismGroup") Is DBNull.Value Then .OrganismGroup = IsolateBelrizaReader("OrganismGroup")

            If Not IsolateBelrizaReader("OrganismName") Is DBNull.Value Then .OrganismName = IsolateBelrizaReader("OrganismName")

            If Not IsolateBelrizaReader("Qualifier") Is DBNull.Value Then .Qualifier = IsolateBelrizaReader("Qualifier")

            If Not IsolateBelrizaReader("Valid") Is DBNull.Value Then .Valid = IsolateBelrizaReader("Valid")

            If Not IsolateBelrizaReader("UserName") Is DBNull.Value Then .UserName = IsolateBelrizaReader("UserName")

            If Not IsolateBelrizaReader("Healthlink") Is DBNull.Value Then .Healthlink = IsolateBelrizaReader("Healthlink")

            If Not IsolateBelrizaReader("NonReportable") Is DBNull.Value Then .NonReportable = IsolateBelrizaReader("NonReportable")

            If Not IsolateBelrizaReader("RecordDateTime") Is DBNull.Value Then .RecordDateTime = IsolateBelrizaReader("RecordDateTime")

        End With
        Return True
    End Function

    ''' <summary>
    ''' Gives Nothing, never an empty collection, for a Nothing or closed reader or for a query with
    ''' no rows. The first Read sits outside the loop so the no-row case can close the reader. Every
    ''' later row gets its own new instance. The reader is closed once the last row has been read.
    ''' </summary>
    Public Shared Function PopulateIsolateBelrizaList(IsolateBelrizaReader As SqlDataReader) As IsolateBelrizaCollection
        Dim IsolateBelrizaListInstance As New IsolateBelrizaCollection
        If IsolateBelrizaReader Is Nothing Then IsolateBelrizaListInstance = Nothing : Return Nothing
        If IsolateBelrizaReader.IsClosed Then IsolateBelrizaListInstance = Nothing : Return Nothing

        If Not IsolateBelrizaReader.Read Then
            IsolateBelrizaListInstance = Nothing
            IsolateBelrizaReader.Close()
            Return Nothing
        End If

        Dim IsolateBelrizaInstance As New IsolateBelriza
        PopulateIsolateBelriza(IsolateBelrizaInstance, IsolateBelrizaReader)
        IsolateBelrizaListInstance.Add(IsolateBelrizaInstance)

        While IsolateBelrizaReader.Read()
            IsolateBelrizaInstance = New IsolateBelriza
            PopulateIsolateBelriza(IsolateBelrizaInstance, IsolateBelrizaReader)
            IsolateBelrizaListInstance.Add(IsolateBelrizaInstance)
        End While

        IsolateBelrizaReader.Close()
        IsolateBelrizaReader = Nothing
        Return IsolateBelrizaListInstance
    End Function

    ''' <summary>
    ''' Reads the whole table without a filter or ordering; no rows means Nothing comes back.
    ''' </summary>
    Public Shared Function GetIsolateBelrizaList() As IsolateBelriza.IsolateBelrizaCollection
        Dim SQL As String = "SELECT * FROM Isolates"
        Dim IsolateBelrizaReader As SqlDataReader
        IsolateBelrizaReader = ExecuteDataReader(CommandType.Text, SQL)

        Return PopulateIsolateBelrizaList(IsolateBelrizaReader)
    End Function



    ''' <summary>
    ''' Fills this instance from the first row matching both key values and returns True. On False
    ''' the properties are untouched.
    ''' </summary>
    Public Function GetIsolateBelriza(SampleID As Double, IsolateNumber As Long) As Boolean
        Dim SQL As String = " SELECT * FROM Isolates WHERE [SampleID] = " & SampleID & " AND [IsolateNumber] = " & IsolateNumber
        Dim IsolateBelrizaReader As SqlDataReader = ExecuteDataReader(CommandType.Text, SQL)

        If IsolateBelrizaReader Is Nothing Then Return False
        If IsolateBelrizaReader.IsClosed Then IsolateBelrizaReader = Nothing : Return False

        If Not IsolateBelrizaReader.Read() Then
            IsolateBelrizaReader.Close()
            IsolateBelrizaReader = Nothing
            Return False
        End If

        PopulateIsolateBelriza(Me, IsolateBelrizaReader)
        IsolateBelrizaReader.Close()
        IsolateBelrizaReader = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Matches on organism name rather than isolate number. Because no ORDER BY is given, when a
    ''' sample has several isolates with the same name, whichever row the server returns first is
    ''' used.
    ''' </summary>
    Public Function GetIsolateBelriza(SampleID As Double, OrganismName As String) As Boolean
        Dim SQL As String = " SELECT * FROM Isolates WHERE [SampleID] = " & SampleID & " AND [OrganismName] = '" & Replace(OrganismName, "'", "''") & "'"
        Dim IsolateBelrizaReader As SqlDataReader = ExecuteDataReader(CommandType.Text, SQL)

        If IsolateBelrizaReader Is Nothing Then Return False
        If IsolateBelrizaReader.IsClosed Then IsolateBelrizaReader = Nothing : Return False

        If Not IsolateBelrizaReader.Read() Then
            IsolateBelrizaReader.Close()
            IsolateBelrizaReader = Nothing
            Return False
        End If

        PopulateIsolateBelriza(Me, IsolateBelrizaReader)
        IsolateBelrizaReader.Close()
        IsolateBelrizaReader = Nothing
        Return True
    End Function

    Public Function Save(SaveAction As ESaveAction) As Boolean
        Dim SQL As String = ""

        Select Case SaveAction
            Case ESaveAction.ESaveActionAdd
                ' Unlike the text columns, Healthlink is written as 1 or 0 through IIf, and Valid
                ' and NonReportable go in as bare numbers, so none of these three is quoted.
                SQL = "INSERT INTO [dbo].[Isolates] ([SampleID], [IsolateNumber], [OrganismGroup], [OrganismName], [Qualifier], [Valid], [UserName], [Healthlink], [NonReportable], [RecordDateTime]) " &
                  " VALUES (" & Me.SampleID & ", " & Me.IsolateNumber & ", '" & AddTicks(Me.OrganismGroup) & "', '" &
                  AddTicks(OrganismName) & "', '" & AddTicks(Qualifier) & "', " & Valid & ", '" & AddTicks(UserName) &
                  "', " & IIf(Healthlink, 1, 0) & ", " & NonReportable & ", '" & RecordDateTime.ToString("dd/MMM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "') "
            Case ESaveAction.ESaveActionUpdate
                ' SampleID and IsolateNumber appear both in SET and in WHERE with the same values,
                ' so an update can only change the non-key columns of an existing row.
                SQL = "UPDATE [dbo].[Isolates] SET " & "[SampleID] = " & SampleID & ", " &
                    "[IsolateNumber] = " & IsolateNumber & ", " & "[OrganismGroup] = '" & AddTicks(OrganismGroup) &
                    "', " & "[OrganismName] = '" & AddTicks(OrganismName) & "', " & "[Qualifier] = '" & AddTicks(Qualifier) &
                    "', " & "[Valid] = " & Valid & ", " & "[UserName] = '" & AddTicks(UserName) & "', " &
                    "[Healthlink] = " & IIf(Healthlink, 1, 0) & ", " & "[NonReportable] = " & NonReportable & ", " &
                    "[RecordDateTime] = '" & RecordDateTime.ToString("dd/MMM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "'" & " WHERE " &
                    "[SampleID] = " & SampleID & " AND " & "[IsolateNumber] = " & IsolateNumber

        End Select
        ' The statement reaches LogTrace before it is executed, so the trace gets it even when
        ' ExecuteNonQuery then fails.
        LogTrace(SQL, "")
        Save = ExecuteNonQuery(CommandType.Text, SQL)
    End Function

    ''' <summary>
    ''' Existence check on the two key columns. An exception is logged with the SQL text and turned
    ''' into False, so a database failure reads the same as "not found".
    ''' </summary>
    Public Shared Function IsolateBelrizaExists(SampleID As Double, IsolateNumber As Long) As Boolean
        Dim iStep As Integer = 10
        Dim SQL As String = ""
        iStep = 20
        Try
            iStep = 30
            SQL = "SELECT * FROM Isolates WHERE [SampleID] = " & SampleID & " AND [IsolateNumber] = " & IsolateNumber
            iStep = 40
            Dim Reader As SqlDataReader = ExecuteDataReader(CommandType.Text, SQL)
            iStep = 50
            If IsDataReaderOK(Reader) Then
                iStep = 60
                Reader.Close()
                Return True
            Else
                iStep = 80
                If Not Reader Is Nothing Then Reader.Close()
                Return False
            End If
        Catch ex As Exception
            iStep = 110
            ErrorLog.LogError("IsolateBelriza", "IsolateBelrizaExists", Err.Erl, Err.Description, SQL, "")
            iStep = 120
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the lowest free isolate slot from 1 to 4 for the sample. For
    ''' example, stored numbers 1, 2 and 4 fill Arr as {1, 2, 0, 4}, so 3 is returned. With no rows,
    ''' 1 is returned, and with all four taken, 5.
    ''' </summary>
    Public Shared Function GetFirstFreeIsolateNumber(SampleID As String) As Integer
        '************************************************************************
        'Name:GetFirstFreeIsolateNumber
        'Parameters:
        'Returns:Integer
        'Description: - Returns the first free isolate number
        '************************************************************************
        Dim iStep As Integer = 10
        iStep = 20
        ' Stays 5, the number after the four slots, unless the loop below finds an empty slot.
        Dim Ret As Integer = 5
        iStep = 30
        ' Four slots, indices 0 to 3. A stored number n goes into index n-1, so a stored 0, or any
        ' number above 4, indexes outside the array. That exception is caught below and the method
        ' returns 0.
        Dim Arr(3) As Integer
        Dim Reader As SqlDataReader = Nothing
        iStep = 40
        Try
            iStep = 50
            ' Unlike the other queries, SampleID here is a string: it is compared as a quoted
            ' literal, with its single quotes doubled.
            Dim SQL As String = "SELECT IsolateNumber FROM Isolates WHERE SampleID = '" & Replace(SampleID, "'", "''") & "' ORDER BY IsolateNumber"
            iStep = 60
            Reader = ExecuteDataReader(CommandType.Text, SQL)
            iStep = 70
            ' If the reader is not usable, Arr stays all zeros and the scan below returns 1.
            If IsDataReaderOK(Reader) Then
                iStep = 80
                While Reader.Read
                    iStep = 90
                    ' A duplicate number writes the same slot twice, and the ORDER BY does not
                    ' change the outcome, because each number lands at its own fixed index.
                    Arr(Reader("IsolateNumber") - 1) = Reader("IsolateNumber")
                    iStep = 100
                End While
                iStep = 110
            End If
            iStep = 120
            ' Scans upward, so the lowest gap wins even when higher slots are filled; for example,
            ' stored 2 and 3 give {0, 2, 3, 0} and return 1.
            For i = 0 To 3
                iStep = 130
                If Arr(i) = 0 Then
                    iStep = 140
                    Ret = i + 1
                    iStep = 150
                    Exit For

                End If
                iStep = 170
            Next
            iStep = 180
            GetFirstFreeIsolateNumber = Ret
        Catch ex As Exception
            iStep = 200
            ErrorLog.LogError("IsolateBelriza", "GetFirstFreeIsolateNumber", Err.Erl, Err.Description, "", "")
            iStep = 210
            ' 0 lies outside the normal results of 1 to 5, so callers can tell a failure from a
            ' free number.
            GetFirstFreeIsolateNumber = 0
        Finally
            ' Runs on success and on failure, so the reader is closed on every path once it has
            ' been opened.
            If Not Reader Is Nothing Then Reader.Close()
        End Try
    End Function

End Class
End Namespace
