''' <summary>
''' Parses one pipe-delimited instrument record into a single test result. Parse splits the line on
''' "|" and takes the record type from its first character. Q and O records set only SampleID from
''' field 2, while R records fill the code, result, units, range, flag, final state, validator, run
''' time and analyser from fixed field positions, some split again on "^" or "-". Parse sets only
''' the fields the record type covers, so one instance fed several records keeps values from the
''' earlier ones. For example, a SampleID from an O record survives a later R record. Errors are
''' logged and swallowed.
''' </summary>
Public Class ResultRecord
    ''' <summary>
    ''' Has no initializer, so SampleID is Nothing until a Q or O record is parsed, while the other
    ''' text fields start as empty strings.
    ''' </summary>
    Private m_SampleID As String
    Private m_Code As String = ""
    Private m_Result As String = ""
    Private m_Units As String = ""
    Private m_IsFinal As Boolean = False
    Private m_ValidatedBy As String = ""
    Private m_IsQC As Boolean = False
    ''' <summary>
    ''' The default run time is the moment the object was created. An R record replaces it only when
    ''' field 12 holds at least 12 characters.
    ''' </summary>
    Private m_RunDateTime As String = Format(Now, "dd/MMM/yyyy HH:mm:ss")
    Private m_NormalLow As String = ""
    Private m_NormalHigh As String = ""
    Private m_Flag As String = ""
    Private m_Comment As String = ""
    Private m_Analyser As String = ""

    Public Property SampleID() As String
        Get
            Return m_SampleID
        End Get
        Set(ByVal Value As String)
            m_SampleID = Value
        End Set
    End Property

    Public Property Code() As String
        Get
            Return m_Code
        End Get
        Set(ByVal Value As String)
            m_Code = Value
        End Set
    End Property

    Public Property Result() As String
        Get
            Return m_Result
        End Get
        Set(ByVal Value As String)
            m_Result = Value
        End Set
    End Property

    Public Property Units() As String
        Get
            Return m_Units
        End Get
        Set(ByVal Value As String)
            m_Units = Value
        End Set
    End Property

    Public Property IsFinal() As Boolean
        Get
            Return m_IsFinal
        End Get
        Set(ByVal Value As Boolean)
            m_IsFinal = Value
        End Set
    End Property

    Public Property ValidatedBy() As String
        Get
            Return m_ValidatedBy
        End Get
        Set(ByVal Value As String)
            m_ValidatedBy = Value
        End Set
    End Property

    Public Property IsQC() As Boolean
        Get
            Return m_IsQC
        End Get
        Set(ByVal Value As Boolean)
            m_IsQC = Value
        End Set
    End Property

    Public Property RunDateTime() As String
        Get
            Return m_RunDateTime
        End Get
        Set(ByVal Value As String)
            m_RunDateTime = Value
        End Set
    End Property

    Public Property NormalLow() As String
        Get
            Return m_NormalLow
        End Get
        Set(ByVal Value As String)
            m_NormalLow = Value
        End Set
    End Property

    Public Property NormalHigh() As String
        Get
            Return m_NormalHigh
        End Get
        Set(ByVal Value As String)
            m_NormalHigh = Value
        End Set
    End Property

    Public Property Flag() As String
        Get
            Return m_Flag
        End Get
        Set(ByVal Value As String)
            m_Flag = Value
        End Set
    End Property

    Public Property Comment() As String
        Get
            Return m_Comment
        End Get
        Set(ByVal Value As String)
            m_Comment = Value
        End Set
    End Property

    Public Property Analyser() As String
        Get
            Return m_Analyser
        End Get
        Set(ByVal Value As String)
            m_Analyser = Value
        End Set
    End Property

    Public Sub Parse(ByVal s As String)

        Dim AReadingArr() As String
        Dim ARecordArr() As String
        Dim RecordType As String
        Dim ErrorLocation As Integer = 10

        ' Fields are counted from 0, and field 0 holds the record type letter. For "O|1|S123|..."
        ' field 2 is S123. An index past the end of the array throws and is caught below, leaving
        ' earlier fields set.
        ARecordArr = Split(s, "|")
        ErrorLocation = 20
        'A typical Result record is:
        '<STX>R|<FRAME>|<TARGET>^<Fam>^<Name>^^^<RFU>|<ABORT>^<ERROR>|<ANALYTE>|<RESULT>|<UNITS>|<POS RANGE>|<LIS FLAG>|<ABBOTT FLAG>|<R STATUS>|<C STATUS>|<QUA1>^<QUA2>|<OPERATOR>|<INPUTS>|<DATE/TIME>^<CARTERGENT><TAB><#CC Reading<CR>
        ErrorLocation = 30
        ' Only the very first character is checked, case-sensitively. Any other first character
        ' matches no case and leaves the object unchanged.
        RecordType = Mid(s, 1, 1)
        ErrorLocation = 40
        Try
            ErrorLocation = 50
            Select Case RecordType
                Case "Q"
                    ErrorLocation = 60
                    m_SampleID = ARecordArr(2)
                    ErrorLocation = 70
                Case "O"
                    m_SampleID = ARecordArr(2)
                    ErrorLocation = 80
                Case "R"
                    ErrorLocation = 110
                    ' The test code is the part of field 2 before its first caret, and the result
                    ' likewise comes from field 5.
                    AReadingArr = Split(ARecordArr(2), "^")
                    ErrorLocation = 120
                    m_Code = AReadingArr(0)
                    ErrorLocation = 130
                    AReadingArr = Split(ARecordArr(5), "^")
                    ErrorLocation = 140
                    m_Result = AReadingArr(0)
                    ErrorLocation = 150
                    m_Units = ARecordArr(6)
                    ErrorLocation = 160
                    ' The range must split on "-" into exactly two parts: "3.5-5.0" gives low 3.5
                    ' and high 5.0. An empty field, a single value, or a negative bound such as
                    ' "-1-5" (three parts) falls back to 0 and 9999.
                    AReadingArr = Split(ARecordArr(7), "-")
                    ErrorLocation = 170
                    If UBound(AReadingArr) = 1 Then
                        ErrorLocation = 180
                        m_NormalLow = AReadingArr(0)
                        ErrorLocation = 190
                        m_NormalHigh = AReadingArr(1)
                        ErrorLocation = 200
                    Else
                        ErrorLocation = 210
                        m_NormalLow = "0"
                        ErrorLocation = 220
                        m_NormalHigh = "9999"
                        ErrorLocation = 230
                    End If
                    ErrorLocation = 240
                    m_Flag = ARecordArr(8)
                    ErrorLocation = 250
                    ' Known flag codes are replaced by words; any other value, including an empty
                    ' one, is kept exactly as received.
                    Select Case m_Flag
                        Case "L"
                            m_Flag = "Low"
                            ErrorLocation = 260
                        Case "H"
                            m_Flag = "High"
                            ErrorLocation = 270
                        Case "LL"
                            m_Flag = "Panic low"
                            ErrorLocation = 280
                        Case "HH"
                            m_Flag = "Panic high"
                            ErrorLocation = 290
                        Case ">"
                            m_Flag = "Out if linearity"
                            ErrorLocation = 300
                        Case "W"
                            m_Flag = "Low reliability"
                            ErrorLocation = 310
                        Case "A"
                            m_Flag = "Abnormal except numeric value data"
                            ErrorLocation = 320
                        Case Else
                            ErrorLocation = 330
                            ErrorLocation = 340
                    End Select
                    ErrorLocation = 350
                    AReadingArr = Split(ARecordArr(11), "^")
                    ErrorLocation = 360
                    ' IsFinal is True only when the first caret part of field 11 is exactly "F",
                    ' so a lower-case "f" counts as not final.
                    m_IsFinal = AReadingArr(0) = "F"
                    ErrorLocation = 370
                    ' The validator changes only when field 11 has a second caret part. If that
                    ' part is empty, only the CALRITO site gets the fixed name. Otherwise the
                    ' validator is the first space-separated word of field 16.
                    If UBound(AReadingArr) > 0 Then
                        ErrorLocation = 380
                        If AReadingArr(1) = "" Then
                            ErrorLocation = 390
                            If SiteName.ToUpper = "CALRITO" Then
                                m_ValidatedBy = "GeneExpert"
                            End If
                            ErrorLocation = 400
                        Else
                            ErrorLocation = 410
                            ' Takes the text before the first space, for example "ABC 123" becomes
                            ' "ABC". If field 16 is absent, the index throws and the catch below
                            ' ends the parse.
                            m_ValidatedBy = Split(ARecordArr(16), " ")(0)
                            ErrorLocation = 420
                        End If
                        ErrorLocation = 430
                    End If
                    ErrorLocation = 440
                    ' The first 12 characters are read as yyyyMMddHHmm. For example, 201910071231
                    ' is rebuilt as 07/10/2019 12:31 and stored as 07/Oct/2019 12:31:00. The
                    ' rebuilt text is read day first whatever the culture's date order. The parameter
                    ' s is overwritten here, so it no longer holds the whole record.
                    If Len(ARecordArr(12)) >= 12 Then
                        ErrorLocation = 450
                        Dim RunDT_Temp As String
                        'Sample record:
                        'R|1|^^^T-B^^^8276^<ABORT>CTCV^<ERROR>NO^<ANALYTE>2019100710020921080800^<RESULT>NEG^<UNITS>NA^<POS RANGE>UNIFIED^<LIS FLAG>N^<ABBOTT FLAG>NO^<R STATUS>OK^<C STATUS>OK^<QUA1>1^<QUA2>0^<OPERATOR>^<INPUTS>1234567890^<DATE/TIME>201910071231
                        s = Mid(ARecordArr(12), 1, 12)
                        ErrorLocation = 460
                        RunDT_Temp = Mid(s, 7, 2) & "/"
                        ErrorLocation = 470
                        RunDT_Temp = RunDT_Temp & Mid(s, 5, 2) & "/"
                        ErrorLocation = 480
                        RunDT_Temp = RunDT_Temp & Mid(s, 1, 4) & " "
                        ErrorLocation = 490
                        RunDT_Temp = RunDT_Temp & Mid(s, 9, 2) & ":"
                        ErrorLocation = 500
                        RunDT_Temp = RunDT_Temp & Mid(s, 11, 2)
                        ErrorLocation = 510
                        ' ParseExact throws on non-numeric text such as "2019AB071231". The catch
                        ' then leaves m_RunDateTime at its previous value and skips the analyser
                        ' step that follows.
                        m_RunDateTime = Format(Date.ParseExact(RunDT_Temp, "dd/MM/yyyy HH:mm", CultureInfo.InvariantCulture), "dd/MMM/yyyy HH:mm:ss")
                        ErrorLocation = 520
                    End If
                    ErrorLocation = 530
                    ' The analyser setting key is "GeneExpert" joined to the second caret part of
                    ' field 15, so a part of 2 looks up GeneExpert2. Without a caret in that
                    ' field, index 1 throws and the analyser stays unchanged.
                    AReadingArr = Split(ARecordArr(15), "^")
                    ErrorLocation = 540
                    m_Analyser = OptionSettings.GetOptionSetting("GeneExpert" & AReadingArr(1), "GeneExpert", "")
                    ErrorLocation = 550
            End Select
        Catch ex As Exception
            ErrorLocation = 560
            ErrorLog.LogError("ResultRecord", "Parse", Erl, Err.Description, "", "")
            ErrorLocation = 570
        End Try
    End Sub

End Class
