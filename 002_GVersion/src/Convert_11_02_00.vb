' Applies the 11.2.0 changes to the GICSector, GData, GInvoicing, GGClient and GLoyaltyMiles
' databases, in that order. Each step opens its own GVMDB, makes schema changes and disposes it.
' The GInvoicing and GGClient steps act only when IsUpdatable(VERSION) holds and then record the
' version, so running them again changes nothing. The GLoyaltyMiles step builds a chain of keys:
' ManagementModel, then ContractPriceGroup, then Miles.
Imports GUI
Imports GBasic


Module Convert_11_02_00

    ''' <summary>
    ''' Compared by IsUpdatable and written by SetVersionNumber in the GInvoicing and GGClient
    ''' steps.
    ''' </summary>
    Private Const VERSION As String = "11.2.0"

    Public Sub Conversion_11_02_00()

        Trace("UpdateGICSector")
        UpdateGICSector()

        Trace("UpdateGData")
        UpdateGData()

        Trace("UpdateGInvoicing")
        UpdateGInvoicing()

        Trace("UpdateGGClient")
        UpdateGGClient()

        Trace("UpdateGLoyaltyMiles")
        UpdateGLoyaltyMiles()

    End Sub

    ''' <summary>
    ''' Init is given the literal "GICSector" rather than a string read from an ini file.
    ''' </summary>
    Private Sub UpdateGICSector()

        Dim sSQLQuery As String
        Dim oGVMDB As GVMDB

        oGVMDB = New GVMDB

        If oGVMDB.Init("GICSector") Then

            sSQLQuery = "CREATE TABLE AdvPriceGroup( CompanyCode Char(5) not null, PriceGroup_CompanyCode Char(5) not null, PriceGroup_Code Char(5) not null)"
            ' The result is ignored, and the table gets no key or constraints here.
            oGVMDB.CreateTable(sSQLQuery)
            oGVMDB.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Handles every database returned by GetGInvoicingDatabases(True); each one is disposed inside
    ''' the loop whether or not it was updated.
    ''' </summary>
    Public Sub UpdateGInvoicing()

        Dim o As GVMDB

        For Each o In GetGInvoicingDatabases(True)

            If o.IsUpdatable(VERSION) Then
                o.AddColumn("Config", " MailBody", "varchar(255) null")
                o.AddColumn("Config", " MailFrom", "varchar(64) null")
                ' Set only inside the gate, so a later run skips this database.
                o.SetVersionNumber(VERSION)
            End If
            o.Dispose()
        Next

    End Sub

    ''' <summary>
    ''' Adds a miles owner reference to BadgeHisto in GGClient and then in GGClientLocal; a missing
    ''' entry or failed Init stops the loop.
    ''' </summary>
    Private Sub UpdateGGClient()

        Dim oGConfig As GConfig
        Dim bRes As Boolean
        Dim sSQLQuery As String
        Dim sConnect As String = ""

        Dim iSite As Integer
        Dim aDatabases(2) As String
        aDatabases(1) = "GGClient"
        aDatabases(2) = "GGClientLocal"

        Dim oGVMDB As GVMDB

        oGConfig = New GConfig
        oGConfig.Init(GLocalPath & "\LocalIni\GGClient.ini")

        For iSite = 1 To 2
            oGVMDB = New GVMDB

            bRes = oGConfig.ReadString("LocalDatabase", aDatabases(iSite), "", sConnect)

            If bRes Then
                bRes = oGVMDB.Init(sConnect)
            End If

            If Not bRes Then
                Exit For
            End If

            If oGVMDB.IsUpdatable(VERSION) Then
                ' Both columns are nullable, so existing rows keep NULL and still satisfy the
                ' foreign key added next.
                bRes = oGVMDB.AddColumn("BadgeHisto", "MilesOwner_CompanyCode", "char(5) null")
                bRes = oGVMDB.AddColumn("BadgeHisto", "MilesOwner_Code", "char(9) null")

                sSQLQuery = "ALTER TABLE BadgeHisto ADD CONSTRAINT BadgeHisto2_FK FOREIGN KEY (MilesOwner_CompanyCode,MilesOwner_Code) REFERENCES Client(CompanyCode,Code)"
                oGVMDB.ExecuteQuery(sSQLQuery)

                ' Recorded per database, so each of the two is gated on its own.
                bRes = oGVMDB.SetVersionNumber(VERSION)
            End If

            oGVMDB.Dispose()
            oGVMDB = Nothing

        Next

    End Sub

    ''' <summary>
    ''' Reworks ManagementModel and adds ContractPriceGroup and Miles in the GLoyaltyMiles database,
    ''' using the connection string from GLoyaltyMiles.ini.
    ''' </summary>
    Private Sub UpdateGLoyaltyMiles()


        Dim bRes As Boolean
        Dim sConnect As String = String.Empty
        Dim oGVMDB As GVMDB
        Dim oGLoyaltyMilesConfig As GBasic.GConfig
        Dim sSQLQuery As String


        oGLoyaltyMilesConfig = New GBasic.GConfig
        oGVMDB = New GVMDB

        oGLoyaltyMilesConfig.Init(GPath & "\Ini\GLoyaltyMiles.ini")

        bRes = oGLoyaltyMilesConfig.ReadString("Database", "GLoyaltyMiles", "", sConnect)

        If bRes AndAlso oGVMDB.Init(sConnect) Then

            ' The three calendar columns are dropped before the new price group columns are added.
            oGVMDB.DropColumn("ManagementModel", "Credit_CalendarCode")
            oGVMDB.DropColumn("ManagementModel", "Credit_CalendarCompanyCode")
            oGVMDB.DropColumn("ManagementModel", "Credit_CalendarType")
            ' Existing models get empty codes for the new not-null columns.
            oGVMDB.AddColumn("ManagementModel", "Credit_BasicPGCompanyCode", "char(5) not null", "''")
            oGVMDB.AddColumn("ManagementModel", "Credit_BasicPGCode", "char(5) not null", "''")

            ' This key must exist before the ContractPriceGroup foreign key below can refer to
            ' (CompanyCode, CardType, Code).
            sSQLQuery = "ALTER TABLE ManagementModel ADD CONSTRAINT ManagementModel_PK PRIMARY KEY (CompanyCode,CardType,Code)"
            oGVMDB.ExecuteQuery(sSQLQuery)

            ' Keyed by the ManagementModel key plus a price group code; the key and foreign key
            ' are added only when the create succeeds.
            sSQLQuery = "CREATE TABLE ContractPriceGroup( Contract_CompanyCode CHAR(5) NOT NULL, Contract_CardType BYTE NOT NULL, Contract_Code CHAR(5) NOT NULL, CompanyCode CHAR(5) NOT NULL, Code CHAR(5) NOT NULL, Exclusive BYTE NOT NULL)"
            If oGVMDB.CreateTable(sSQLQuery) Then
                sSQLQuery = "ALTER TABLE ContractPriceGroup ADD CONSTRAINT ContractPriceGroup_PK PRIMARY KEY (Contract_CompanyCode,Contract_CardType,Contract_Code,CompanyCode,Code)"
                oGVMDB.ExecuteQuery(sSQLQuery)
                sSQLQuery = "ALTER TABLE ContractPriceGroup ADD CONSTRAINT ContractPriceGroup1_FK FOREIGN KEY (Contract_CompanyCode,Contract_CardType,Contract_Code) REFERENCES ManagementModel(CompanyCode,CardType,Code)"
                oGVMDB.ExecuteQuery(sSQLQuery)
            End If

            ' The Miles foreign key points at ContractPriceGroup's full five-column key, so
            ' ContractPriceGroup must be created first.
            sSQLQuery = "CREATE TABLE Miles( Contract_CompanyCode CHAR(5) NOT NULL, Contract_CardType BYTE NOT NULL, Contract_Code CHAR(5) NOT NULL, PG_CompanyCode CHAR(5) NOT NULL, PG_Code CHAR(5) NOT NULL, Ticket_CompanyCode CHAR(5) NOT NULL, Ticket_Code CHAR(5) NOT NULL, Ticket_MinUnit SMALLINT NOT NULL, Calendar_CompanyCode CHAR(5) NOT NULL, Calendar_Type BYTE NOT NULL, Calendar_Code CHAR(5) NOT NULL, Calendar_PeriodCode CHAR(5) NOT NULL, Miles INT NOT NULL, MoreMiles INT NOT NULL)"
            If oGVMDB.CreateTable(sSQLQuery) Then
                sSQLQuery = "ALTER TABLE Miles ADD CONSTRAINT Miles_PK PRIMARY KEY (Contract_CompanyCode,Contract_CardType,Contract_Code,PG_CompanyCode,PG_Code,Ticket_CompanyCode,Ticket_Code,Ticket_MinUnit,Calendar_Code,Calendar_PeriodCode)"
                oGVMDB.ExecuteQuery(sSQLQuery)
                sSQLQuery = "ALTER TABLE Miles ADD CONSTRAINT Miles1_FK FOREIGN KEY (Contract_CompanyCode,Contract_CardType,Contract_Code,PG_CompanyCode,PG_Code) REFERENCES ContractPriceGroup(Contract_CompanyCode,Contract_CardType,Contract_Code,CompanyCode,Code)"
                oGVMDB.ExecuteQuery(sSQLQuery)
            End If

        End If
        ' Disposed even when the config read or Init failed.
        oGVMDB.Dispose()

    End Sub


    ''' <summary>
    ''' Adds MailSSL to Company, with 0 for existing rows, and widens RefInfo.Label to 128
    ''' characters.
    ''' </summary>
    Private Sub UpdateGData()

        Dim oGConfig As GConfig
        Dim bRes As Boolean
        Dim sConnect As String = ""
        Dim oGVMDB As GVMDB

        oGVMDB = New GVMDB
        oGConfig = New GConfig

        oGConfig.Init(GPath & "\Ini\GData.ini")

        bRes = oGConfig.ReadString("Database", "GData", "", sConnect)

        If bRes Then
            bRes = oGVMDB.Init(sConnect)
        End If

        If bRes Then
            bRes = oGVMDB.AddColumn("Company", "MailSSL", "byte not null", "0")
            bRes = oGVMDB.ExtendColumn("RefInfo", "Label", "varchar(128) not null")

            oGVMDB.Dispose()

        End If

    End Sub

End Module
