' Holds the shared constants and settings for the GeneExpert interface, with helpers that map
' between analyser and NetAcquire test codes, look up list text, split pipe-delimited messages,
' compute checksums and split patient names. The lookups double quotes in their SQL, run it
' through ExecuteDataReader on the shared connection and close the reader before returning. Most
' of them read only the first row. Helpers with a handler log failures through ErrorLog.LogError
' and return a fallback value.
Imports System.Data.SqlClient

Module modGeneExpert

    Public Const gANALYSERID = "GeneExpert"
    ''' <summary>
    ''' ErrorLog.LogError also uses this as the user name on every logged error.
    ''' </summary>
    Public Const CurrentUserName = "GeneExpert"
    ''' <summary>
    ''' These are ASCII control characters under their standard names, held as one-character
    ''' strings.
    ''' </summary>
    Public Const STX As String = ChrW(2)
    Public Const ETX As String = ChrW(3)
    Public Const EOT As String = ChrW(4)
    Public Const ENQ As String = ChrW(5)
    Public Const ACK As String = ChrW(6)
    Public Const NAK As String = ChrW(21)
    Public Const ETB As String = ChrW(23)
    Public CnxnStringBB As String = ""
    Public Connection As SqlClient.SqlConnection = New SqlClient.SqlConnection()
    Public intMessageSendingDelay As Integer = 0
    Public HospName() As String
    Public RxACK As Boolean = False
    Public RxNAK As Boolean = False
    Public lngTimeOut As Integer
    Public lngEligibleHours As Integer
    Public ReceivedACK As Boolean
    Public ReceivedNAK As Boolean


    ''' <summary>
    ''' Returns the Text for one ListType and Code, or an empty string when no row matches or the
    ''' query fails.
    ''' </summary>
    Public Function ListTextForCode(
        ByVal ListType As String,
        ByVal Code As String
    ) As String
        '10:
        Dim objListTextForCodeDR As SqlClient.SqlDataReader
        '20:
        Dim strListTextForCode As String = String.Empty
        '30:
        Dim strListTextForCodeSQL As String = "SELECT Text FROM Lists WHERE ListType = '%listtype' AND Code = '%code'"
        '40:
        strListTextForCodeSQL = Replace(strListTextForCodeSQL, "%listtype", Replace(ListType, "'", "''"))
        '50:		
        strListTextForCodeSQL = Replace(strListTextForCodeSQL, "%code", Replace(Code, "'", "''"))
        '60:
        objListTextForCodeDR = ExecuteDataReader(CommandType.Text, strListTextForCodeSQL)
        '70:
        If IsDataReaderOK(objListTextForCodeDR) Then
            '80:
            objListTextForCodeDR.Read()
            ' Only the first matching row is used.
            strListTextForCode = objListTextForCodeDR("Text").ToString
        End If
        '90:
        If Not objListTextForCodeDR Is Nothing Then objListTextForCodeDR.Close()
        '100:
        Return strListTextForCode
    End Function

    ''' <summary>
    ''' Doubles single quotes and trims, so " O'Neil " becomes "O''Neil".
    ''' </summary>
    Public Function AddTicks(ByVal strText As String) As String
        '10:
        AddTicks = Trim(Replace(strText, "'", "''"))
        '20:
    End Function


    ''' <summary>
    ''' Returns the analyser code mapped to a NetAcquire test code for the named analyser, or an
    ''' empty string when there is no mapping.
    ''' </summary>
    Public Function GetAnalyserCode(ByVal NetAcquireTestCode As String, ByVal AnalyserName As String) As String
        Dim HostCode As String = ""
        ' Both values are quote-doubled but not trimmed, unlike values passed through AddTicks.
        Dim SQL As String = "SELECT EquipmentAnalyserCode FROM AnalyserTestCodeMapping WHERE NetAcquireTestCode = '" & Replace(NetAcquireTestCode, "'", "''") & "' and AnalyserName = '" & Replace(AnalyserName, "'", "''") & "'"
        Dim AnalyserCodesDR As SqlClient.SqlDataReader = ExecuteDataReader(CommandType.Text, SQL)
        If IsDataReaderOK(AnalyserCodesDR) Then
            AnalyserCodesDR.Read()
            HostCode = AnalyserCodesDR("EquipmentAnalyserCode").ToString()
        Else

        End If
        ' The reader is closed whether or not a row was found, so it does not stay open on the
        ' shared connection.
        If Not AnalyserCodesDR Is Nothing Then AnalyserCodesDR.Close()
        Return HostCode
    End Function

    ''' <summary>
    ''' Maps a code received from the analyser back to a department's NetAcquire test code. When no
    ''' row matches or the column is NULL, the original untrimmed HostCode is returned, because the
    ''' return value is set before AddTicks trims it.
    ''' </summary>
    Public Function GetNetAcquireCode(ByVal HostCode As String, ByVal Department As String) As String
        '10:
        GetNetAcquireCode = HostCode
        '20:
        HostCode = AddTicks(HostCode)
        '30:
        Dim SQL As String
        '40:	
        SQL = "SELECT NetAcquireTestCode FROM AnalyserTestCodeMapping WHERE EquipmentAnalyserCode = '%hostcode' AND Department = '%department' AND AnalyserName = 'GeneExpert'"
        '50:
        SQL = Replace(SQL, "%hostcode", HostCode)
        '60:
        SQL = Replace(SQL, "%department", Replace(Department, "'", "''"))
        '70:		
        Dim objTestCodesDR As SqlClient.SqlDataReader
        '80:	
        objTestCodesDR = ExecuteDataReader(CommandType.Text, SQL)
        '90:
        If IsDataReaderOK(objTestCodesDR) Then
            '100:
            objTestCodesDR.Read()
            '110:		
            If Not objTestCodesDR("NetAcquireTestCode") Is DBNull.Value Then
                '120:
                GetNetAcquireCode = objTestCodesDR("NetAcquireTestCode").ToString
                '130:
            End If
        End If
        If Not objTestCodesDR Is Nothing Then objTestCodesDR.Close()
        '140:
        Exit Function
    End Function

    '*********************************************************************************************
    '* Procedure: CalcCheckSum1
    '* Purpose:   Calculate Checksum Value
    '*********************************************************************************************
    Public Function CalcCheckSum1(ByVal s As String) As String
        '20:
        Dim i As Integer
        '30:
        Dim chksumdec As Long
        '40:
        chksumdec = 0
        ' Sums the character codes. For "AB" that is 65 + 66 = 131, hex 83, returned as "0083".
        ' Right keeps the last four hex digits, so a sum of &H12345 gives "2345".
        Try
            '50:
            For i = 1 To Len(s)
                '60:
                chksumdec = chksumdec + Asc(Mid$(s, i, 1))
                '70: Next
            Next
        Catch ex As Exception
            ' The failure is logged under the name CalcCheckSum, and the partial sum is still
            ' formatted and returned.
            Call ErrorLog.LogError("modGeneExpert", "CalcCheckSum", Erl, Err.Description, "")
        End Try
        '80:
        CalcCheckSum1 = Right("0000" + Hex(chksumdec), 4)
    End Function

    '*********************************************************************************************
    '* Procedure:  CalcCheckSum
    '* Purpose:    Calculate Checksum Value
    '*********************************************************************************************
    Public Function CalcCheckSum(ByVal s As String) As Long
        '20:
        Dim i As Integer
        '30:
        Dim chksumdec As Long
        '40:
        chksumdec = 0
        ' Computes the same sum as CalcCheckSum1, reduced modulo 256 to the range 0 to 255. For
        ' example "ABCD" sums to 266, which gives 10.
        Try
            '50:
            For i = 1 To Len(s)
                '60:
                chksumdec = chksumdec + Asc(Mid$(s, i, 1))
                '70: Next
            Next
        Catch ex As Exception
            ' The failure is logged, and whatever partial sum was reached is still reduced and
            ' returned.
            Call ErrorLog.LogError("modGeneExpert", "CalcCheckSum", Erl, Err.Description, "")
        End Try
        '80:
        CalcCheckSum = chksumdec Mod 256
    End Function

    '*********************************************************************************************
    '* Procedure:	GetMessageComponent
    '*********************************************************************************************
    Public Function GetMessageComponent(ByVal S As String, ByVal SectionNo As Integer, ByVal ComponentNo As Integer) As String
        '10:
        On Error GoTo LocalError
        '20:
        Dim strSectionArray() As String
        '30:
        Dim strComponentArray() As String
        '40:
        strSectionArray = Split(S, "|")
        '50:
        strComponentArray = Split(strSectionArray(SectionNo), "^")
        '60:
        GetMessageComponent = strComponentArray(ComponentNo)
        '70:
        Exit Function
' Reached when S has fewer sections or components than requested. Indexes are zero-based, so for
' "A|B^C|D" section 1 component 1 is "C". The failure is logged with S as the statement, and the
' function returns Nothing.
LocalError:
        '80:
        Dim strError As String = Err.Description
        '90:
        Call ErrorLog.LogError("modGeneExpert", "GetMessageComponent", Err.Erl, strError, S)
    End Function

    '*********************************************************************************************
    '* Procedure:	ForenameFor
    '*********************************************************************************************
    Public Function ForenameFor(ByVal PatName As String) As String
        ' 10:
        ForenameFor = ""
        '20:	
        Dim arrFullName() As String
        '30:
        arrFullName = Split(PatName, " ")
        ' 40:
        If UBound(arrFullName) > 0 Then
            ' 50:
            ForenameFor = Trim(Replace(PatName, arrFullName(0), "", 1, 1))
            ' 60:
        End If
        ' 70:
        Exit Function
        ' 80:
    End Function


    '*********************************************************************************************
    '* Procedure:	SurnameFor
    '*********************************************************************************************
    Public Function SurnameFor(ByVal PatName As String) As String
        ' 10:
        Dim arrFullName() As String
        '20:
        arrFullName = Split(PatName, " ")
        ' 30:
        SurnameFor = arrFullName(0)
        ' 40:
        Exit Function
        ' 50:
    End Function

    ''' <summary>
    ''' True when ListType has an entry whose Text equals ItemName ignoring case. False when there
    ''' is none or when the query fails.
    ''' </summary>
    Public Function ItemExistsInTheList(ByVal ItemName As String, ByVal ListType As String) As Boolean
10:
        Dim sql As String = ""
20:
        Dim dr As SqlClient.SqlDataReader = Nothing
30:
        ItemExistsInTheList = False
40:
        Try
50:
            ' The database compares UPPER(Text) with the upper-cased name, and the loop below
            ' checks each returned row again in VB.
            sql = "SELECT * FROM Lists WHERE ListType = '" & Replace(ListType, "'", "''") & "' AND UPPER(Text) = '" & Replace(UCase(ItemName), "'", "''") & "'"
60:
            dr = ExecuteDataReader(CommandType.Text, sql)
70:
            If IsDataReaderOK(dr) Then
80:
                ' Every returned row is read, and a match sets the result without stopping the
                ' loop.
                Do While dr.Read()
90:
                    If UCase(ItemName) = UCase(dr("Text").ToString) Then
100:
                        ItemExistsInTheList = True
110:
                    End If
120:
                Loop
130:
            Else
140:
                ItemExistsInTheList = False
150:
            End If
160:
        Catch ex As Exception
170:
            ' The failure is logged under the module name basHealthLink.
            Call ErrorLog.LogError("basHealthLink", "ItemExistsInTheList", Err.Erl, Err.Description, sql)
180:
        Finally
            ' The reader is closed on both the normal and the failed path.
            If Not dr Is Nothing Then dr.Close()
        End Try
190:
    End Function

End Module
