' Maps rows of the Organisms table to Organism objects and writes them back as SQL text.
' PopulateOrganism copies a single reader row into an instance, PopulateOrganismList applies it to
' each row of a reader, and GetOrganismList supplies that reader for the whole table. Code alone
' identifies a row: GetOrganism, the update branch of Save and OrganismExists all select on it.
' Readers are closed once they are used, except when they arrive already closed.
Imports System.Data.SqlClient
Namespace BusinessLogicLayer.SystemObjects
Public Class Organism
#Region "ENUMS"
	Public Enum ESaveAction
        ESaveActionAdd
        ESaveActionUpdate
    End Enum
#End Region


#Region "variables - private & public "
	Private _Name As String
	Private _GroupName As String
	''' <summary>
	''' A Long, read with CType to Long and written into SQL unquoted.
	''' </summary>
	Private _ListOrder As Long
	Private _Code As String
	Private _ShortName As String
    Private _ReportName As String
	Public Property Name() As String
		Get
			Return _Name
		End Get
		Set(ByVal value As String)
			_Name = value
		End Set
    End Property
	Public Property GroupName() As String
		Get
			Return _GroupName
		End Get
		Set(ByVal value As String)
			_GroupName = value
		End Set
    End Property
	Public Property ListOrder() As Long
		Get
			Return _ListOrder
		End Get
        Set(ByVal value As Long)
			_ListOrder = value
		End Set
    End Property
	Public Property Code() As String
		Get
			Return _Code
		End Get
		Set(ByVal value As String)
			_Code = value
		End Set
    End Property
	Public Property ShortName() As String
		Get
			Return _ShortName
		End Get
		Set(ByVal value As String)
            _ShortName = value
		End Set
	End Property
    Public Property ReportName() As String
        Get
            Return _ReportName
        End Get
        Set(ByVal Value As String)
            _ReportName = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Copies the current row of a reader that is already positioned into OrganismInstance, so Read
    ''' must come first. A DBNull column leaves the property at its previous value; for example, a
    ''' row with a NULL ReportName read into a reused instance keeps the old ReportName. The result
    ''' is always True.
    ''' </summary>
    Public Shared Function PopulateOrganism(ByVal OrganismInstance As Organism, ByVal OrganismReader As SqlDataReader) As Boolean
        With OrganismInstance
            If OrganismReader("Name") IsNot DBNull.Value Then .Name = CType(OrganismReader("Name"), String)
            If OrganismReader("GroupName") IsNot DBNull.Value Then .GroupName = CType(OrganismReader("GroupName"), String)
            If OrganismReader("ListOrder") IsNot DBNull.Value Then .ListOrder = CType(OrganismReader("ListOrder"), Long)
            If OrganismReader("Code") IsNot DBNull.Value Then .Code = CType(OrganismReader("Code"), String)
            If OrganismReader("ShortName") IsNot DBNull.Value Then .ShortName = CType(OrganismReader("ShortName"), String)
            If OrganismReader("ReportName") IsNot DBNull.Value Then .ReportName = CType(OrganismReader("ReportName"), String)
            Return True

        End With

    End Function
#Region "get list of Organisms"
    Public Class OrganismCollection
        Inherits System.Collections.ArrayList
    End Class

    ''' <summary>
    ''' Returns Nothing, not an empty collection, when the reader is Nothing, closed or has no rows,
    ''' and closes the reader in the empty case, so callers must test for Nothing.
    ''' </summary>
    Public Shared Function PopulateOrganismList(ByVal OrganismReader As SqlDataReader) As OrganismCollection

        Dim OrganismCollection As New OrganismCollection

        If OrganismReader Is Nothing Then
            OrganismCollection = Nothing
            Return Nothing
        End If


        If OrganismReader.IsClosed Then
            OrganismCollection = Nothing
            Return Nothing
        End If

        If OrganismReader.Read() = False Then
            OrganismCollection = Nothing
            OrganismReader.Close()
            Return Nothing
        End If

        ' The row already read by the emptiness check is stored here, so the loop continues from
        ' the second row.
        Dim OrganismInstance As New Organism

        PopulateOrganism(OrganismInstance, OrganismReader)

        OrganismCollection.Add(OrganismInstance)

        While OrganismReader.Read()
            Dim NewOrganismInstance As New Organism
            PopulateOrganism(NewOrganismInstance, OrganismReader)
            OrganismCollection.Add(NewOrganismInstance)
        End While


        OrganismReader.Close()
        OrganismReader = Nothing

        Return OrganismCollection

    End Function

    Public Shared Function GetOrganismList() As OrganismCollection
        Dim OrganismReader As SqlDataReader

        ' There is no ORDER BY and ListOrder is not applied, so rows come in the order the server
        ' returns them.
        Dim SqlStatement As String = "SELECT * FROM Organisms"

        OrganismReader = ExecuteDataReader(CommandType.Text, SqlStatement)


        Return PopulateOrganismList(OrganismReader)
    End Function

#End Region
#Region "get Organism based on values in the db record"

    ''' <summary>
    ''' Get Organism that matches the values in the record.
    ''' </summary>
    Public Function GetOrganism(ByVal Code As String) As Boolean

        ' Loads the first row whose Code matches into Me and returns True. It returns False and
        ' leaves Me unchanged when there is no reader, when the reader is closed, or when nothing
        ' matches.
        Dim dr As SqlDataReader
        Dim SqlStatement As String = " SELECT * FROM Organisms WHERE [Code] = '" & AddTicks(Code) & "' "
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
                    Organism.PopulateOrganism(Me, dr)
                    dr.Close()
                    dr = Nothing
                    Return True
                End If
            End If
        End If

    End Function

#End Region


	''' <summary>
	''' Builds an INSERT or an UPDATE and returns ExecuteNonQuery's result. The update both sets
	''' Code and selects on Code, so a changed Code makes it target the row that has the new Code,
	''' not the one that was loaded.
	''' </summary>
	Public Function Save(ByVal SaveAction As ESaveAction) As Boolean

		Dim sqlStatement As String = ""
		Select Case SaveAction
            Case ESaveAction.ESaveActionAdd
                ' ListOrder is concatenated unquoted, and all text columns go through AddTicks
                ' inside quotes.
                sqlStatement = "INSERT INTO [dbo].[Organisms] ([Name], [GroupName], [ListOrder], [Code], [ShortName], [ReportName]) " & _
                        " VALUES ('" & AddTicks(Name) & "', '" & AddTicks(GroupName) & "', " & ListOrder & ", '" & AddTicks(Code) & "', '" & AddTicks(ShortName) & "', '" & AddTicks(ReportName) & "') "
            Case ESaveAction.ESaveActionUpdate
                sqlStatement = "UPDATE [dbo].[Organisms] SET [Name] = '" & AddTicks(Name) & "', [GroupName] = '" & AddTicks(GroupName) & "', [ListOrder] = " & ListOrder & ", [Code] = '" & AddTicks(Code) & "', [ShortName] = '" & AddTicks(ShortName) & "', [ReportName] = '" & AddTicks(ReportName) & _
                     "' WHERE [Code] = '" & AddTicks(Code) & "' "
        End Select
        Return ExecuteNonQuery(CommandType.Text, sqlStatement)

    End Function
    ''' <summary>
    ''' Check if Organism exist already in the Table.
    ''' </summary>
    Public Shared Function OrganismExists(ByVal Code As String) As Boolean
        ' Returns False when IsDataReaderOK rejects the reader or when any exception occurs; an
        ' exception is logged with the statement text first.
        Dim dr As SqlDataReader
        Dim SqlStatement As String = ""
        Try
            SqlStatement = "SELECT * FROM Organisms WHERE [Code] = '" & AddTicks(Code) & "' "
            dr = ExecuteDataReader(CommandType.Text, SqlStatement)
            OrganismExists = IsDataReaderOK(dr)
            If Not dr Is Nothing Then dr.Close()
            Return OrganismExists

        Catch ex As Exception
            ErrorLog.LogError("Organism", "OrganismExists", Err.Erl, Err.Description, SqlStatement, "")

            Return False
        End Try

    End Function
End Class
End Namespace
