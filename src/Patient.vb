' Holds a patient's demographic details for one sample and normalizes several fields as they are
' set. The name becomes caret-separated parts, the date of birth becomes yyyyMMdd, sex becomes M,
' F or U, and some text fields are cut to 20 characters. Load assigns every column of one
' Demographics row through these setters, so database values get the same treatment as values set
' by callers. The constructor also goes through the setters, which is why a new instance has
' PatName ^^ rather than an empty string.
Imports System.Data.SqlClient
Public Class Patient

    Private m_PatName As String
    Private m_Chart As String
    Private m_DoB As String
    Private m_Sex As String
    Private m_Address As String
    Private m_Clinician As String
    Private m_Ward As String
    Private m_ClDetails As String
    Private m_SampleDate As String
    Private m_RecDate As String
    Private m_Urgent As Boolean
    Private m_RooH As Boolean
    Private m_DateTimeDemographics As String

    Public Property PatName() As String
        Get
            PatName = m_PatName
        End Get
        Set(ByVal value As String)
            ' Only the first two space-separated words are kept, each cut to 20 characters. John
            ' Smith gives John^Smith^, Mary Ann Jones gives Mary^Ann^, and Smith gives Smith^^.
            ' The getter returns the formatted text, so assigning it back re-splits it:
            ' John^Smith^ has no space and becomes John^Smith^^^.
            Dim Name As String() = Split(value, " ")
            If UBound(Name) > 0 Then
                m_PatName = Mid(Name(0), 1, 20) & "^" & Mid(Name(1), 1, 20) & "^"
            ElseIf UBound(Name) = 0 Then
                m_PatName = Mid(Name(0), 1, 20) & "^" & "^"
            Else
                m_PatName = "^^"
            End If
        End Set
    End Property
    Public Property Chart() As String
        Get
            Chart = m_Chart
        End Get
        Set(ByVal value As String)
            ' Trims before cutting, so surrounding spaces do not count towards the 20 characters.
            m_Chart = Mid(Trim(value), 1, 20)
        End Set
    End Property
    Public Property DoB() As String
        Get
            DoB = m_DoB
        End Get
        Set(ByVal value As String)
            ' Any string that IsDate accepts is reformatted, so 1980-03-15 becomes 19800315;
            ' anything else clears the value.
            If IsDate(value) Then
                Me.m_DoB = Format(CType(value, DateTime), "yyyyMMdd")
            Else
                Me.m_DoB = ""
            End If
        End Set
    End Property
    Public Property Sex() As String
        Get
            Sex = m_Sex
        End Get
        Set(ByVal value As String)
            ' Only the first character counts, and case is ignored: male or m gives M, female
            ' gives F, and anything else, including an empty string, gives U.
            If UCase(Mid(value, 1, 1)) = "M" Then
                m_Sex = "M"
            ElseIf UCase(Mid(value, 1, 1)) = "F" Then
                m_Sex = "F"
            Else
                m_Sex = "U"
            End If
        End Set
    End Property
    Public Property Address() As String
        Get
            Address = m_Address
        End Get
        Set(ByVal value As String)
            m_Address = value
        End Set
    End Property
    Public Property Clinician() As String
        Get
            Clinician = m_Clinician
        End Get
        Set(ByVal value As String)
            m_Clinician = Mid(value, 1, 20)
        End Set
    End Property
    Public Property Ward() As String
        Get
            Ward = m_Ward
        End Get
        Set(ByVal value As String)
            m_Ward = Mid(value, 1, 20)
        End Set
    End Property
    Public Property ClDetails() As String
        Get
            ClDetails = m_ClDetails
        End Get
        Set(ByVal value As String)
            m_ClDetails = value
        End Set
    End Property
    Public Property SampleDate() As String
        Get
            SampleDate = m_SampleDate
        End Get
        Set(ByVal value As String)
            m_SampleDate = value
        End Set
    End Property
    Public Property RecDate() As String
        Get
            RecDate = m_RecDate
        End Get
        Set(ByVal value As String)
            m_RecDate = value
        End Set
    End Property
    Public Property Urgent() As Boolean
        Get
            Urgent = m_Urgent
        End Get
        Set(ByVal value As Boolean)
            m_Urgent = value
        End Set
    End Property
    Public Property RooH() As Boolean
        Get
            RooH = m_RooH
        End Get
        Set(ByVal value As Boolean)
            m_RooH = value
        End Set
    End Property
    Public Property DateTimeDemographics() As String
        Get
            DateTimeDemographics = m_DateTimeDemographics
        End Get
        Set(ByVal value As String)
            m_DateTimeDemographics = value
        End Set
    End Property
    Public Sub New()
        Me.PatName = ""
        Me.Chart = ""
        Me.DoB = ""
        Me.Sex = "U"
        Me.Address = ""
        Me.Clinician = ""
        Me.Ward = ""
        Me.ClDetails = ""
        Me.SampleDate = ""
        Me.RecDate = ""
        Me.Urgent = False
        Me.RooH = False
        Me.DateTimeDemographics = ""
    End Sub

    ''' <summary>
    ''' Val takes the leading number of SampleID, so 123abc queries 123 and a non-numeric value
    ''' queries 0. COALESCE turns a NULL Urgent or RooH into 0, so the Boolean casts below never
    ''' meet DBNull. If IsDataReaderOK rejects the reader, the properties keep their current values.
    ''' </summary>
    Public Sub Load(ByVal SampleID As String)
        Dim rdr As SqlDataReader
        Dim sqlQuery As String = "SELECT PatName, Chart, DoB, Sex, Addr0, GP, Clinician, Ward, ClDetails,SampleDate,RecDate,COALESCE(Urgent, 0) Urgent, COALESCE(RooH, 0) RooH, DateTimeDemographics FROM Demographics " & _
                                        "WHERE SampleID = '" & Val(SampleID) & "'"
        rdr = modINI.ExecuteDataReader(CommandType.Text, sqlQuery)
        If IsDataReaderOK(rdr) Then
            ' Load the above fields
            rdr.Read()
            ' ToString turns a DBNull column into an empty string, which each setter then
            ' normalizes.
            PatName = rdr("PatName").ToString()
            Chart = rdr("Chart").ToString
            DoB = rdr("DoB").ToString
            Sex = rdr("Sex").ToString
            Address = rdr("Addr0").ToString
            Clinician = rdr("Clinician").ToString
            ' Falls back to the GP column when Clinician is blank after the 20-character cut.
            If Trim(Clinician) = "" Then
                Clinician = rdr("GP").ToString
            End If
            Ward = rdr("Ward").ToString
            ClDetails = rdr("ClDetails").ToString
            SampleDate = rdr("SampleDate").ToString
            RecDate = rdr("RecDate").ToString
            Urgent = CType(rdr("Urgent"), Boolean)
            RooH = CType(rdr("RooH"), Boolean)
            DateTimeDemographics = rdr("DateTimeDemographics").ToString
        End If
        rdr.Close()
    End Sub
End Class
