' Holds one mapping between a lab test code and an analyser's own code, along with the test name,
' analyser name, record date and department, and moves these rows between the
' AnalyserTestCodeMapping table and memory. Every read funnels through
' PopulateAnalyserTestCodeMapping, which copies the reader's current row onto an instance. The
' list reader calls it once per row, and the single lookup calls it on Me. EquipmentAnalyserCode
' is the key that the lookup, the existence check and the update all filter on. Queries are built
' as text with string values passed through AddTicks, then run by ExecuteDataReader or
' ExecuteNonQuery.
Imports System.Data.SqlClient

Namespace BusinessLogicLayer.SystemObjects

    Public Class AnalyserTestCodeMapping

        Private _NetAcquireTestCode As String
        Public Property NetAcquireTestCode() As String
            Get
                Return _NetAcquireTestCode
            End Get
            Set(ByVal value As String)
                _NetAcquireTestCode = value
            End Set
        End Property

        Private _EquipmentAnalyserCode As String
        Public Property EquipmentAnalyserCode() As String
            Get
                Return _EquipmentAnalyserCode
            End Get
            Set(ByVal value As String)
                _EquipmentAnalyserCode = value
            End Set
        End Property

        Private _TestName As String
        Public Property TestName() As String
            Get
                Return _TestName
            End Get
            Set(ByVal value As String)
                _TestName = value
            End Set
        End Property

        Private _AnalyserName As String
        Public Property AnalyserName() As String
            Get
                Return _AnalyserName
            End Get
            Set(ByVal value As String)
                _AnalyserName = value
            End Set
        End Property

        Private _DateTimeOfRecord As Date
        Public Property DateTimeOfRecord() As Date
            Get
                Return _DateTimeOfRecord
            End Get
            Set(ByVal value As Date)
                _DateTimeOfRecord = value
            End Set
        End Property

        Private _Department As String
        Public Property Department As String
            Get
                Return _Department
            End Get
            Set(value As String)
                _Department = value
            End Set
        End Property

        ''' <summary>
        ''' The caller must already have advanced the reader onto a row with Read. Each column is
        ''' looked up by name, so the reader must expose all six columns or Item throws. A NULL
        ''' column is skipped and leaves that property at its current value, so refilling a reused
        ''' instance can keep stale values from an earlier row. The result is True whenever no
        ''' exception occurs.
        ''' </summary>
        Public Shared Function PopulateAnalyserTestCodeMapping(ByVal AnalyserTestCodeMappingInstance As AnalyserTestCodeMapping, ByVal AnalyserTestCodeMappingReader As SqlDataReader) As Boolean
            With AnalyserTestCodeMappingInstance
                If AnalyserTestCodeMappingReader.Item("NetAcquireTestCode") IsNot DBNull.Value Then .NetAcquireTestCode = CStr(AnalyserTestCodeMappingReader.Item("NetAcquireTestCode"))
                If AnalyserTestCodeMappingReader.Item("EquipmentAnalyserCode") IsNot DBNull.Value Then .EquipmentAnalyserCode = CStr(AnalyserTestCodeMappingReader.Item("EquipmentAnalyserCode"))
                If AnalyserTestCodeMappingReader.Item("TestName") IsNot DBNull.Value Then .TestName = CStr(AnalyserTestCodeMappingReader.Item("TestName"))
                If AnalyserTestCodeMappingReader.Item("AnalyserName") IsNot DBNull.Value Then .AnalyserName = CStr(AnalyserTestCodeMappingReader.Item("AnalyserName"))
                ' On a fresh instance a NULL date leaves DateTimeOfRecord at Date.MinValue, and
                ' Save would later write that value back as text.
                If AnalyserTestCodeMappingReader.Item("DateTimeOfRecord") IsNot DBNull.Value Then .DateTimeOfRecord = CDate(AnalyserTestCodeMappingReader.Item("DateTimeOfRecord"))
                If AnalyserTestCodeMappingReader.Item("Department") IsNot DBNull.Value Then .Department = CStr(AnalyserTestCodeMappingReader.Item("Department"))
            End With
            Return True
        End Function

        ''' <summary>
        ''' Returns Nothing rather than an empty collection when the reader is Nothing, already
        ''' closed or has no rows, so callers must test for Nothing before iterating. A reader with
        ''' rows is read to the end and closed here.
        ''' </summary>
        Public Shared Function PopulateAnalyserTestCodeMappingList(ByVal AnalyserTestCodeMappingReader As SqlDataReader) As AnalyserTestCodeMappingCollection
            Dim ReturnCollection As New AnalyserTestCodeMappingCollection

            Dim TempAnalyserTestCodeMapping As AnalyserTestCodeMapping

            If AnalyserTestCodeMappingReader Is Nothing Then
                ReturnCollection = Nothing
                Return Nothing
            End If

            If AnalyserTestCodeMappingReader.IsClosed Then
                ReturnCollection = Nothing
                Return Nothing
            End If

            ' This Read is also what advances onto the first row. That is why the first row is
            ' filled and added before the loop: the While loop's own Read would skip past it
            ' otherwise.
            If Not AnalyserTestCodeMappingReader.Read Then
                ReturnCollection = Nothing
                AnalyserTestCodeMappingReader.Close()
                Return Nothing
            End If

            TempAnalyserTestCodeMapping = New AnalyserTestCodeMapping
            PopulateAnalyserTestCodeMapping(TempAnalyserTestCodeMapping, AnalyserTestCodeMappingReader)
            ReturnCollection.Add(TempAnalyserTestCodeMapping)
            While AnalyserTestCodeMappingReader.Read
                TempAnalyserTestCodeMapping = New AnalyserTestCodeMapping
                PopulateAnalyserTestCodeMapping(TempAnalyserTestCodeMapping, AnalyserTestCodeMappingReader)
                ReturnCollection.Add(TempAnalyserTestCodeMapping)
            End While
            AnalyserTestCodeMappingReader.Close()
            ' The parameter is ByVal, so clearing it here does not clear the caller's reference.
            ' The caller still holds a closed reader.
            AnalyserTestCodeMappingReader = Nothing
            Return ReturnCollection
        End Function

        ''' <summary>
        ''' SELECT * returns whatever columns the table has, and PopulateAnalyserTestCodeMapping
        ''' needs the six it reads by name to be among them.
        ''' </summary>
        Public Shared Function GetAnalyserTestCodeMappingList() As AnalyserTestCodeMappingCollection
            Dim AnalyserTestCodeMappingReader As SqlDataReader
            Dim sqlQuery As String

            sqlQuery = "SELECT * FROM AnalyserTestCodeMapping"

            AnalyserTestCodeMappingReader = ExecuteDataReader(System.Data.CommandType.Text, sqlQuery)

            Return PopulateAnalyserTestCodeMappingList(AnalyserTestCodeMappingReader)
        End Function

        ''' <summary>
        ''' Fills this instance from the first row matching the code and ignores any further
        ''' matches. When nothing matches, it returns False and leaves every property as it was.
        ''' </summary>
        Public Function GetAnalyserTestCodeMapping(EquipmentAnalyserCode As String) As Boolean
            Dim AnalyserTestCodeMappingReader As SqlDataReader
            Dim sqlQuery As String

            sqlQuery = " SELECT * FROM AnalyserTestCodeMapping WHERE [EquipmentAnalyserCode] = '" & AddTicks(EquipmentAnalyserCode) & "' "
            AnalyserTestCodeMappingReader = ExecuteDataReader(CommandType.Text, sqlQuery)

            If AnalyserTestCodeMappingReader Is Nothing Then Return False
            If AnalyserTestCodeMappingReader.IsClosed Then
                AnalyserTestCodeMappingReader = Nothing
                Return False
            End If
            If Not AnalyserTestCodeMappingReader.Read Then
                AnalyserTestCodeMappingReader.Close()
                AnalyserTestCodeMappingReader = Nothing
                Return False
            End If

            PopulateAnalyserTestCodeMapping(Me, AnalyserTestCodeMappingReader)

            AnalyserTestCodeMappingReader.Close()
            AnalyserTestCodeMappingReader = Nothing
            Return True
        End Function

        ''' <summary>
        ''' Only the two ESaveAction values build a statement. Any other value cast to the enum
        ''' leaves sqlQuery empty, and that empty text still goes to ExecuteNonQuery. The return
        ''' value is whatever ExecuteNonQuery reports.
        ''' </summary>
        Public Function Save(ByVal SaveAction As ESaveAction) As Boolean
            Dim sqlQuery As String = ""

            Select Case SaveAction
                Case ESaveAction.ESaveActionAdd
                    ' The date goes in as text in "dd/MMM/yyyy HH:mm:ss" form. MMM is the English
                    ' month abbreviation whatever the culture, so the server can parse that text
                    ' back into a date.
                    sqlQuery = "INSERT INTO [dbo].[AnalyserTestCodeMapping] ([NetAcquireTestCode], [EquipmentAnalyserCode], [TestName], [AnalyserName], [DateTimeOfRecord], [Department]) " &
                         " VALUES ('" & AddTicks(NetAcquireTestCode) & "', '" & AddTicks(EquipmentAnalyserCode) & "', '" & AddTicks(TestName) & "', '" & AddTicks(AnalyserName) & "', '" & DateTimeOfRecord.ToString("dd/MMM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "', '" & AddTicks(Department) & "') "

                Case ESaveAction.ESaveActionUpdate
                    ' The WHERE clause uses the current EquipmentAnalyserCode, which is also SET
                    ' to itself, so an update never changes the key. For example, if an instance
                    ' is loaded with code A1 and the property is then set to B2, the update
                    ' targets rows with B2 and the A1 row stays as it was.
                    sqlQuery = "UPDATE [dbo].[AnalyserTestCodeMapping] SET " &
                        "[NetAcquireTestCode] = '" & AddTicks(NetAcquireTestCode) & "', [EquipmentAnalyserCode] = '" & AddTicks(EquipmentAnalyserCode) & "', [TestName] = '" & AddTicks(TestName) & "', [AnalyserName] = '" & AddTicks(AnalyserName) & "', [DateTimeOfRecord] = '" & DateTimeOfRecord.ToString("dd/MMM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "', [Department] = '" & AddTicks(Department) & "' WHERE [EquipmentAnalyserCode] = '" & AddTicks(EquipmentAnalyserCode) & "' "

            End Select

            Save = ExecuteNonQuery(System.Data.CommandType.Text, sqlQuery)
        End Function

        ''' <summary>
        ''' True means IsDataReaderOK accepted the reader for the matching query. Any exception is
        ''' logged and turned into False, so a database failure looks the same to callers as a
        ''' missing mapping.
        ''' </summary>
        Public Shared Function AnalyserTestCodeMappingExists(EquipmentAnalyserCode As String) As Boolean
            Dim sqlQuery As String = ""

            Try
                sqlQuery = "SELECT * FROM AnalyserTestCodeMapping WHERE [EquipmentAnalyserCode] = '" & AddTicks(EquipmentAnalyserCode) & "' "
                Dim dbReader As SqlDataReader = ExecuteDataReader(CommandType.Text, sqlQuery)
                If IsDataReaderOK(dbReader) Then
                    dbReader.Close()
                    Return True
                Else
                    ' The reader can be Nothing when ExecuteDataReader returns no reader, so it is
                    ' closed only when present.
                    If Not dbReader Is Nothing Then dbReader.Close()
                    Return False
                End If

            Catch ex As Exception
                ErrorLog.LogError("AnalyserTestCodeMapping", "AnalyserTestCodeMappingExists", Err.Erl, Err.Description, sqlQuery, "")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Because this inherits ArrayList, items come back as Object and callers cast them to
        ''' AnalyserTestCodeMapping. Nothing stops other types from being added.
        ''' </summary>
        Public Class AnalyserTestCodeMappingCollection
            Inherits ArrayList
        End Class

        Public Enum ESaveAction
            ESaveActionAdd = 0
            ESaveActionUpdate = 1
        End Enum

    End Class

End Namespace
