' Holds one row of the Faeces table as an object with one property per column, and moves rows
' between that table and such objects. Reading goes through PopulateFaeces, which copies each
' non-NULL column of the reader's current row into an instance. PopulateFaecesList calls it once
' per row, and GetFaeces calls it for the first row matching a SampleID. GetFaecesList, GetFaeces
' and FaecesExists build plain SELECT text and hand it to ExecuteDataReader. Save writes back only
' SampleID, DateTimeOfRecord, PCR and PCRDetail through ExecuteNonQuery, as an insert or an update
' chosen by ESaveAction. On their normal path, the list and lookup methods close the reader once
' they have read it.
Option Strict Off
Option Explicit On
Imports GeneExpert.modMain
Imports GeneExpert.modINI
Imports GeneExpert.modGeneExpert
Imports System.Data.SqlClient
Imports GeneExpert.All
Imports GeneExpert.Extensions
Namespace BusinessLogicLayer
Namespace SystemObjects
	''' <summary>
	''' One instance mirrors one Faeces row. The Shared functions create or query instances, while
	''' GetFaeces and Save act on the instance they are called on.
	''' </summary>
	Public Class Faeces

		''' <summary>
		''' The row key. GetFaeces, FaecesExists and the update in Save all match on this value, and
		''' it is concatenated into the SQL text in its string form, so 12345 is written as 12345.
		''' </summary>
		Private _SampleID As Double

        ''' <summary>
        ''' Every field starts at its type's default (Nothing, 0, False or Date.MinValue) and keeps
        ''' it until a setter or PopulateFaeces assigns it. A NULL column never overwrites it.
        ''' </summary>
        Private _pcDone As Boolean
		Private _pc As String
        Private _SeleniteDone As Boolean
        Private _Selenite As String

        ''' <summary>
        ''' Screen, Purity, API and chkOccult are the only Long fields. Their columns must convert
        ''' to Long under Option Strict Off's implicit rules, or the assignment in PopulateFaeces
        ''' throws.
        ''' </summary>
        Private _Screen As Long
		Private _Purity As Long
		Private _API As Long
		''' <summary>
		''' Five numbered slots, 0 to 4, each loaded from the column of the same name. APIName0 to
		''' APIName4 below follow the same pattern.
		''' </summary>
		Private _APICode0 As String
		Private _APICode1 As String
		Private _APICode2 As String
		Private _APICode3 As String
		Private _APICode4 As String

		Private _APIName0 As String
		Private _APIName1 As String
		Private _APIName2 As String
		Private _APIName3 As String
		Private _APIName4 As String
        Private _Lact As String
		Private _Urea As String
		Private _Camp As String
		Private _CampLatex As String
		Private _Gram As String
		Private _CampCulture As String
        Private _PC0157 As String

        Private _PC0157Latex As String
		Private _PC0157Report As String
		Private _EPC As String
		Private _chkOccult As Long
		Private _Occult As String
		Private _Rota As String
		Private _Adeno As String
		Private _ToxinAL As String
		Private _ToxinATA As String
		Private _Aus As String
		Private _OP0 As String
		Private _OP1 As String
		Private _OP2 As String
        Private _Valid As Boolean
		Private _CRP As String
		Private _OB0 As String
		Private _OB1 As String
		Private _OB2 As String
		Private _ToxinAB As String
		Private _Cryptosporidium As String
		Private _OP As String
		Private _HPylori As String
		Private _Healthlink As Boolean
		Private _UserName As String
        Private _DateTimeOfRecord As Date
        Private _CDiffCulture As String
        Private _GDH As String
        ''' <summary>
        ''' Together with the key and the date, _PCR and _PCRDetail are the only values Save sends
        ''' to the database. This class only ever loads every other field and never writes it back.
        ''' </summary>
        Private _PCR As String
        Private _GiardiaLambila As String
        Private _GDHDetail As String
        Private _PCRDetail As String
#Region "Properties"
        ''' <summary>
        ''' Each property in this region passes straight through to its backing field, with no
        ''' validation, trimming or change tracking. PopulateFaeces and Save reach the fields only
        ''' through these properties.
        ''' </summary>
        Public Property SampleID() As Double
            Get
                Return _SampleID
            End Get
            Set(ByVal Value As Double)
                _SampleID = Value
            End Set
        End Property


        Public Property pcDone() As Boolean
            Get
                Return _pcDone
            End Get
            Set(ByVal Value As Boolean)
                _pcDone = Value
            End Set
        End Property


		Public Property pc() As String
			Get
				Return _pc
			End Get
			Set(ByVal Value As String)
				_pc = Value
			End Set
		End Property


        Public Property SeleniteDone() As Boolean
            Get
                Return _SeleniteDone
            End Get
            Set(ByVal Value As Boolean)
                _SeleniteDone = Value
            End Set
        End Property


        Public Property Selenite() As String
            Get
                Return _Selenite
            End Get
            Set(ByVal Value As String)
                _Selenite = Value
            End Set
        End Property


        Public Property Screen() As Long
			Get
				Return _Screen
			End Get
			Set(ByVal Value As Long)
				_Screen = Value
			End Set
		End Property


		Public Property Purity() As Long
			Get
				Return _Purity
			End Get
			Set(ByVal Value As Long)
				_Purity = Value
			End Set
		End Property


		Public Property API() As Long
			Get
				Return _API
			End Get
			Set(ByVal Value As Long)
				_API = Value
			End Set
		End Property


		Public Property APICode0() As String
			Get
				Return _APICode0
			End Get
			Set(ByVal Value As String)
				_APICode0 = Value
			End Set
		End Property


		Public Property APICode1() As String
			Get
				Return _APICode1
			End Get
			Set(ByVal Value As String)
				_APICode1 = Value
			End Set
		End Property


		Public Property APICode2() As String
			Get
				Return _APICode2
			End Get
			Set(ByVal Value As String)
				_APICode2 = Value
			End Set
		End Property


		Public Property APICode3() As String
			Get
				Return _APICode3
			End Get
			Set(ByVal Value As String)
				_APICode3 = Value
			End Set
		End Property


		Public Property APICode4() As String
			Get
				Return _APICode4
			End Get
			Set(ByVal Value As String)
				_APICode4 = Value
			End Set
		End Property


		Public Property APIName0() As String
			Get
				Return _APIName0
			End Get
			Set(ByVal Value As String)
				_APIName0 = Value
			End Set
		End Property


		Public Property APIName1() As String
			Get
				Return _APIName1
			End Get
			Set(ByVal Value As String)
				_APIName1 = Value
			End Set
		End Property


		Public Property APIName2() As String
			Get
				Return _APIName2
			End Get
			Set(ByVal Value As String)
				_APIName2 = Value
			End Set
		End Property


		Public Property APIName3() As String
			Get
				Return _APIName3
			End Get
			Set(ByVal Value As String)
				_APIName3 = Value
			End Set
		End Property


		Public Property APIName4() As String
			Get
				Return _APIName4
			End Get
			Set(ByVal Value As String)
				_APIName4 = Value
			End Set
		End Property


		Public Property Lact() As String
			Get
				Return _Lact
			End Get
			Set(ByVal Value As String)
				_Lact = Value
			End Set
		End Property


		Public Property Urea() As String
			Get
				Return _Urea
			End Get
			Set(ByVal Value As String)
				_Urea = Value
			End Set
		End Property


		Public Property Camp() As String
			Get
				Return _Camp
			End Get
			Set(ByVal Value As String)
				_Camp = Value
			End Set
		End Property


		Public Property CampLatex() As String
			Get
				Return _CampLatex
			End Get
			Set(ByVal Value As String)
				_CampLatex = Value
			End Set
		End Property


		Public Property Gram() As String
			Get
				Return _Gram
			End Get
			Set(ByVal Value As String)
				_Gram = Value
			End Set
		End Property


		Public Property CampCulture() As String
			Get
				Return _CampCulture
			End Get
			Set(ByVal Value As String)
				_CampCulture = Value
			End Set
		End Property


		Public Property PC0157() As String
			Get
				Return _PC0157
			End Get
			Set(ByVal Value As String)
				_PC0157 = Value
			End Set
		End Property


		Public Property PC0157Latex() As String
			Get
				Return _PC0157Latex
			End Get
			Set(ByVal Value As String)
				_PC0157Latex = Value
			End Set
		End Property


		Public Property PC0157Report() As String
			Get
				Return _PC0157Report
			End Get
			Set(ByVal Value As String)
				_PC0157Report = Value
			End Set
		End Property


		Public Property EPC() As String
			Get
				Return _EPC
			End Get
			Set(ByVal Value As String)
				_EPC = Value
			End Set
		End Property


		Public Property chkOccult() As Long
			Get
				Return _chkOccult
			End Get
			Set(ByVal Value As Long)
				_chkOccult = Value
			End Set
		End Property


		Public Property Occult() As String
			Get
				Return _Occult
			End Get
			Set(ByVal Value As String)
				_Occult = Value
			End Set
		End Property


		Public Property Rota() As String
			Get
				Return _Rota
			End Get
			Set(ByVal Value As String)
				_Rota = Value
			End Set
		End Property


		Public Property Adeno() As String
			Get
				Return _Adeno
			End Get
			Set(ByVal Value As String)
				_Adeno = Value
			End Set
		End Property


		Public Property ToxinAL() As String
			Get
				Return _ToxinAL
			End Get
			Set(ByVal Value As String)
				_ToxinAL = Value
			End Set
		End Property


		Public Property ToxinATA() As String
			Get
				Return _ToxinATA
			End Get
			Set(ByVal Value As String)
				_ToxinATA = Value
			End Set
		End Property


		Public Property Aus() As String
			Get
				Return _Aus
			End Get
			Set(ByVal Value As String)
				_Aus = Value
			End Set
		End Property


		Public Property OP0() As String
			Get
				Return _OP0
			End Get
			Set(ByVal Value As String)
				_OP0 = Value
			End Set
		End Property


		Public Property OP1() As String
			Get
				Return _OP1
			End Get
			Set(ByVal Value As String)
				_OP1 = Value
			End Set
		End Property


		Public Property OP2() As String
			Get
				Return _OP2
			End Get
			Set(ByVal Value As String)
				_OP2 = Value
			End Set
		End Property
		Public Property Valid() As Boolean
			Get
				Return _Valid
			End Get
            Set(ByVal Value As Boolean)
				_Valid = Value
			End Set
		End Property


		Public Property CRP() As String
			Get
				Return _CRP
			End Get
			Set(ByVal Value As String)
				_CRP = Value
			End Set
		End Property


		Public Property OB0() As String
			Get
				Return _OB0
			End Get
			Set(ByVal Value As String)
				_OB0 = Value
			End Set
		End Property


		Public Property OB1() As String
			Get
				Return _OB1
			End Get
			Set(ByVal Value As String)
				_OB1 = Value
			End Set
		End Property


		Public Property OB2() As String
			Get
				Return _OB2
			End Get
			Set(ByVal Value As String)
				_OB2 = Value
			End Set
		End Property


		Public Property ToxinAB() As String
			Get
				Return _ToxinAB
			End Get
			Set(ByVal Value As String)
				_ToxinAB = Value
			End Set
		End Property


		Public Property Cryptosporidium() As String
			Get
				Return _Cryptosporidium
			End Get
			Set(ByVal Value As String)
				_Cryptosporidium = Value
			End Set
		End Property


		Public Property OP() As String
			Get
				Return _OP
			End Get
			Set(ByVal Value As String)
				_OP = Value
			End Set
		End Property


		Public Property HPylori() As String
			Get
				Return _HPylori
			End Get
			Set(ByVal Value As String)
				_HPylori = Value
			End Set
		End Property


		Public Property Healthlink() As Boolean
			Get
				Return _Healthlink
			End Get
			Set(ByVal Value As Boolean)
				_Healthlink = Value
			End Set
		End Property


		Public Property UserName() As String
			Get
				Return _UserName
			End Get
			Set(ByVal Value As String)
				_UserName = Value
			End Set
		End Property

		Public Property DateTimeOfRecord() As Date
			Get
				Return _DateTimeOfRecord
			End Get
			Set(ByVal Value As Date)
				_DateTimeOfRecord = Value
			End Set
		End Property

        Public Property CDiffCulture() As String
            Get
                Return _CDiffCulture
            End Get
            Set(ByVal Value As String)
                _CDiffCulture = Value
            End Set
        End Property
        Public Property GDH() As String
            Get
                Return _GDH
            End Get
            Set(ByVal Value As String)
                _GDH = Value
            End Set
        End Property
        Public Property PCR() As String
            Get
                Return _PCR
            End Get
            Set(ByVal Value As String)
                _PCR = Value
            End Set
        End Property

        Public Property GiardiaLambila() As String
            Get
                Return _GiardiaLambila
            End Get
            Set(ByVal Value As String)
                _GiardiaLambila = Value
            End Set
        End Property
        Public Property GDHDetail() As String
            Get
                Return _GDHDetail
            End Get
            Set(ByVal Value As String)
                _GDHDetail = Value
            End Set
        End Property
        Public Property PCRDetail() As String
            Get
                Return _PCRDetail
            End Get
            Set(ByVal Value As String)
                _PCRDetail = Value
            End Set
        End Property

#End Region


		''' <summary>
		''' Copies the reader's current row into FaecesInstance, one column at a time by name. Every
		''' named column must exist in the result set, because SqlDataReader.Item throws for an
		''' unknown name; SELECT * supplies them all. Option Strict Off lets each Object value
		''' convert implicitly to the property type. The reader must already be on a row through
		''' Read, and it is neither advanced nor closed here.
		''' </summary>
		Public Shared Function PopulateFaeces(FaecesInstance As Faeces, FaecesReader As SqlClient.SqlDataReader) As Boolean
			With FaecesInstance
				' A NULL column is skipped, not reset. If an instance already holds pc = "x" and
				' the row has NULL in pc, "x" stays in place, which matters when GetFaeces loads
				' into an object that already has values.
				If FaecesReader.Item("SampleID") IsNot System.DBNull.Value Then
					.SampleID = FaecesReader.Item("SampleID")
				End If
                ' pcDone and SeleniteDone are Boolean, so a bit column assigns directly. Any other
                ' non-NULL value goes through the implicit conversion and throws if it cannot
                ' become a Boolean.
                If FaecesReader.Item("pcDone") IsNot System.DBNull.Value Then

                    .pcDone = FaecesReader.Item("pcDone")
                End If
				If FaecesReader.Item("pc") IsNot System.DBNull.Value Then

					.pc = FaecesReader.Item("pc")
				End If
                If FaecesReader.Item("SeleniteDone") IsNot System.DBNull.Value Then

                    .SeleniteDone = FaecesReader.Item("SeleniteDone")
                End If
                If FaecesReader.Item("Selenite") IsNot System.DBNull.Value Then

                    .Selenite = FaecesReader.Item("Selenite")
                End If
                If FaecesReader.Item("Screen") IsNot System.DBNull.Value Then
					
					.Screen = FaecesReader.Item("Screen")
				End If
				If FaecesReader.Item("Purity") IsNot System.DBNull.Value Then
					
					.Purity = FaecesReader.Item("Purity")
				End If
				If FaecesReader.Item("API") IsNot System.DBNull.Value Then
					
					.API = FaecesReader.Item("API")
				End If
				If FaecesReader.Item("APICode0") IsNot System.DBNull.Value Then
					
					.APICode0 = FaecesReader.Item("APICode0")
				End If
				If FaecesReader.Item("APICode1") IsNot System.DBNull.Value Then
					
					.APICode1 = FaecesReader.Item("APICode1")
				End If
				If FaecesReader.Item("APICode2") IsNot System.DBNull.Value Then
					
					.APICode2 = FaecesReader.Item("APICode2")
				End If
				If FaecesReader.Item("APICode3") IsNot System.DBNull.Value Then
					
					.APICode3 = FaecesReader.Item("APICode3")
				End If
				If FaecesReader.Item("APICode4") IsNot System.DBNull.Value Then
					
					.APICode4 = FaecesReader.Item("APICode4")
				End If
				If FaecesReader.Item("APIName0") IsNot System.DBNull.Value Then
					
					.APIName0 = FaecesReader.Item("APIName0")
				End If
				If FaecesReader.Item("APIName1") IsNot System.DBNull.Value Then
					
					.APIName1 = FaecesReader.Item("APIName1")
				End If
				If FaecesReader.Item("APIName2") IsNot System.DBNull.Value Then
					
					.APIName2 = FaecesReader.Item("APIName2")
				End If
				If FaecesReader.Item("APIName3") IsNot System.DBNull.Value Then
					
					.APIName3 = FaecesReader.Item("APIName3")
				End If
				If FaecesReader.Item("APIName4") IsNot System.DBNull.Value Then
					
					.APIName4 = FaecesReader.Item("APIName4")
				End If
				If FaecesReader.Item("Lact") IsNot System.DBNull.Value Then
					
					.Lact = FaecesReader.Item("Lact")
				End If
				If FaecesReader.Item("Urea") IsNot System.DBNull.Value Then
					
					.Urea = FaecesReader.Item("Urea")
				End If
				If FaecesReader.Item("Camp") IsNot System.DBNull.Value Then
					
					.Camp = FaecesReader.Item("Camp")
				End If
				If FaecesReader.Item("CampLatex") IsNot System.DBNull.Value Then
					
					.CampLatex = FaecesReader.Item("CampLatex")
				End If
				If FaecesReader.Item("Gram") IsNot System.DBNull.Value Then
					
					.Gram = FaecesReader.Item("Gram")
				End If
				If FaecesReader.Item("CampCulture") IsNot System.DBNull.Value Then
					
					.CampCulture = FaecesReader.Item("CampCulture")
				End If
				If FaecesReader.Item("PC0157") IsNot System.DBNull.Value Then
					
					.PC0157 = FaecesReader.Item("PC0157")
				End If
				If FaecesReader.Item("PC0157Latex") IsNot System.DBNull.Value Then
					
					.PC0157Latex = FaecesReader.Item("PC0157Latex")
				End If
				If FaecesReader.Item("PC0157Report") IsNot System.DBNull.Value Then
					
					.PC0157Report = FaecesReader.Item("PC0157Report")
				End If
				If FaecesReader.Item("EPC") IsNot System.DBNull.Value Then
					
					.EPC = FaecesReader.Item("EPC")
				End If
				If FaecesReader.Item("chkOccult") IsNot System.DBNull.Value Then
					
					.chkOccult = FaecesReader.Item("chkOccult")
				End If
				If FaecesReader.Item("Occult") IsNot System.DBNull.Value Then
					
					.Occult = FaecesReader.Item("Occult")
				End If
				If FaecesReader.Item("Rota") IsNot System.DBNull.Value Then
					
					.Rota = FaecesReader.Item("Rota")
				End If
				If FaecesReader.Item("Adeno") IsNot System.DBNull.Value Then
					
					.Adeno = FaecesReader.Item("Adeno")
				End If
				If FaecesReader.Item("ToxinAL") IsNot System.DBNull.Value Then
					
					.ToxinAL = FaecesReader.Item("ToxinAL")
				End If
				If FaecesReader.Item("ToxinATA") IsNot System.DBNull.Value Then
					
					.ToxinATA = FaecesReader.Item("ToxinATA")
				End If
				If FaecesReader.Item("Aus") IsNot System.DBNull.Value Then
					
					.Aus = FaecesReader.Item("Aus")
				End If
				If FaecesReader.Item("OP0") IsNot System.DBNull.Value Then
					
					.OP0 = FaecesReader.Item("OP0")
				End If
				If FaecesReader.Item("OP1") IsNot System.DBNull.Value Then
					
					.OP1 = FaecesReader.Item("OP1")
				End If
				If FaecesReader.Item("OP2") IsNot System.DBNull.Value Then
					
					.OP2 = FaecesReader.Item("OP2")
				End If
				' Valid and Healthlink are Booleans. On a fresh instance, a NULL leaves them
				' False, which reads the same as a stored 0.
				If FaecesReader.Item("Valid") IsNot System.DBNull.Value Then
                    
                    .Valid = FaecesReader.Item("Valid")
				End If
				If FaecesReader.Item("CRP") IsNot System.DBNull.Value Then
					
					.CRP = FaecesReader.Item("CRP")
				End If
				If FaecesReader.Item("OB0") IsNot System.DBNull.Value Then
					
					.OB0 = FaecesReader.Item("OB0")
				End If
				If FaecesReader.Item("OB1") IsNot System.DBNull.Value Then
					
					.OB1 = FaecesReader.Item("OB1")
				End If
				If FaecesReader.Item("OB2") IsNot System.DBNull.Value Then
					
					.OB2 = FaecesReader.Item("OB2")
				End If
				If FaecesReader.Item("ToxinAB") IsNot System.DBNull.Value Then
					
					.ToxinAB = FaecesReader.Item("ToxinAB")
				End If
				If FaecesReader.Item("Cryptosporidium") IsNot System.DBNull.Value Then
					
					.Cryptosporidium = FaecesReader.Item("Cryptosporidium")
				End If
				If FaecesReader.Item("OP") IsNot System.DBNull.Value Then
					
					.OP = FaecesReader.Item("OP")
				End If
				If FaecesReader.Item("HPylori") IsNot System.DBNull.Value Then
					
					.HPylori = FaecesReader.Item("HPylori")
				End If
				If FaecesReader.Item("Healthlink") IsNot System.DBNull.Value Then
					
					.Healthlink = FaecesReader.Item("Healthlink")
				End If
				If FaecesReader.Item("UserName") IsNot System.DBNull.Value Then
					
					.UserName = FaecesReader.Item("UserName")
				End If

                ' On a fresh instance, a NULL DateTimeOfRecord leaves Date.MinValue, which Save
                ' would then write as 01/Jan/0001 00:00:00.
                If FaecesReader.Item("DateTimeOfRecord") IsNot System.DBNull.Value Then

                    .DateTimeOfRecord = FaecesReader.Item("DateTimeOfRecord")
                End If
                If FaecesReader.Item("CDiffCulture") IsNot System.DBNull.Value Then

                    .CDiffCulture = FaecesReader.Item("CDiffCulture")
                End If
                If FaecesReader.Item("GDH") IsNot System.DBNull.Value Then

                    .GDH = FaecesReader.Item("GDH")
                End If
                If FaecesReader.Item("PCR") IsNot System.DBNull.Value Then

                    .PCR = FaecesReader.Item("PCR")
                End If
                If FaecesReader.Item("GiardiaLambila") IsNot System.DBNull.Value Then

                    .GiardiaLambila = FaecesReader.Item("GiardiaLambila")
                End If
                If FaecesReader.Item("GDHDetail") IsNot System.DBNull.Value Then

                    .GDHDetail = FaecesReader.Item("GDHDetail")
                End If
                If FaecesReader.Item("PCRDetail") IsNot System.DBNull.Value Then

                    .PCRDetail = FaecesReader.Item("PCRDetail")
                End If
            End With

            ' Always True, even when every column was NULL and nothing was assigned. Failures
            ' surface only as exceptions from the assignments above.
            Return True
		End Function

		''' <summary>
		''' Builds one Faeces per row, in reader order. It returns Nothing, never an empty
		''' collection, when the reader is Nothing, already closed or has no rows, so callers must
		''' test for Nothing before iterating.
		''' </summary>
		Public Shared Function PopulateFaecesList(FaecesReader As SqlClient.SqlDataReader) As FaecesCollection
			Dim FaecesList As New FaecesCollection
			Dim Faeces As Faeces

			' A missing or already closed reader gives Nothing without any further call on it.
			If FaecesReader Is Nothing Then Return Nothing
			If FaecesReader.IsClosed Then Return Nothing

			' The first Read also serves as the empty check: with zero rows the reader is closed
			' and Nothing is returned. With one row, the block below adds it and the loop runs no
			' times; with three rows, the loop adds rows two and three.
			If Not (FaecesReader.Read()) Then
				Faeces = Nothing
				FaecesReader.Close()
				Return Nothing
			End If

			' Create the first Faeces
			Faeces = New Faeces
			' Each row gets a fresh instance, so values never carry over from one row's object to
			' the next, even though NULL columns are skipped.
			PopulateFaeces(Faeces, FaecesReader)
			FaecesList.Add(Faeces)


			While FaecesReader.Read
				' For all other records just add to the collection
				Faeces = New Faeces
				PopulateFaeces(Faeces, FaecesReader)
				FaecesList.Add(Faeces)

			End While

			' Closing here releases the reader for the caller. Setting the parameter to Nothing
			' only clears this method's ByVal copy of the reference.
			FaecesReader.Close()
			FaecesReader = Nothing
			Return FaecesList
		End Function


		''' <summary>
		''' Reads the whole Faeces table with no filter or ordering, so the rows come in whatever
		''' order the server returns. PopulateFaecesList closes the reader.
		''' </summary>
		Public Shared Function GetFaecesList() As FaecesCollection
			Dim sSQL As String
			Dim FaecesReader As SqlDataReader
			sSQL = "SELECT * FROM Faeces"
			FaecesReader = ExecuteDataReader(CommandType.Text, sSQL)
			Return Faeces.PopulateFaecesList(FaecesReader)
		End Function

		''' <summary>
		''' Fills this instance from the first row whose SampleID matches and returns True. It
		''' returns False, with every field unchanged, when no reader is available or no row
		''' matches. If several rows match, only the first one read is used.
		''' </summary>
		Public Function GetFaeces(SampleID As Double) As Boolean
			Dim sSQL As String
			Dim FaecesReader As SqlDataReader
			' The key is joined to the text, so SampleID 12345 gives WHERE [SampleID] = 12345.
			sSQL = " SELECT * FROM Faeces WHERE [SampleID] = " & SampleID
			FaecesReader = ExecuteDataReader(CommandType.Text, sSQL)

			If FaecesReader Is Nothing Then Return False
			If FaecesReader.IsClosed Then Return False

			' No row means the lookup found nothing. The reader is closed before returning so it
			' does not stay open.
			If Not (FaecesReader.Read()) Then
				FaecesReader.Close()
				FaecesReader = Nothing
				Return False
			End If

			' Me is passed so the columns land on this object. Because NULL columns are skipped,
			' fields set before the call keep their values wherever the row holds NULL.
			Faeces.PopulateFaeces(Me, FaecesReader)

			FaecesReader.Close()
			FaecesReader = Nothing

			Return True
		End Function

		''' <summary>
		''' Writes this instance to the Faeces table as an insert or an update, as SaveAction
		''' chooses, and returns what ExecuteNonQuery returns. Both statements send only SampleID,
		''' DateTimeOfRecord, PCR and PCRDetail, and ignore every other property.
		''' </summary>
		Public Function Save(SaveAction As Faeces.ESaveAction) As Boolean
			Dim sSQL As String = ""
			Select Case SaveAction
				Case ESaveAction.ESaveActionAdd
					' An inserted row gets only SampleID, DateTimeOfRecord, PCR and PCRDetail.
					' Every other column takes the table's default or NULL. The date is written as
					' a two-digit day, the month abbreviation, a four-digit year and 24-hour time,
					' for example 05/Mar/yyyy 14:07:09. The server must parse that text back into
					' a date. The month abbreviation is English whatever the culture.
					sSQL = "INSERT INTO [dbo].[Faeces] ([SampleID], [DateTimeOfRecord], [PCR], [PCRDetail]) " &
					" VALUES (" & SampleID & ", '" & DateTimeOfRecord.ToString("dd/MMM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "', '" & AddTicks(PCR) & "', '" & AddTicks(PCRDetail) & "') "

				' Rewrites the same four columns on every row whose SampleID equals this
				' instance's SampleID. Because the key is matched against itself, SampleID is set
				' to the value it already has. If no row matches, nothing changes. PCR and
				' PCRDetail go through AddTicks before quoting, as in the insert.
				Case ESaveAction.ESaveActionUpdate
                    sSQL = "UPDATE [dbo].[Faeces] " &
                    "SET [SampleID] = " & SampleID & ", [DateTimeOfRecord] = '" & DateTimeOfRecord.ToString("dd/MMM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "', [PCR] = '" & AddTicks(PCR) & "', [PCRDetail] = '" & AddTicks(PCRDetail) & "' WHERE [SampleID] = " & SampleID

            End Select
            ' A SaveAction other than the two handled cases leaves sSQL as an empty string, and
            ' that empty string is still logged and passed to ExecuteNonQuery. The text is traced
            ' before it runs, so the log holds it even when execution then fails.
            LogTrace(sSQL, "")
            Return ExecuteNonQuery(CommandType.Text, sSQL)
        End Function

		''' <summary>
		''' Reports whether any row has this SampleID, judged by IsDataReaderOK on the reader
		''' returned for the query. Any exception is logged with the SQL text and turned into False,
		''' so a failed query and a missing row look the same to the caller.
		''' </summary>
		Public Shared Function FaecesExists(SampleID As Double) As Boolean
			Dim sSQL As String = ""
			Try
				sSQL = "SELECT * FROM Faeces WHERE [SampleID] = " & SampleID
				Dim FaecesReader As SqlDataReader = ExecuteDataReader(CommandType.Text, sSQL)
				' The reader is closed on both branches. The Nothing check on the False branch
				' covers the case where ExecuteDataReader gave no reader.
				If IsDataReaderOK(FaecesReader) Then
					FaecesReader.Close()
					Return True
				Else
					If Not FaecesReader Is Nothing Then FaecesReader.Close()
					Return False
				End If
			Catch ex As Exception
				' The SQL text goes into the log entry next to the error description, so the query
				' that failed can be seen.
				ErrorLog.LogError("Faeces", "FaecesExists", Err.Erl, Err.Description, sSQL, "")
				Return False
			End Try
		End Function

		''' <summary>
		''' Chooses the statement Save builds: 0 for INSERT, 1 for UPDATE. Any other value matches
		''' no case in Save's Select Case, so Save builds no statement.
		''' </summary>
		Public Enum ESaveAction
			ESaveActionAdd = 0
			ESaveActionUpdate = 1
		End Enum

		''' <summary>
		''' The list type that PopulateFaecesList returns. It inherits ArrayList and adds no
		''' members, so items come back as Object and must be cast to Faeces.
		''' </summary>
		Public Class FaecesCollection : Inherits ArrayList
		End Class
	End Class
End Namespace
End Namespace
