Imports GUI
Imports GBasic

Module Convert_18_00_00

	Const VERSION = "18.0.0"

	''' <summary>
	''' The steps run in this order. None of them returns a result, so a failing step does not stop
	''' the next one.
	''' </summary>
	Public Sub Conversion_18_00_00()
		'********************************************************************************************
		'Conversion des données de la version 17.01.00 à la version 18.00.00
		'********************************************************************************************

		Trace("AddNewServices")
		Call AddNewServices()

		Trace("UpdateGSaleSQL")
		Call UpdateGSaleSQL()

		Trace("UpdateGData")
		Call UpdateGData()
		Trace("UpdateGSDControl")
		Call UpdateGSDControl()
		Trace("UpdateGDTA")
		Call UpdateGDTA()

		Trace("UpdateGGClient")
		Call UpdateGGClient()

		Trace("UpdateGGExport")
		Call UpdateGGExport()

	End Sub

	Private Sub AddNewServices()
		'********************************************************************************************
		'Ajoute un nouveau service : Modification des tables management
		'********************************************************************************************
		AddNewServiceCompanyAndUser("SCRMCMDelete", "00100000000000000000000000000103", 280, ECashDeskType.ECDTBuild37, True, EAddNewService.EANSCompanyDefault, "")
		AddNewServiceCompanyAndUser("SCRMMWebServer", "00100000000000000000000000001100", 281, ECashDeskType.ECDTMBWS, True, EAddNewService.EANSNone, "")
	End Sub

#Region " GSale "

	Private Sub UpdateGSaleSQL()
		'********************************************************************************************
		'Mise à jour de la base Gsale SQL : 
		'********************************************************************************************
		Dim P As GVMDB = New GVMDB
		Dim Req As String
		' The table is created only on a SQL Server base that IsUpdatable accepts for this
		' version.
		If P.Init("Gsale") And P.BaseType = GBasic.GDeclaration.EDBDriverType.EDBSQLServer And P.IsUpdatable(VERSION) Then
			'Traitement de la base Gsale SQL 
			'afin de créer la table ReaderLog
			Req = "CREATE TABLE ReaderLog "
			Req += "(CompanyCode CHAR(5) NOT NULL,"
			Req += "CashDeskCode CHAR(5) NOT NULL,"
			Req += "ReadDate DATETIME NOT NULL,"
			Req += "IssuerControlId INT NOT NULL,"
			Req += "DomainNumber INT NOT NULL,"
			Req += "CardNumber VARCHAR(32) NOT NULL,"
			Req += "PermissionSerialNumber NVARCHAR(32) NOT NULL,"
			Req += "CustomerSDRef INT NULL,"
			Req += "ValiditySDRef INT NULL,"
			Req += "Depot BIT NOT NULL,"
			Req += "Reservation BIT NOT NULL,"
			Req += "StartValidityDate DATETIME NOT NULL,"
			Req += "EndValidityDate DATETIME NOT NULL)"
			' The key is added only when CREATE TABLE succeeded, so a rerun where the table
			' already exists does not try to add it again.
			If P.ExecuteQuery(Req) Then
				' Two reads of the same permission at the same desk with the same ReadDate collide
				' on this key.
				Req = "ALTER TABLE ReaderLog ADD CONSTRAINT ReaderLog_PK PRIMARY KEY (CompanyCode, CashDeskCode, ReadDate, PermissionSerialNumber)"
				P.ExecuteQuery(Req)
			End If
		End If
		' The object is disposed whether or not Init succeeded.
		P.Dispose()
	End Sub

#End Region

#Region " GData "

	Private Sub UpdateGData()
		'********************************************************************************************
		'Conversion des données de la version 17.18.00 à la version 18.00.00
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
			' Each call overwrites Rc, so one failed column does not stop the following ones. No
			' IsUpdatable check gates this base.
			Rc = P.AddColumn("Cashier", "MailAdvertInvoice", "byte not null", "0", Nothing)
			Rc = P.AddColumn("Config", "EndValidityList_CompanyCode", "char(5) null", Nothing, Nothing)
			Rc = P.AddColumn("Config", "EndValidityList_Code", "char(5) null", Nothing, Nothing)
			Rc = P.AddColumn("ParamTicket", "EndValidityReference_CompanyCode", "char(5) null", Nothing, Nothing)
			Rc = P.AddColumn("ParamTicket", "EndValidityReference_Code", "Char(5) null", Nothing, Nothing)

			' Existing rows take RefUnit 5 and NumberOfRefUnit 0 until UpdateValidity rewrites
			' them.
			Rc = P.AddColumn("Validity", "RefUnit", "byte not null", "5", Nothing)
			Rc = P.AddColumn("Validity", "NumberOfRefUnit", "float not null", "0", Nothing)

			' This must follow the two AddColumn calls above, since it writes RefUnit and
			' NumberOfRefUnit. Its result is not checked, so errors surface only through its
			' message boxes.
			UpdateValidity(P)

			P.Dispose()
		End If
	End Sub

	''' <summary>
	''' One Validity row as read, with its two codes and its Usage.
	''' </summary>
	Private Class val
		Public CompanyCode As New GBString
		Public Code As New GBString
		Public usage As Integer
	End Class
	''' <summary>
	''' One Unit row, with its two codes and the reference unit and count that a single Usage is
	''' multiplied into.
	''' </summary>
	Private Class unit
		Public CompanyCode As New GBString
		Public Code As New GBString
		Public RefUnit As Integer
		Public NumberOfRefUnit As New GBDouble
	End Class

	''' <summary>
	''' Usage holds a number of months. Each row gets the RefUnit of the Unit row with the same
	''' CompanyCode and Code, and NumberOfRefUnit is that unit's NumberOfRefUnit times Usage. For
	''' example, a unit count of 1.5 with Usage 4 gives 6. When either table is empty it returns
	''' True without updating anything. At the first failing query it shows a message and returns
	''' False, and rows already updated stay updated.
	''' </summary>
	Private Function UpdateValidity(ByVal VMDB As GVMDB) As Boolean
		'********************************************************************************************
		'transforme le champ usage de la table validity (qui contient le nombre de mois) en refUnit et numberOfRefUnit
		'********************************************************************************************
		Dim Req As String
		Dim Rc As Boolean
		Dim RdoRes As GMDBResultSet = Nothing
		Dim NbrRes As Integer = 0

		Req = "SELECT CompanyCode, Code, Usage FROM Validity"
		Rc = VMDB.ExecuteQueryWithResult(Req, RdoRes, NbrRes)
		If Not Rc Then
			MsgBox("Erreur UpdateValidity - SELECT CompanyCode, Code, Usage FROM Validity : " & Err.Description)
			Return False
		End If
		If NbrRes = 0 Then
			Return True
		End If


		' All Validity rows are loaded before the Unit query runs, because RdoRes is reused for
		' that query.
		Dim l As New List(Of val)
		Dim v As val

		While Not RdoRes.EOF
			v = New val
			v.Code.SQLToVB(RdoRes.rdoColumns("Code").Value)
			v.CompanyCode.SQLToVB(RdoRes.rdoColumns("CompanyCode").Value)

			v.usage = RdoRes.rdoColumns("Usage").Value

			l.Add(v)
			RdoRes.MoveNext()
		End While
		' This must be closed before RdoRes is reused for the Unit query.
		RdoRes.Close()

		Req = "SELECT CompanyCode, Code, RefUnit, NumberOfRefUnit FROM Unit"
		Rc = VMDB.ExecuteQueryWithResult(Req, RdoRes, NbrRes)
		If Not Rc Then
			MsgBox("Erreur UpdateValidity - SELECT CompanyCode, Code, RefUnit, NumberOfRefUnit FROM Unit : " & Err.Description)
			Return False
		End If
		If NbrRes = 0 Then
			Return True
		End If

		Dim d As New Dictionary(Of String, unit)
		Dim u As unit
		Dim key As String

		While Not RdoRes.EOF
			u = New unit

			u.Code.SQLToVB(RdoRes.rdoColumns("Code").Value)
			u.CompanyCode.SQLToVB(RdoRes.rdoColumns("CompanyCode").Value)
			u.RefUnit = RdoRes.rdoColumns("RefUnit").Value
			u.NumberOfRefUnit.SQLToVB(RdoRes.rdoColumns("NumberOfRefUnit").Value)

			' The "|" separator keeps pairs such as "AB"+"C" and "A"+"BC" apart, as long as no
			' code contains "|".
			key = u.CompanyCode.Value & "|" & u.Code.Value
			' A repeated CompanyCode and Code pair in Unit makes Add throw ArgumentException.
			d.Add(key, u)

			RdoRes.MoveNext()
		End While
		RdoRes.Close()


		For Each v In l

			key = v.CompanyCode.Value & "|" & v.Code.Value

			' Every Validity row needs a Unit row with the same two codes, otherwise the
			' dictionary lookup throws KeyNotFoundException.
			Dim nbr As New GBDouble(d(key).NumberOfRefUnit.Value * v.usage)

			Req = "UPDATE Validity SET RefUnit = " & d(key).RefUnit.ToString
			Req &= ", NumberOfRefUnit = " & nbr.VBtoSQL
			Req &= " WHERE CompanyCode" & v.CompanyCode.VBtoSQLEgal
			Req &= " AND Code" & v.Code.VBtoSQLEgal
			' Matching on Usage as well limits the update to rows whose Usage is still the value
			' just read.
			Req &= " AND Usage=" & v.usage.ToString

			If Not VMDB.ExecuteQuery(Req) Then
				MsgBox("Erreur UpdateValidity - " & Req & " : " & Err.Description)
				Return False
			End If

		Next


		Return True
	End Function

#End Region

#Region " GSDControl "

	Private Sub UpdateGSDControl()
		Dim Database As String = ""
		Dim P As New GVMDB
		Dim Ini As New GConfig

		Ini.Init(GPath & "\Ini\GSDControl.ini")

		'Si tout est OK
		If Ini.ReadString("Database", "GSDControl", "", Database, False) AndAlso P.Init(Database) Then
			' Both new columns default to 3 on existing rows. No version check gates them, so
			' these calls repeat on every run of this conversion.
			P.AddColumn("Config", "SecureMode", "int not null", "3", Nothing)
			P.AddColumn("Config", "HandshakeFlags", "int not null", "3", Nothing)

			P.Dispose()
		End If
	End Sub

#End Region


#Region " GDTA "
	Private Sub UpdateGDTA()
		'********************************************************************************************
		'Conversion des données de la version 17.20.00 à la version 18.00.00
		' - Ajout du moyen de paiement carte couleur
		' - Ajout de deux moyens de paiement de l'utilisateur
		' - Ajout de deux attributs pour savoir si les mode de paiement de l'ut autre que le liquide
		'   et la couleur est utilisable en billetterie
		' - Ajout de la mise à jour de la table PartnerContractLock
		'********************************************************************************************
		Dim Rc As Boolean
		Dim Ini As New GConfig
		Dim Database As String = ""
		Dim P As New GVMDB
		Dim Req As String

		Ini.Init(GPath & "\INI\GDTA.ini")
		Rc = Ini.ReadString("Database", "GDTA", "GDTA", Database, False)

		If Rc Then
			Rc = P.Init(Database)
		End If

		If Rc Then
			If P.IsUpdatable(VERSION) Then
				If P.BaseType = GBasic.GDeclaration.EDBDriverType.EDBSQLServer Then

					Rc = P.AddColumn("Config", "PITCash", "Char(5) null", Nothing, Nothing)
					Rc = P.AddColumn("Config", "PITCreditCard", "Char(5) null", Nothing, Nothing)
					Rc = P.AddColumn("Config", "AddPayment1", "Char(5) null", Nothing, Nothing)
					Rc = P.AddColumn("Config", "AddPayment2", "Char(5) null", Nothing, Nothing)
					Rc = P.AddColumn("Config", "AddPay1Attribute", "Char(5) null", Nothing, Nothing)
					Rc = P.AddColumn("Config", "AddPay2Attribute", "Char(5) null", Nothing, Nothing)

					Req = "CREATE TABLE PartnerContractLock (Partner_CompanyCode char(5) not null,Partner_Code char(5) not null,"
					Req &= "Contract_CompanyCode char(5) not null,Contract_Code char(5) not null,PublicationRunning bit not null)"

					Rc = P.CreateTable(Req)

					If Rc Then
						Req = "ALTER TABLE PartnerContractLock ADD CONSTRAINT PartnerContractLock_PK PRIMARY KEY "
						Req &= "(Partner_CompanyCode,Partner_Code,Contract_CompanyCode,Contract_Code)"
						Rc = P.ExecuteQuery(Req)
					End If

					' The version is stamped whatever Rc holds, so a failed column or table is not
					' retried by a later run.
					P.SetVersionNumber(VERSION)

				End If
			End If
		End If

		P.Dispose()
	End Sub

#End Region

#Region " GGClient "

	Private Sub UpdateGGClient()
		'********************************************************************************************
		'Conversion des données de la version 17.20.00 à la version 18.0.00
		' Mise à jour de la table Client de GGclient
		' Mise à jour de la table CurrentOrder de la base GGClient
		' Mise à jour de la table ExpiryOrder de la base GGClient
		' Mise à jour de la table ArchiveOrder de la base GGClient
		' Mise à jour de la table Config de la base GGClient : ajout de QuoteBodyText
		' Mise à jour de la table Config de la base GGClient : ajout de QuoteValidityNumberOfRU
		' Mise à jour de la table Config de la base GGClient : ajout de QuoteValidityRefUnit
		' Creation de la table WebLogin de la base GGClient
		'********************************************************************************************
		Dim Rc As Boolean
		Dim Req As String
		Dim Ini As New GConfig
		Dim Database As String = ""
		' Index 0 is unused. The loop visits 1 (GGClient) and then 2 (GGClientLocal).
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
			' The first base that cannot be read or opened ends the loop, so GGClientLocal is
			' skipped when GGClient fails.
			If Not Rc Then Exit Do 'Erreur : Message déjà affiché par ReadString ou par Init
			If P.IsUpdatable(VERSION) Then
				Rc = P.ExtendColumn("Client", "Comment", "varchar(128) null")
				Rc = P.AddColumn("CurrentOrder", "ExpiryDate", "datetime null", Nothing, Nothing)
				Rc = P.AddColumn("CancelOrder", "ExpiryDate", "datetime null", Nothing, Nothing)
				Rc = P.AddColumn("EditOrder", "ExpiryDate", "datetime null", Nothing, Nothing)
				Rc = P.AddColumn("ArchiveOrder", "ExpiryDate", "datetime null", Nothing, Nothing)

				Dim Date_Null As GBDate = New GBDate
				Date_Null.SetDateNull()

				' There is no WHERE clause, so every existing order gets the null date in the form
				' this base type expects.
				Rc = P.ExecuteQuery("UPDATE CurrentOrder SET ExpiryDate=" & Date_Null.DateVBtoSQL(P.BaseType))
				Rc = P.ExecuteQuery("UPDATE CancelOrder SET ExpiryDate=" & Date_Null.DateVBtoSQL(P.BaseType))
				Rc = P.ExecuteQuery("UPDATE EditOrder SET ExpiryDate=" & Date_Null.DateVBtoSQL(P.BaseType))
				Rc = P.ExecuteQuery("UPDATE ArchiveOrder SET ExpiryDate=" & Date_Null.DateVBtoSQL(P.BaseType))

				' SQL Server gets varchar(512), and every other base type gets LONGTEXT.
				If P.BaseType = GBasic.GDeclaration.EDBDriverType.EDBSQLServer Then
					Rc = P.AddColumn("Config", "QuoteBodyText", "varchar(512) null", Nothing, Nothing)
				Else
					Rc = P.AddColumn("Config", "QuoteBodyText", "LONGTEXT null", Nothing, Nothing)
				End If

				Rc = P.AddColumn("Config", "QuoteValidityNumberOfRU", "int not null", "0", Nothing)
				Rc = P.AddColumn("Config", "QuoteValidityRefUnit", "int not null", "0", Nothing)

				' User is bracketed because it is a reserved word in SQL Server.
				Req = "CREATE TABLE WebLogin (CompanyCode char(5) not null,[User] varchar(64) not null,"
				Req &= "Password varchar(32) not null,CashDeskCode char(2) not null,MilesManagement bit not null, DefaultContractCode char(5) null)"
				Rc = P.CreateTable(Req)
				If Rc Then
					Req = "ALTER TABLE WebLogin ADD CONSTRAINT WebLogin_PK PRIMARY KEY "
					Req &= "(CompanyCode,[User])"
					Rc = P.ExecuteQuery(Req)
				End If

				' The version is stamped even when an earlier step failed, so IsUpdatable will
				' skip this base on the next run.
				Rc = P.SetVersionNumber(VERSION)
			End If
			P.Dispose()
			v = v + 1
		Loop While v <= 2
	End Sub

#End Region

#Region " GGExport "
	Private Sub UpdateGGExport()
		'********************************************************************************************
		'Conversion des données de la version 17.20.00 à la version 18.0.00
		' - Ajout d'une colonne sur la table MailConfig (MailResult) pour gérer une seule adresse
		' de destinataire.
		'********************************************************************************************
		Dim Rc As Boolean
		Dim Ini As New GConfig
		Dim Database As String = ""
		Dim P As New GVMDB

		Ini.Init(GPath & "\Ini\GGExport.ini")
		Rc = Ini.ReadString("Database", "GGExport", "", Database, False)

		If Rc Then
			Rc = P.Init(Database)
		End If

		If Rc Then
			' No version check gates this, so the column is added on each run of this conversion.
			Rc = P.AddColumn("MailConfig", "MailResult", "Byte not null", "0", Nothing)
		End If

		P.Dispose()
	End Sub
#End Region

End Module
