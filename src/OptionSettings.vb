''' <summary>
''' Stores and reads named option values in the Options table, keyed by Description and UserName,
''' through the shared SqlClient Connection from modINI. SaveOptionSetting writes with an
''' update-or-insert batch, and GetOptionSetting returns the stored Contents or the caller's
''' default. Both pass exceptions to ErrorLog.LogError with the SQL they built.
''' </summary>
Module OptionSettings


    ''' <summary>
    ''' An omitted UserName saves under an empty UserName, which is the key GetOptionSetting reads
    ''' when its own UserName is omitted.
    ''' </summary>
    Public Sub SaveOptionSetting( _
       ByVal Description As String, _
       ByVal Contents As String, _
       Optional ByVal UserName As String = "")
10:
        Dim strSQL As String = ""
        Dim strContents As String
        Dim strUserName As String
20:
        Try
30:
            ' Escape tick characters in VB - replace ' with '' ...
            strContents = AddTicks(Contents)
40:
            ' AddTicks also trims, so " value " is saved as "value". Description below is only
            ' quote-doubled and keeps its spaces.
            strUserName = AddTicks(UserName)
50:
            Description = Replace(Description, "'", "''")
            ' The batch updates Contents when a matching row exists and inserts one otherwise, so
            ' repeated saves keep a single row per Description and UserName.
            strSQL = "IF EXISTS (SELECT * FROM Options WHERE " & _
               "           Description = '" & Description & "'" & _
               "            AND UserName = '" & strUserName & "')" & _
               "   UPDATE Options" & _
               "   SET Contents = '" & strContents & "'" & _
               "   WHERE Description = '" & Description & "'" & _
               "   AND UserName = '" & strUserName & "' ELSE" & _
               "   INSERT INTO Options " & _
               "  (Description, Contents, UserName )" & _
               " VALUES (" & _
               "   '" & Description & "'," & _
               "   '" & strContents & "'," & _
               "   '" & strUserName & "')"
60:
            ' ExecuteNonQuery catches its own exceptions and returns False, which is ignored here,
            ' so a database failure does not reach the Catch below.
            ExecuteNonQuery(CommandType.Text, strSQL)
70:
        Catch ex As Exception
80:
            Dim strError As String = Err.Description
90:
            ' Erl is the number of the last numbered label passed, for example 50 if building the
            ' SQL failed.
            Dim lngErl = Erl
100:
            ErrorLog.LogError("OptionSettings", "SaveOptionSetting", lngErl, strError, strSQL)
110:
        End Try
    End Sub

    ' Function to get an options setting from the database...
    Public Function GetOptionSetting(
               ByVal Description As String,
               ByVal DefaultValue As String,
               Optional ByVal UserName As String = "") As String
10:
        ' The default stands unless a row is read, so a missing setting or a failed query returns
        ' DefaultValue.
        GetOptionSetting = DefaultValue
20:
        Dim strSQL As String = ""
        Dim drOpSetDataReader As SqlClient.SqlDataReader
30:
        Try
40:
            ' COALESCE makes a NULL UserName match an empty one.
            strSQL = "SELECT Contents FROM Options " & _
                "WHERE Description = '" & Replace(Description, "'", "''") & "' AND" & _
                " COALESCE(UserName, '') = '" & AddTicks(UserName) & "'"
50:
            ' ExecuteDataReader returns Nothing on failure, and IsDataReaderOK below treats that
            ' the same as no rows.
            drOpSetDataReader = ExecuteDataReader(CommandType.Text, strSQL)
60:
            ' Is there a problem with the DataReader?
            If IsDataReaderOK(drOpSetDataReader) Then
70:
                ' Read the first value from the datareader...
                drOpSetDataReader.Read()
80:
                ' Return it value to the calling function...
                GetOptionSetting = drOpSetDataReader("Contents").ToString
90:
            End If
100:
            ' Close the DataReader...
            drOpSetDataReader.Close()
110:
        Catch ex As Exception
120:
            ' If a problem...
            Dim strError As String = Err.Description
130:
            Dim lngErl = Erl
140:
            ErrorLog.LogError("OptionSettings", "GetOptionSetting", lngErl, strError, strSQL)
150:
        End Try
160:
    End Function

End Module
