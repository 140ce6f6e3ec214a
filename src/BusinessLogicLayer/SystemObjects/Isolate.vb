' Maps one row of the Isolates table to an object keyed by sample ID and isolate number, and reads
' and writes such rows with SQL text built from the property values. Reads go through a
' SqlDataReader. GetIsolate fills the current instance from the first match. GetIsolateList makes
' a new instance per row through PopulateIsolateList, which calls PopulateIsolate for each row.
' Save writes the current properties back as an INSERT or an UPDATE, while the shared
' IsolateExists and Delete helpers work from key values alone and need no instance.
Imports System.Data.SqlClient

Namespace BusinessLogicLayer.SystemObjects

Public Class Isolate
    Private _SampleID As Double
    Private _IsolateNumber As Long
    Private _OrganismGroup As String
    Private _OrganismName As String
    Private _Qualifier As String
    Private _HealthLink As Boolean
    Private _UserName As String
    Private _RecordDateTime As Date

    ''' <summary>
    ''' Chooses between inserting a new row and updating the row that matches the current SampleID
    ''' and IsolateNumber.
    ''' </summary>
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

    Public Property HealthLink As Boolean
        Get
            Return _HealthLink
        End Get
        Set(value As Boolean)
            _HealthLink = value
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

    Public Property RecordDateTime As Date
        Get
            Return _RecordDateTime
        End Get
        Set(value As Date)
            _RecordDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' Untyped list; PopulateIsolateList only ever adds Isolate instances to it, so callers cast
    ''' each item back to Isolate.
    ''' </summary>
    Public Class IsolateCollection
        Inherits ArrayList

    End Class

    ''' <summary>
    ''' Copies each column of the reader's current row into the matching property. A column holding
    ''' DBNull is skipped, so that property keeps the value the instance already had; on a new
    ''' instance that is Nothing, False, zero or the default date. The reader must already be
    ''' positioned on a row, and it is neither advanced nor closed here. The result is always True.
    ''' </summary>
    Public Shared Function PopulateIsolate(IsolateInstance As Isolate, IsolateReader As SqlDataReader) As Boolean
        With IsolateInstance

            If Not IsolateReader("SampleID") Is DBNull.Value Then .SampleID = IsolateReader("SampleID")

            If Not IsolateReader("IsolateNumber") Is DBNull.Value Then .IsolateNumber = IsolateReader("IsolateNumber")

            If Not IsolateReader("OrganismGroup") Is DBNull.Value Then .OrganismGroup = IsolateReader("OrganismGroup")

            If Not IsolateReader("OrganismName") Is DBNull.Value Then .OrganismName = IsolateReader("OrganismName")

            If Not IsolateReader("Qualifier") Is DBNull.Value Then .Qualifier = IsolateReader("Qualifier")

            If Not IsolateReader("HealthLink") Is DBNull.Value Then .HealthLink = IsolateReader("HealthLink")

            If Not IsolateReader("UserName") Is DBNull.Value Then .UserName = IsolateReader("UserName")

            If Not IsolateReader("RecordDateTime") Is DBNull.Value Then .RecordDateTime = IsolateReader("RecordDateTime")

        End With
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing rather than an empty collection when the reader is Nothing, already closed
    ''' or has no rows, so callers must test for Nothing. The first Read happens before the loop so
    ''' that the no-row case can be caught and the reader closed. Each further row becomes a fresh
    ''' Isolate, so list items never share one instance. For example, three rows give a collection
    ''' of three items and leave the reader closed.
    ''' </summary>
    Public Shared Function PopulateIsolateList(IsolateReader As SqlDataReader) As IsolateCollection
        Dim IsolateListInstance As New IsolateCollection
        If IsolateReader Is Nothing Then IsolateListInstance = Nothing : Return Nothing
        If IsolateReader.IsClosed Then IsolateListInstance = Nothing : Return Nothing

        If Not IsolateReader.Read Then
            IsolateListInstance = Nothing
            IsolateReader.Close()
            Return Nothing
        End If

        Dim IsolateInstance As New Isolate
        PopulateIsolate(IsolateInstance, IsolateReader)
        IsolateListInstance.Add(IsolateInstance)

        While IsolateReader.Read()
            IsolateInstance = New Isolate
            PopulateIsolate(IsolateInstance, IsolateReader)
            IsolateListInstance.Add(IsolateInstance)
        End While

        IsolateReader.Close()
        IsolateReader = Nothing
        Return IsolateListInstance
    End Function

    ''' <summary>
    ''' Loads every row of the table with no filter and no ordering; an empty table yields Nothing,
    ''' not an empty collection.
    ''' </summary>
    Public Shared Function GetIsolateList() As Isolate.IsolateCollection
        Dim SQL As String = "SELECT * FROM Isolates"
        Dim IsolateReader As SqlDataReader
        IsolateReader = ExecuteDataReader(CommandType.Text, SQL)

        Return PopulateIsolateList(IsolateReader)
    End Function

    ''' <summary>
    ''' Fills this instance from the first row matching both key values and returns True; any
    ''' further matching rows are ignored. When False is returned, no property has been changed.
    ''' </summary>
    Public Function GetIsolate(SampleID As Double, IsolateNumber As Long) As Boolean
        Dim SQL As String = " SELECT * FROM Isolates WHERE [SampleID] = " & SampleID & " AND [IsolateNumber] = " & IsolateNumber
        Dim IsolateReader As SqlDataReader = ExecuteDataReader(CommandType.Text, SQL)

        If IsolateReader Is Nothing Then Return False
        If IsolateReader.IsClosed Then IsolateReader = Nothing : Return False

        If Not IsolateReader.Read() Then
            IsolateReader.Close()
            IsolateReader = Nothing
            Return False
        End If

        PopulateIsolate(Me, IsolateReader)
        IsolateReader.Close()
        IsolateReader = Nothing
        Return True
    End Function

    Public Function Save(SaveAction As ESaveAction) As Boolean
        Dim SQL As String = ""

        ' Both statements embed the values as literals: numbers unquoted, and text in single
        ' quotes after AddTicks. RecordDateTime uses a fixed pattern of day, three-letter month,
        ' year and 24-hour time under the invariant culture, so the month name does not follow the
        ' machine's culture.
        Select Case SaveAction
            Case ESaveAction.ESaveActionAdd
                SQL = "INSERT INTO [dbo].[Isolates] ([SampleID], [IsolateNumber], [OrganismGroup], [OrganismName], [Qualifier], [HealthLink], [UserName], [RecordDateTime]) " & _
                    " VALUES (" & SampleID & ", " & IsolateNumber & ", '" & AddTicks(OrganismGroup) & "', '" & AddTicks(OrganismName) & "', '" & AddTicks(Qualifier) & "', '" & AddTicks(HealthLink) & "', '" & AddTicks(UserName) & "', '" & RecordDateTime.ToString("dd/MMM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "') "
            ' The key columns are set to the same values they are matched on, so an update can
            ' never move a row to a different SampleID or IsolateNumber.
            Case ESaveAction.ESaveActionUpdate
                SQL = "UPDATE [dbo].[Isolates] SET [SampleID] = " & SampleID & ", [IsolateNumber] = " & IsolateNumber & ", [OrganismGroup] = '" & AddTicks(OrganismGroup) & "', [OrganismName] = '" & AddTicks(OrganismName) & "', [Qualifier] = '" & AddTicks(Qualifier) & "', [HealthLink] = '" & AddTicks(HealthLink) & "', [UserName] = '" & AddTicks(UserName) & "', [RecordDateTime] = '" & RecordDateTime.ToString("dd/MMM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "' WHERE [SampleID] = " & SampleID & " AND [IsolateNumber] = " & IsolateNumber
        End Select

        ' Assigning to the function name makes ExecuteNonQuery's result the return value.
        Save = ExecuteNonQuery(CommandType.Text, SQL)
    End Function

    ''' <summary>
    ''' Existence check on the two key columns. Any exception is logged together with the SQL text
    ''' and reported as False, so a failed query looks the same to callers as a missing row.
    ''' </summary>
    Public Shared Function IsolateExists(SampleID As Double, IsolateNumber As Long) As Boolean
        Dim SQL As String = ""
        Try
            SQL = "SELECT * FROM Isolates WHERE [SampleID] = " & SampleID & " AND [IsolateNumber] = " & IsolateNumber
            Dim Reader As SqlDataReader = ExecuteDataReader(CommandType.Text, SQL)
            If IsDataReaderOK(Reader) Then
                Reader.Close()
                Return True
            Else
                If Not Reader Is Nothing Then Reader.Close()
                Return False
            End If
        Catch ex As Exception
            ErrorLog.LogError("Isolate", "IsolateExists", Err.Erl, Err.Description, SQL, "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same check, matched on organism name instead of isolate number. Single quotes in the name
    ''' are doubled so it stays one SQL string literal; for example, Strep's becomes Strep''s.
    ''' </summary>
    Public Shared Function IsolateExists(SampleID As Double, OrganismName As String) As Boolean
        Dim SQL As String = ""
        Try
            SQL = "SELECT * FROM Isolates WHERE [SampleID] = " & SampleID & " AND [OrganismName] = '" & Replace(OrganismName, "'", "''") & "'"
            Dim Reader As SqlDataReader = ExecuteDataReader(CommandType.Text, SQL)
            If IsDataReaderOK(Reader) Then
                Reader.Close()
                Return True
            Else
                If Not Reader Is Nothing Then Reader.Close()
                Return False
            End If
        Catch ex As Exception
            ErrorLog.LogError("Isolate", "IsolateExists", Err.Erl, Err.Description, SQL, "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Removes every row for the sample whose OrganismName matches, which may be more than one
    ''' isolate. Returns ExecuteNonQuery's result, or False after logging if an exception is thrown.
    ''' </summary>
    Public Shared Function Delete(SampleID As Double, OrganismName As String) As Boolean
        Dim SQL As String = ""
        Try
            SQL = "DELETE FROM Isolates WHERE [SampleID] = " & SampleID & " AND [OrganismName] = '" & Replace(OrganismName, "'", "''") & "'"
            Return ExecuteNonQuery(CommandType.Text, SQL)
        Catch ex As Exception
            ErrorLog.LogError("Isolate", "IsolateExists", Err.Erl, Err.Description, SQL, "")
            Return False
        End Try
    End Function
End Class
End Namespace
