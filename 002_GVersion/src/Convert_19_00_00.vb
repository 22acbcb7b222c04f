' Brings databases up to the 19.0.0 schema, one step per database family, run in order by
' Conversion_19_00_00 with a trace line before each step. GAccount, GGClient and GInvoicing
' databases are changed only when IsUpdatable accepts VERSION, and are then stamped with
' SetVersionNumber. GSale is checked the same way but is not stamped. GData and the per-file
' Access cash-state databases are altered with no version check. UpdateCashStates walks the folder
' tree under GPath\DB recursively.
Option Compare Text
Imports GUI
Imports GBasic

Module Convert_19_00_00

	Const VERSION = "19.0.0"

	Public Sub Conversion_19_00_00()
		'********************************************************************************************
		'Conversion des données de la version 18.03.00 à la version 19.0.00
		'********************************************************************************************

		Trace("AddNewServices")
		AddNewServices()

		Trace("UpdateGData")
		Call UpdateGData()

		Trace("UpdateGAccount")
		Call UpdateGAccount()

		Trace("UpdateGGClient")
		Call UpdateGGClient()

		Trace("Update GInvoicing")
		Call UpdateGInvoicing()

		Trace("UpdateGSale")
		Call UpdateGSale()

		Trace("UpdateCashStates")
		Dim Root As String
		' The cash-state scan starts at the DB folder under GPath, and UpdateCashStates recurses
		' from there.
		Root = GPath & "\DB"
		Call UpdateCashStates(Root)

	End Sub

#Region " GSale "

	Private Sub UpdateGSale()
		'********************************************************************************************
		'Mise à jour de la base Gsale SQL : 
		'********************************************************************************************
		Dim P As GDsn = New GDsn
		Dim DB As GVMDB = New GVMDB

		' The DSN named GSale is looked up first, and its name opens the server GSale database
		' only if it is found; Signature is added only when IsUpdatable accepts VERSION.
		If P.Find("GSale", DB.BaseType) Then

			If DB.Init(P.Name) Then
				If DB.IsUpdatable(VERSION) Then
					DB.AddColumn("SCashState", "Signature", "varchar(255) null", Nothing, Nothing)
				End If
				DB.Dispose()
			End If
		End If
	End Sub

	Private Sub UpdateCashStates(ByRef Root As String)
		'********************************************************************************************
		'Fonction récursive
		'Parcourt une arbo de GProfile à la recherche des bases GSale contenant des arrêtés de caisse
		' et met à jour ces arrêtés
		'********************************************************************************************

		Dim D As GDirectory = New GDirectory
		Dim SubDir As String = ""
		Dim Rc As Boolean
		Dim vFileName As String

		Trace("UpdateGSale " & Root)

		' Dir(pattern) starts a single process-wide enumeration that Dir() continues, so every
		' .mdb file in this folder is handled before recursing; a recursive call made inside this
		' loop would restart Dir and lose the current position.
		vFileName = Dir(Root & "\*.mdb")
		If vFileName <> "" Then
			Do
				' Only file names containing a hyphen are opened, so GSale-01.mdb would be updated
				' while GSale.mdb would be skipped; these files get the same Signature column as
				' the server GSale, with no version check.
				If InStr(1, vFileName, "-") <> 0 Then
					Dim DB As GVMDBDAO = New GVMDBDAO
					Rc = DB.Init(Root & "\" & vFileName, False)

					If Rc Then
						Rc = DB.AddColumn("SCashState", "Signature", "varchar(255) null", Nothing, Nothing)
					End If

					DB.Dispose()
				End If

				vFileName = Dir()
			Loop While vFileName <> ""
		End If

		D.Root = Root

		' Each subdirectory reported by D goes through this same routine, so every folder level
		' below the starting root is visited.
		Rc = D.FindFirstSubDirectory(SubDir)
		Do While Rc = True
			UpdateCashStates(SubDir)
			Rc = D.FindNextSubDirectory(SubDir)
		Loop

	End Sub

#End Region

#Region " GAccount "

	Private Sub UpdateGAccount()
		Dim Req As String

		' Each GAccount database returned is disposed after the check, whether or not it needed
		' updating.
		For Each g As GVMDB In GVersion.MainGVersion.GetGAccountDatabases(False)
			If g.IsUpdatable(VERSION) Then

				' The multi-line literal keeps its line breaks and tabs inside the SQL text, where
				' they count as whitespace.
				Req = "CREATE TABLE ValidationJournal
				(
				 CompanyCode char(5) not null,
				 UserCode char(5) not null,
				 CreationDate datetime not null,
				 ValidationType integer not null,
				 StartDate datetime not null,
				 EndDate datetime not null,
				 RowType integer not null,
				 Label varchar(255) not null,
				 Amount float not null,
				 Signature varchar(255) not null
				)"
				g.CreateTable(Req)

				Req = "CREATE TABLE CashStateIncident
				(
				 CompanyCode char(5) not null,
				 SCashState_InternalRef char(39) not null,
				 CreationDate datetime not null,
				 Label varchar(255) not null,
				 Signature varchar(255) not null
				)"
				g.CreateTable(Req)

				g.AddColumn("CashState", "Signature", "varchar(255) null", Nothing, Nothing)
				g.SetVersionNumber(VERSION)
			End If
			g.Dispose()
		Next

	End Sub

#End Region

	Private Sub AddNewServices()
		'********************************************************************************************
		'Ajoute un nouveau service : Modification des tables management
		'********************************************************************************************
		AddNewServiceCompanyAndUser("SCRMMWebServer", "00100000000000000000000000001100", 281, ECashDeskType.ECDTMBWS, True, EAddNewService.EANSNone, "")

		' SCRMMWebServer repeats, with identical arguments, the registration made in the 18.0.0
		' conversion; SNewCashDesk is added for the first time here.
		AddNewServiceCompanyAndUser("SNewCashDesk", "40000000000000000000008000000000", 247, ECashDeskType.ECDTBuild37, True, EAddNewService.EANSUserDefault, "")
	End Sub

#Region " GData "

	Private Sub UpdateGData()
		'********************************************************************************************
		'Mise à jour de la base GData : ajout de FrenchFiscalRule dans la table Config
		'********************************************************************************************
		Dim Rc As Boolean
		Dim Ini As GConfig = New GConfig
		Dim Database As String = ""
		Dim P As New GVMDB

		Ini.Init(GPath & "\Ini\GData.ini")
		Rc = Ini.ReadString("Database", "GData", "", Database, False)


		If Rc Then
			Rc = P.Init(Database)
		End If

		'Si tout est OK
		If Rc Then
			' Existing Config rows receive 1 as the default; this runs on every pass, since there
			' is no IsUpdatable check or version stamp.
			Rc = P.AddColumn("Config", "FrenchFiscalRule", "bit not null", "1", Nothing)
			P.Dispose()
		End If
	End Sub

#End Region

#Region " GGClient "

	Private Sub UpdateGGClient()
		'********************************************************************************************
		'Conversion des données de la version 18.04.00 à la version 19.0.00
		' Ajout WebLogin
		'********************************************************************************************
		Dim Rc As Boolean
		Dim Req As String
		Dim Ini As New GConfig
		Dim Database As String = ""
		' Index 0 is left unused, so the counter v runs from 1 to 2 over the two LocalDatabase
		' keys.
		Dim Databases() As String = New String() {Nothing, "GGClient", "GGClientLocal"}
		Dim v As Short
		Dim P As GVMDB

		Ini.Init(GLocalPath & "\LocalIni\GGClient.ini")
		v = 1
		Do
			P = New GVMDB
			Rc = Ini.ReadString("LocalDatabase", Databases(v), "", Database, False)
			If Rc Then
				Rc = P.Init(Database)
			End If
			' The first key that cannot be read or opened ends the loop, so a GGClient failure
			' also skips GGClientLocal.
			If Not Rc Then Exit Do 'Erreur : Message déjà affiché par ReadString ou par Init

			If P.IsUpdatable(VERSION) Then
				' This is the same WebLogin definition as in the 18.0.0 conversion; the primary
				' key is added only when CreateTable reports success.
				Req = "CREATE TABLE WebLogin (CompanyCode char(5) not null,[User] varchar(64) not null,"
				Req &= "Password varchar(32) not null,CashDeskCode char(2) not null,MilesManagement bit not null, DefaultContractCode char(5) null)"
				Rc = P.CreateTable(Req)
				If Rc Then
					Req = "ALTER TABLE WebLogin ADD CONSTRAINT WebLogin_PK PRIMARY KEY "
					Req &= "(CompanyCode,[User])"
					Rc = P.ExecuteQuery(Req)
				End If

				Rc = P.SetVersionNumber(VERSION)
			End If

			P.Dispose()
			v = v + 1
		Loop While v <= 2

	End Sub

#End Region

#Region " GInvoicing "
	Private Sub UpdateGInvoicing()
		'********************************************************************************************
		'Conversion des données de la version 18.03.00 à la version 19.00.00
		'********************************************************************************************

		For Each g As GVMDB In GVersion.MainGVersion.GetGInvoicingDatabases(False)
			' OriginalPrinted starts at 0 for existing invoices, and the version is stamped
			' whatever AddColumn returned.
			If g.IsUpdatable(VERSION) Then
				g.AddColumn("Invoice", "OriginalPrinted", "bit not null", "0", Nothing)
				g.SetVersionNumber(VERSION)
			End If
			g.Dispose()
		Next

	End Sub
#End Region

End Module
