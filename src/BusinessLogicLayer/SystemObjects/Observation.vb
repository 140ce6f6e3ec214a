' Maps rows of the Observations table to Observation objects and writes them back as SQL text.
' PopulateObservation copies one reader row into an instance, PopulateObservationList applies it
' to every row of a reader, and GetObservationList supplies a reader over the whole table. A row
' is identified by SampleID together with Discipline: GetObservation, the update branch of Save
' and ObservationExists all select on that pair.
Imports System.Data.SqlClient
Namespace BusinessLogicLayer.SystemObjects
Public Class Observation
#Region "ENUMS"
	Public Enum ESaveAction
	    ESaveActionAdd
	    ESaveActionUpdate
	End Enum
#End Region


#Region "variables - private & public "
	''' <summary>
	''' A Double that is written into every statement unquoted, as a numeric literal.
	''' </summary>
	Private _SampleID As Double
	Private _Discipline As String
	Private _Comment As String
	Private _UserName As String
	''' <summary>
	''' Remains DateTime.MinValue until it is set or read from a non-null column.
	''' </summary>
	Private _DateTimeOfRecord As DateTime
	Public Property SampleID() As Double
		Get
			Return _SampleID
		End Get
		Set(ByVal value As Double)
			_SampleID = value
		End Set
	End Property
	Public Property Discipline() As String
		Get
			Return _Discipline
		End Get
		Set(ByVal value As String)
			_Discipline = value
		End Set
	End Property
	Public Property Comment() As String
		Get
			Return _Comment
		End Get
		Set(ByVal value As String)
			_Comment = value
		End Set
	End Property
	Public Property UserName() As String
		Get
			Return _UserName
		End Get
		Set(ByVal value As String)
			_UserName = value
		End Set
	End Property
	Public Property DateTimeOfRecord() As DateTime
		Get
			Return _DateTimeOfRecord
		End Get
		Set(ByVal value As DateTime)
			_DateTimeOfRecord = value
		End Set
	End Property
#End Region

	''' <summary>
	''' Copies the current row of a reader that is already positioned into ObservationInstance. A
	''' DBNull column leaves the previous property value in place, so a NULL DateTimeOfRecord on a
	''' new instance stays MinValue. The result is always True.
	''' </summary>
	Public Shared Function PopulateObservation(ByVal ObservationInstance As Observation, ByVal ObservationReader As SqlDataReader) As Boolean
		With ObservationInstance
			If ObservationReader("SampleID") IsNot DBNull.Value Then .SampleID = CType(ObservationReader("SampleID"), Double)
			If ObservationReader("Discipline") IsNot DBNull.Value Then .Discipline = CType(ObservationReader("Discipline"), String)
			If ObservationReader("Comment") IsNot DBNull.Value Then .Comment = CType(ObservationReader("Comment"), String)
			If ObservationReader("UserName") IsNot DBNull.Value Then .UserName = CType(ObservationReader("UserName"), String)
			If ObservationReader("DateTimeOfRecord") IsNot DBNull.Value Then .DateTimeOfRecord = CType(ObservationReader("DateTimeOfRecord"), DateTime)
			Return True
		End With
	End Function
#Region "get list of Observations"
	Public Class ObservationCollection
		Inherits System.Collections.ArrayList
	End Class

	''' <summary>
	''' Returns Nothing, not an empty collection, when the reader is Nothing, closed or empty, and
	''' closes the reader in the empty case. Otherwise it returns one Observation per row. The
	''' emptiness check consumes the first row, so that row is added before the loop.
	''' </summary>
	Public Shared Function PopulateObservationList(ByVal ObservationReader As SqlDataReader) As ObservationCollection
		Dim ObservationCollection As New ObservationCollection
		If ObservationReader Is Nothing Then
			ObservationCollection = Nothing
			Return Nothing
		End If
		If ObservationReader.IsClosed Then
			ObservationCollection = Nothing
			Return Nothing
		End If
		If ObservationReader.Read() = False Then
			ObservationCollection = Nothing
			ObservationReader.Close()
			Return Nothing
		End If
		Dim ObservationInstance As New Observation
		PopulateObservation(ObservationInstance, ObservationReader)
		ObservationCollection.Add(ObservationInstance)
		While ObservationReader.Read()
			Dim NewObservationInstance As New Observation
			PopulateObservation(NewObservationInstance, ObservationReader)
			ObservationCollection.Add(NewObservationInstance)
		End While
		ObservationReader.Close()
		ObservationReader = Nothing
		Return ObservationCollection
	End Function

	Public Shared Function GetObservationList() As ObservationCollection
		Dim ObservationReader As SqlDataReader
		' There is no ORDER BY, so rows come in the order the server returns them.
		Dim SqlStatement As String = "SELECT * FROM Observations"
		ObservationReader = ExecuteDataReader(CommandType.Text, SqlStatement)
		Return PopulateObservationList(ObservationReader)
	End Function
#End Region

#Region "get Observation based on values in the db record"
	''' <summary>
	''' Get Observation that matches the values in the record.
	''' </summary>
	Public Function GetObservation(ByVal SampleID As Double, ByVal Discipline As String) As Boolean
		' Fills Me from the first row that matches SampleID and Discipline and returns True. It
		' returns False and leaves Me unchanged when the reader is Nothing, closed or has no rows.
		Dim dr As SqlDataReader
		Dim SqlStatement As String = " SELECT * FROM Observations WHERE [SampleID] = " & SampleID & " AND [Discipline] = '" & AddTicks(Discipline) & "' "
		dr = ExecuteDataReader(CommandType.Text, SqlStatement)
		If dr Is Nothing Then
			Return False
		Else
			If dr.IsClosed Then
				dr = Nothing
				Return False
			Else
				If dr.Read = False Then
					dr.Close()
					dr = Nothing
					Return False
				Else
					Observation.PopulateObservation(Me, dr)
					dr.Close()
					dr = Nothing
					Return True
				End If
			End If
		End If
	End Function
#End Region

	''' <summary>
	''' Builds an INSERT or an UPDATE from the current values and returns ExecuteNonQuery's result.
	''' The update writes SampleID and Discipline into SET and also selects on them, so in practice
	''' it only changes Comment, UserName and DateTimeOfRecord. Altering a key property before
	''' saving makes it look for a different row.
	''' </summary>
	Public Function Save(ByVal SaveAction As ESaveAction) As Boolean
		Dim sqlStatement As String = ""
		Select Case SaveAction
            Case ESaveAction.ESaveActionAdd
                ' The date is written as two-digit day, abbreviated month name, four-digit year
                ' and 24-hour time. The month name is English whatever the culture. An unset
                ' DateTimeOfRecord is DateTime.MinValue and is sent as year 0001, so set it before
                ' saving.
                sqlStatement = "INSERT INTO [dbo].[Observations] ([SampleID], [Discipline], [Comment], [UserName], [DateTimeOfRecord]) " & _
                        " VALUES (" & SampleID & ", '" & AddTicks(Discipline) & "', '" & AddTicks(Comment) & "', '" & AddTicks(UserName) & "', '" & DateTimeOfRecord.ToString("dd/MMM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & _
                    "') "
            Case ESaveAction.ESaveActionUpdate
                ' Uses the same date format as the insert, so an unset DateTimeOfRecord is written
                ' as year 0001 here as well.
                sqlStatement = "UPDATE [dbo].[Observations] SET [SampleID] = " & SampleID & ", [Discipline] = '" & AddTicks(Discipline) & "', [Comment] = '" & AddTicks(Comment) & "', [UserName] = '" & AddTicks(UserName) & "', [DateTimeOfRecord] = '" & DateTimeOfRecord.ToString("dd/MMM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & _
                                "' WHERE [SampleID] = " & SampleID & " AND [Discipline] = '" & AddTicks(Discipline) & "' "
        End Select
        Return ExecuteNonQuery(CommandType.Text, sqlStatement)
    End Function

    ''' <summary>
    ''' Returns True when IsDataReaderOK accepts the reader for this SampleID and Discipline. An
    ''' exception is logged with the statement text and returns False, so False also covers a failed
    ''' query.
    ''' </summary>
    Public Shared Function ObservationExists(ByVal SampleID As Double, ByVal Discipline As String) As Boolean
        Dim dr As SqlDataReader
        Dim SqlStatement As String = ""
        Try
            SqlStatement = "SELECT * FROM Observations WHERE [SampleID] = " & SampleID & " AND [Discipline] = '" & AddTicks(Discipline) & "' "
            dr = ExecuteDataReader(CommandType.Text, SqlStatement)
            ObservationExists = IsDataReaderOK(dr)
            If Not dr Is Nothing Then dr.Close()
            Return ObservationExists
        Catch ex As Exception
            ErrorLog.LogError("Observation", "ObservationExists", Err.Erl, Err.Description, SqlStatement, "")
            Return False
        End Try
    End Function

End Class
End Namespace
