' Loads database settings from INI.xml, builds the OLE DB and SqlClient connection strings and
' opens the shared SqlClient Connection. It also provides the helpers that the other modules use
' to query through that connection. GetINI must run first, because ExecuteDataReader and
' ExecuteNonQuery use Connection as it stands and turn any exception into Nothing or False.
' Callers check readers with IsDataReaderOK before reading. GetUID and GetPass supply the
' credentials by picking characters by position from a fixed generated string.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq

Module modINI

    ''' <summary>
    ''' ErrorLog.LogError and LogTrace each open their own connection with this string.
    ''' </summary>
    Public CnxnString As String = ""
    Public SiteName As String = ""
    Public SqlClientCnxnString As String = ""

    ''' <summary>
    ''' Every ExecuteDataReader and ExecuteNonQuery call runs on this connection, which GetINI
    ''' opens.
    ''' </summary>
    Public Connection As SqlConnection = New SqlConnection()
    ''' <summary>
    ''' Reads Server, Database and Site from INI.xml in the application folder. It builds an OLE DB
    ''' string, used by trace and error logging, and a SqlClient string for the shared Connection.
    ''' Any failure is shown in a message box and leaves Connection unopened.
    ''' </summary>
    Public Sub GetINI()
10:
        Const strFN As String = "INI.xml"
        Dim strPath As String = My.Application.Info.DirectoryPath & "\" & strFN
20:
        ' The file is opened here, outside the Try, so a missing or unreadable INI.xml throws to
        ' the caller instead of reaching the message box.
        Dim objXMLreader = XmlReader.Create(strPath)
        objXMLreader.Close()
30:
        Try
40:
            Dim xmlINI As XElement = XElement.Load(strPath)
50:
            ' Each value is the text of a direct child element of the root. A missing element
            ' gives Nothing, which the concatenations below treat as empty.
            Dim strServer As String = xmlINI.<Server>.Value
60:
            Dim strDatabase As String = xmlINI.<Database>.Value
70:
            ' SiteName must be set before the connection strings are built, because GetPass
            ' chooses its last character by it.
            SiteName = xmlINI.<Site>.Value
80:
            CnxnString = "Provider=SQLOLEDB;Data Source=" & strServer & _
                ";Initial Catalog=" & strDatabase & ";User ID=" & GetUID() & _
                ";Password=" & GetPass() & ";"
90:
            ' MultipleActiveResultSets allows several readers to be open on Connection at once.
            ' This matters because ExecuteDataReader leaves each reader for its caller to close.
            SqlClientCnxnString = "Server=" & strServer & ";MultipleActiveResultSets=true" & ";Database=" & strDatabase & ";User ID=" & GetUID() & _
                ";Password=" & GetPass() & ";"
100:
            ' Open the DB connection...
            With Connection
110:
                ' set the connection string
                .ConnectionString = SqlClientCnxnString
120:
                ' open the connection
                .Open()
130:
            End With
        Catch
140:
            MessageBox.Show("GetINI " & Err.Description)
        End Try
    End Sub


    ''' <summary>
    ''' Builds the password from 16 characters picked by 1-based position from GeneratePassString.
    ''' The site comparison ignores case, and the two branches differ only in the position of the
    ''' last character.
    ''' </summary>
    Public Function GetPass() As String
        '10:
        GetPass = ""
        '20:
        Dim strPass As String = GeneratePassString()
        '30:
        If SiteName.ToUpper = "CALRITO" Then
            '40:
            GetPass = Mid(strPass, 30, 1) & Mid(strPass, 6, 1) & Mid(strPass, 25, 1) & Mid(strPass, 45, 1) & Mid(strPass, 9, 1) & Mid(strPass, 25, 1) & _
                Mid(strPass, 23, 1) & Mid(strPass, 20, 1) & Mid(strPass, 7, 1) & Mid(strPass, 20, 1) & Mid(strPass, 23, 1) & Mid(strPass, 55, 1) & Mid(strPass, 85, 1) & _
                Mid(strPass, 63, 1) & Mid(strPass, 61, 1) & Mid(strPass, 59, 1)
            '50:
        Else
            '60:
            GetPass = Mid(strPass, 30, 1) & Mid(strPass, 6, 1) & Mid(strPass, 25, 1) & Mid(strPass, 45, 1) & Mid(strPass, 9, 1) & Mid(strPass, 25, 1) & _
                Mid(strPass, 23, 1) & Mid(strPass, 20, 1) & Mid(strPass, 7, 1) & Mid(strPass, 20, 1) & Mid(strPass, 23, 1) & Mid(strPass, 55, 1) & Mid(strPass, 85, 1) & _
                Mid(strPass, 63, 1) & Mid(strPass, 61, 1) & Mid(strPass, 67, 1)

            '70:
        End If
    End Function

    ''' <summary>
    ''' Builds the user ID the same way from seven positions, independent of SiteName.
    ''' </summary>
    Public Function GetUID() As String
        '10:
        GetUID = ""
        '20:
        Dim strPass As String = GeneratePassString()
        '30:
        GetUID = Mid(strPass, 38, 1) & Mid(strPass, 1, 1) & Mid(strPass, 2, 1) & Mid(strPass, 47, 1) & Mid(strPass, 19, 1) & Mid(strPass, 5, 1) & _
            Mid(strPass, 18, 1)
    End Function

    ''' <summary>
    ''' Returns the same string on every call: lower-case letters, upper-case letters, a fixed run
    ''' of punctuation, then digits. The positions used by GetPass and GetUID index into this
    ''' string.
    ''' </summary>
    Private Function GeneratePassString() As String
        '10:
        Dim i As Integer
        '20:
        GeneratePassString = ""
        '30:
        For i = 97 To 122
            '40:
            GeneratePassString = GeneratePassString & Chr(i)
        Next
        '60:
        For i = 65 To 90
            '70:
            GeneratePassString = GeneratePassString & Chr(i)
        Next
        '90:
        GeneratePassString = GeneratePassString & "!£$%^&*()<>-_+={}[]:@~||;'#,./?"
        '100:
        For i = 48 To 57
            '110:
            GeneratePassString = GeneratePassString & Chr(i)
        Next
    End Function

    ''' <summary>
    ''' Runs the command on the shared Connection and returns the reader still open, so the caller
    ''' must close it.
    ''' </summary>
    Public Function ExecuteDataReader(ByVal CommandType As CommandType, ByVal CommandText As String) As SqlDataReader
10:
        Try
20:
            Dim cmdExecuteDataReaderCommand As New SqlCommand
30:
            Dim drExecuteDataReader As SqlDataReader
40:
            ' With...
            With cmdExecuteDataReaderCommand
50:
                .CommandType = CommandType
60:
                .CommandText = CommandText
70:
                .Connection = Connection
80:
                ' Create an ExecuteReader...
                drExecuteDataReader = .ExecuteReader()
90:
            End With
            ' Return the DataReader (to the calling function)...
            ExecuteDataReader = drExecuteDataReader
        Catch ex As Exception
110:
            ' Any failure, such as a closed connection or an SQL error, returns Nothing instead of
            ' raising.
            ExecuteDataReader = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the statement ran and False on any exception. The count of rows affected
    ''' is discarded.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal CommandType As CommandType, ByVal CommandText As String) As Boolean
10:
        Try
20:
            Dim cmdExecuteNonQueryCommand As New SqlCommand
30:
            ' with...
            With cmdExecuteNonQueryCommand
40:
                .CommandType = CommandType
50:
                .CommandText = CommandText
60:
                .Connection = Connection
70:
                ' Execute the Command...
                cmdExecuteNonQueryCommand.ExecuteNonQuery()
80:
            End With
            Return True
        Catch ex As Exception
100:
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False for Nothing, a closed reader or a reader with no rows. It does not advance the
    ''' reader, so callers still call Read.
    ''' </summary>
    Public Function IsDataReaderOK(ByRef DR As SqlDataReader) As Boolean
        '10:
        If DR Is Nothing Then Return False
        '20:
        If DR.IsClosed Then Return False
        '30:
        If Not DR.HasRows Then Return False
        '40:
        Return True
        '50:
    End Function

End Module
