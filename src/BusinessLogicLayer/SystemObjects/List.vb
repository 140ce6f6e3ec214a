' Maps rows of the Lists table to List objects and writes them back as SQL text. PopulateList
' copies one reader row into an instance, PopulateListList applies it to every row of a reader,
' and GetListList supplies a reader over the whole table. A row is identified by Code together
' with ListType: GetList, the update branch of Save and ListExists all select on that pair. All
' database access goes through ExecuteDataReader and ExecuteNonQuery, and readers are closed here
' once they have been consumed.
Imports System.Data.SqlClient
Namespace BusinessLogicLayer.SystemObjects
Public Class List
#Region "ENUMS"
	Public Enum ESaveAction
        ESaveActionAdd
        ESaveActionUpdate
    End Enum
#End Region


#Region "variables - private & public "
	Private _Code As String
	Private _ListType As String
	Private _Text As String
	Private _ListOrder As Integer
	Private _InUse As Boolean
	''' <summary>
	''' Holds the value of the Default column (see PopulateList).
	''' </summary>
	Private _Def As String
	Public Property Code() As String
		Get
			Return _Code
		End Get
		Set(ByVal value As String)
			_Code = value
		End Set
	End Property
	Public Property ListType() As String
		Get
			Return _ListType
		End Get
		Set(ByVal value As String)
			_ListType = value
		End Set
	End Property
	Public Property Text() As String
		Get
			Return _Text
		End Get
		Set(ByVal value As String)
			_Text = value
		End Set
	End Property
	Public Property ListOrder() As Integer
		Get
			Return _ListOrder
		End Get
		Set(ByVal value As Integer)
			_ListOrder = value
		End Set
	End Property
	Public Property InUse() As Boolean
		Get
			Return _InUse
		End Get
		Set(ByVal value As Boolean)
			_InUse = value
		End Set
	End Property
    Public Property [Def]() As String
        Get
            Return _Def
        End Get
        Set(ByVal Value As String)
            _Def = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Copies the current row of a reader that is already positioned into ListInstance, so Read
    ''' must be called first. A DBNull column leaves the matching property at its previous value, so
    ''' a reused instance can mix old and new values. The Default column maps to Def. The result is
    ''' always True.
    ''' </summary>
    Public Shared Function PopulateList(ByVal ListInstance As List, ByVal ListReader As SqlDataReader) As Boolean
        With ListInstance
            If ListReader("Code") IsNot DBNull.Value Then .Code = CType(ListReader("Code"), String)
            If ListReader("ListType") IsNot DBNull.Value Then .ListType = CType(ListReader("ListType"), String)
            If ListReader("Text") IsNot DBNull.Value Then .Text = CType(ListReader("Text"), String)
            If ListReader("ListOrder") IsNot DBNull.Value Then .ListOrder = CType(ListReader("ListOrder"), Integer)
            If ListReader("InUse") IsNot DBNull.Value Then .InUse = CType(ListReader("InUse"), Boolean)
            If ListReader("Default") IsNot DBNull.Value Then .[Def] = CType(ListReader("Default"), String)
            Return True
        End With
    End Function
#Region "get list of Lists"
    ''' <summary>
    ''' Untyped ArrayList of List instances, so items must be cast back to List when read.
    ''' </summary>
    Public Class ListCollection
        Inherits System.Collections.ArrayList
    End Class

    ''' <summary>
    ''' Returns Nothing, not an empty collection, when the reader is Nothing, already closed or has
    ''' no rows, so callers must test for Nothing. The emptiness check performs the first Read,
    ''' which is why that row is stored before the loop; starting with the loop would skip it.
    ''' </summary>
    Public Shared Function PopulateListList(ByVal ListReader As SqlDataReader) As ListCollection
        Dim ListCollection As New ListCollection
        If ListReader Is Nothing Then
            ListCollection = Nothing
            Return Nothing
        End If
        If ListReader.IsClosed Then
            ListCollection = Nothing
            Return Nothing
        End If
        If ListReader.Read() = False Then
            ListCollection = Nothing
            ListReader.Close()
            Return Nothing
        End If
        Dim ListInstance As New List
        PopulateList(ListInstance, ListReader)
        ListCollection.Add(ListInstance)
        While ListReader.Read()
            Dim NewListInstance As New List
            PopulateList(NewListInstance, ListReader)
            ListCollection.Add(NewListInstance)
        End While
        ListReader.Close()
        ListReader = Nothing
        Return ListCollection
    End Function

    Public Shared Function GetListList() As ListCollection
        Dim ListReader As SqlDataReader
        ' There is no ORDER BY, so rows come in the order the server returns them. The query uses
        ' SELECT *, so every column PopulateList reads by name must exist in the table.
        Dim SqlStatement As String = "SELECT * FROM Lists"
        ListReader = ExecuteDataReader(CommandType.Text, SqlStatement)
        Return PopulateListList(ListReader)
    End Function
#End Region

#Region "get List based on values in the db record"
    ''' <summary>
    ''' Get List that matches the values in the record.
    ''' </summary>
    Public Function GetList(ByVal Code As String, ByVal ListType As String) As Boolean
        ' Fills Me from the first row that matches Code and ListType and returns True; any further
        ' matches are ignored. It returns False and leaves Me unchanged when the reader is
        ' Nothing, closed or empty.
        Dim dr As SqlDataReader
        Dim SqlStatement As String = " SELECT * FROM Lists WHERE [Code] = '" & AddTicks(Code) & "' " & " AND [ListType] = '" & AddTicks(ListType) & "' "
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
                    List.PopulateList(Me, dr)
                    dr.Close()
                    dr = Nothing
                    Return True
                End If
            End If
        End If
    End Function
#End Region

    ''' <summary>
    ''' Builds an INSERT or an UPDATE from the current property values and returns what
    ''' ExecuteNonQuery reports. The update writes Code and ListType into SET and also selects on
    ''' them. Changing Code from A to B and then saving with ESaveActionUpdate therefore targets a
    ''' row with Code B, and the A row is left as it was.
    ''' </summary>
    Public Function Save(ByVal SaveAction As ESaveAction) As Boolean
        Dim sqlStatement As String = ""
        Select Case SaveAction
            Case ESaveAction.ESaveActionAdd
                ' ListOrder is written unquoted as a number, and every other column, InUse
                ' included, goes through AddTicks into a quoted literal.
                sqlStatement = "INSERT INTO [dbo].[Lists] ([Code], [ListType], [Text], [ListOrder], [InUse], [Default]) " & _
                        " VALUES ('" & AddTicks(Code) & "', '" & AddTicks(ListType) & "', '" & AddTicks(Text) & _
                                    "', " & ListOrder & ", '" & AddTicks(InUse) & _
                                    "', '" & AddTicks([Def]) & _
                        "') "
            Case ESaveAction.ESaveActionUpdate
                sqlStatement = "UPDATE [dbo].[Lists] SET [Code] = '" & AddTicks(Code) & "', [ListType] = '" & AddTicks(ListType) & "', [Text] = '" & AddTicks(Text) & "', [ListOrder] = " & ListOrder & _
                                    ", [InUse] = '" & AddTicks(InUse) & "', [Default] = '" & AddTicks([Def]) & _
                                    "' " & " WHERE [Code] = '" & AddTicks(Code) & "' " & " AND [ListType] = '" & AddTicks(ListType) & "' "
        End Select
        Return ExecuteNonQuery(CommandType.Text, sqlStatement)
    End Function

    ''' <summary>
    ''' Returns True when IsDataReaderOK accepts the reader for this Code and ListType. Any
    ''' exception is logged with the statement text and returns False, so False can mean either that
    ''' there is no row or that the query failed.
    ''' </summary>
    Public Shared Function ListExists(ByVal Code As String, ByVal ListType As String) As Boolean
        Dim dr As SqlDataReader
        Dim SqlStatement As String = ""
        Try
            SqlStatement = "SELECT * FROM Lists WHERE [Code] = '" & AddTicks(Code) & "' " & " AND [ListType] = '" & AddTicks(ListType) & "' "
            dr = ExecuteDataReader(CommandType.Text, SqlStatement)
            ListExists = IsDataReaderOK(dr)
            If Not dr Is Nothing Then dr.Close()
            Return ListExists
        Catch ex As Exception
            ErrorLog.LogError("List", "ListExists", Err.Erl, Err.Description, SqlStatement, "")
            Return False
        End Try
    End Function

	Public Shared Function ListExistByName(ByVal Name As String, ByVal ListType As String) As Boolean
		Dim dr As SqlDataReader
		Dim SqlStatement As String = ""
		Try
			' Matches on Text rather than Code, ignoring case because both sides are upper-cased,
			' while ListType is compared exactly. A Nothing Name throws at ToUpper, and the Catch
			' turns that into False.
			SqlStatement = "SELECT * FROM Lists WHERE UPPER([Text]) = '" & AddTicks(Name.ToUpper) & "' " & " AND [ListType] = '" & AddTicks(ListType) & "' "
			dr = ExecuteDataReader(CommandType.Text, SqlStatement)
			ListExistByName = IsDataReaderOK(dr)
			If Not dr Is Nothing Then dr.Close()
			Return ListExistByName
		Catch ex As Exception
			ErrorLog.LogError("List", "ListExists", Err.Erl, Err.Description, SqlStatement, "")
			Return False
		End Try
	End Function

End Class
End Namespace
