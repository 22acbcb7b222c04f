' Brings three databases to schema level 11.5.0. Conversion_11_05_00 traces and then runs the
' GACDTA, GGExport and GDTA updates in that fixed order, and each update opens its own GVMDB and
' disposes it at the end. GACDTA is opened by its fixed name. GGExport and GDTA are opened by a
' name read from an ini file under MainGVersion.GPath. Only the GDTA update checks IsUpdatable
' against VERSION, runs only on SQL Server and stamps the version afterwards. The other two apply
' their changes whenever their database opens.
Option Strict On
Option Explicit On 

Module Convert_11_05_00
    ''' <summary>
    ''' Only UpdateGDTA reads this value, passing it to IsUpdatable and SetVersionNumber.
    ''' </summary>
    Private Const VERSION As String = "11.5.0"

    ''' <summary>
    ''' Each Trace call runs just before its update, so the log shows which step was reached.
    ''' </summary>
    Public Sub Conversion_11_05_00()

        MainGVersion.Trace("Update GACDTA")

        UpdateGACDTA()

        MainGVersion.Trace("Update GGExport")

        UpdateGGExport()

        MainGVersion.Trace("Update GDTA")

        UpdateGDTA()

    End Sub

    ''' <summary>
    ''' Returns without any change if Init fails on the fixed name. Otherwise it removes the
    ''' OposLoginName column and two Ticket tables, then creates ContractorCatalogue.
    ''' </summary>
    Private Sub UpdateGACDTA()
        Dim gGVMDB As New GVMDB
        Dim sQuery As String

        If gGVMDB.Init("GACDTA") = False Then
            Return
        End If

        gGVMDB.DropColumn("Config", "OposLoginName")

        ' The results of both DROP statements are ignored, and the table creation below runs
        ' regardless of them.
        gGVMDB.ExecuteQuery("DROP TABLE TicketControlled")
        gGVMDB.ExecuteQuery("DROP TABLE TicketProperty")

        sQuery = "CREATE Table ContractorCatalogue (CompanyCode char(5) not null,"
        sQuery &= "ContractorId varchar(64) not null,CatalogId varchar(64) not null,"
        sQuery &= "Name varchar(64) not null,SaleEnabled bit not null,CatalogVersion varchar(15) not null)"

        ' The composite key over CompanyCode, ContractorId and CatalogId is added only when
        ' CreateTable returns True.
        If (gGVMDB.CreateTable(sQuery) = True) Then
            gGVMDB.ExecuteQuery("ALTER TABLE ContractorCatalogue ADD CONSTRAINT ContractorCatalogue_PK PRIMARY KEY (CompanyCode, ContractorId, CatalogId)")
        End If

        gGVMDB.Dispose()
    End Sub

    ''' <summary>
    ''' Takes the database name from the GGExport key of the Database section, with an empty
    ''' default. If that read or Init fails, only Dispose runs. Otherwise it adds EncodingMode to
    ''' Batch and fills it from the Output Mode setting.
    ''' </summary>
    Private Sub UpdateGGExport()
        Dim gGVMDB As New GVMDB
        Dim gDatabaseName As String = ""
        Dim gGConfig As New GBasic.GConfig
        Dim rc As Boolean

        'Init Gconfig and GVMDB
        gGConfig.Init(MainGVersion.GPath & "\Ini\GGExport.ini")
        rc = gGConfig.ReadString("Database", "GGExport", "", gDatabaseName)
        If rc = True Then rc = gGVMDB.Init(gDatabaseName)

        If rc = True Then
            'EncodingMode type
            rc = gGVMDB.AddColumn("Batch", "EncodingMode", "int not null")

            Dim sValue As String = String.Empty
            ' Falls back to "ANSI" when the ini holds no Mode value.
            rc = gGConfig.ReadString("Output", "Mode", "ANSI", sValue)
            Dim encondingMode As Integer = 0

            ' Maps the mode text to the stored integer. "ANSI" gives 0, "UTF8" gives 1, and any
            ' other text, for example "UNICODE", gives 2.
            Select Case sValue
                Case "ANSI"
                    encondingMode = 0
                Case "UTF8"
                    encondingMode = 1
                Case Else
                    encondingMode = 2
            End Select

            ' The UPDATE has no WHERE clause, so every existing Batch row gets the same code. For
            ' example, Mode=UTF8 sets EncodingMode to 1 on all rows.
            rc = gGVMDB.ExecuteQuery("UPDATE Batch SET EncodingMode=" & CStr(encondingMode))
        End If

        gGVMDB.Dispose()
    End Sub

    ''' <summary>
    ''' Takes the database name from GDTA.ini, defaulting to "GDTA". It creates four tables with
    ''' their keys and GUser rights, and moves the ClientToUpdate flags into Contact. It then widens
    ''' the attribute columns and stamps VERSION last.
    ''' </summary>
    Private Sub UpdateGDTA()
        Dim gGVMDB As New GVMDB
        Dim gDatabaseName As String = ""
        Dim gGConfig As New GBasic.GConfig
        Dim sQuery As String
        Dim rc As Boolean = False

        'Init Gconfig and GVMDB
        gGConfig.Init(MainGVersion.GPath & "\INI\GDTA.ini")
        rc = gGConfig.ReadString("Database", "GDTA", "GDTA", gDatabaseName)
        If (rc = True) Then rc = gGVMDB.Init(gDatabaseName)

        ' AndAlso short-circuits, so IsUpdatable and BaseType are only queried once Init has
        ' succeeded. All three conditions must hold for any change to run.
        If (rc = True) AndAlso (gGVMDB.IsUpdatable(VERSION)) AndAlso (gGVMDB.BaseType = GBasic.GDeclaration.EDBDriverType.EDBSQLServer) Then

            'OrderItemHistory table
            sQuery = "CREATE TABLE OrderItemHistory"
            sQuery &= "("
            sQuery &= "Order_InternalRef char(64) not null,"
            sQuery &= "OrderItemID char(64) not null,"
            sQuery &= "ChangedAt datetime not null,"
            sQuery &= "ChangedByUserName varchar(64) not null,"
            sQuery &= "ChangedByClientName varchar(64) not null,"
            sQuery &= "ChangedByClientExternalId varchar(64) null,"
            sQuery &= "FieldName varchar(32) not null,"
            sQuery &= "FieldValue varchar(32) not null,"
            sQuery &= ")"

            rc = gGVMDB.CreateTable(sQuery)

            'OrderItemHistory constraints
            sQuery = "ALTER TABLE OrderItemHistory ADD CONSTRAINT OrderItemHistory1_FK FOREIGN KEY (Order_InternalRef,OrderItemID) REFERENCES OrderItem(Order_InternalRef,OrderItemID)"
            rc = gGVMDB.ExecuteQuery(sQuery)

            'OrderItemHistory rights
            rc = gGVMDB.ExecuteQuery(String.Format("REVOKE ALL ON [{0}] TO GUser", "OrderItemHistory"))
            rc = gGVMDB.ExecuteQuery(String.Format("GRANT SELECT ON [{0}] TO GUser", "OrderItemHistory"))

            'TicketItemHistory table
            sQuery = "CREATE TABLE TicketItemHistory"
            sQuery &= "("
            sQuery &= "Order_InternalRef char(64) not null,"
            sQuery &= "OrderItemID char(64) not null,"
            sQuery &= "TicketItemID char(64) not null,"
            sQuery &= "ChangedAt datetime not null,"
            sQuery &= "ChangedByUserName varchar(64) not null,"
            sQuery &= "ChangedByClientName varchar(64) not null,"
            sQuery &= "ChangedByClientExternalId varchar(64) null,"
            sQuery &= "FieldName varchar(32) not null,"
            sQuery &= "FieldValue varchar(32) not null,"
            sQuery &= ")"

            rc = gGVMDB.CreateTable(sQuery)

            'TicketItemHistory constraints
            sQuery = "ALTER TABLE TicketItemHistory ADD CONSTRAINT TicketItemHistory1_FK FOREIGN KEY (Order_InternalRef, OrderItemID, TicketItemID) REFERENCES TicketItem(Order_InternalRef, OrderItemID, TicketItemID)"
            rc = gGVMDB.ExecuteQuery(sQuery)

            'TicketItemHistory rights
            rc = gGVMDB.ExecuteQuery(String.Format("REVOKE ALL ON [{0}] TO GUser", "TicketItemHistory"))
            rc = gGVMDB.ExecuteQuery(String.Format("GRANT SELECT ON [{0}] TO GUser", "TicketItemHistory"))

            'OrderAttribute table
            sQuery = "CREATE TABLE OrderAttribute"
            sQuery &= "("
            sQuery &= "Order_InternalRef char(64) not null," 'link to table Order
            sQuery &= "AKey varchar(128) not null,"
            sQuery &= "Type int not null,"
            sQuery &= "StringValue varchar(1024) null,"
            sQuery &= "ImageValue image null"
            sQuery &= ")"

            rc = gGVMDB.CreateTable(sQuery)

            'OrderAttribute constraints
            sQuery = "ALTER TABLE OrderAttribute ADD CONSTRAINT OrderAttribute_PK PRIMARY KEY (Order_InternalRef, AKey)"
            rc = gGVMDB.ExecuteQuery(sQuery)

            ' Order is bracketed because ORDER is a reserved word in SQL Server.
            sQuery = "ALTER TABLE OrderAttribute ADD CONSTRAINT OrderAttribute1_FK FOREIGN KEY (Order_InternalRef) REFERENCES [Order](InternalRef)"
            rc = gGVMDB.ExecuteQuery(sQuery)

            'OrderAttribute rights
            rc = gGVMDB.ExecuteQuery(String.Format("REVOKE ALL ON [{0}] TO GUser", "OrderAttribute"))
            rc = gGVMDB.ExecuteQuery(String.Format("GRANT SELECT ON [{0}] TO GUser", "OrderAttribute"))

            'Group_Contact table
            sQuery = "CREATE TABLE Group_Contact"
            sQuery &= "("
            sQuery &= "CompanyCode char(5) not null," 'link to table Company
            sQuery &= "ContactID char(64) not null,"
            sQuery &= "Name varchar(64) null,"
            sQuery &= "Description varchar(256) null,"
            sQuery &= ")"

            rc = gGVMDB.CreateTable(sQuery)

            'Group_Contact constraints
            sQuery = "ALTER TABLE Group_Contact ADD CONSTRAINT Group_Contact_PK PRIMARY KEY (CompanyCode, ContactID)"
            rc = gGVMDB.ExecuteQuery(sQuery)

            'Group_Contact rights
            rc = gGVMDB.ExecuteQuery(String.Format("REVOKE ALL ON [{0}] TO GUser", "Group_Contact"))
            rc = gGVMDB.ExecuteQuery(String.Format("GRANT SELECT ON [{0}] TO GUser", "Group_Contact"))

            'Contact.UpdateNeeded
            rc = gGVMDB.AddColumn("Contact", "UpdateNeeded", "bit not null", "0")

            sQuery = "UPDATE Contact"
            sQuery &= " SET Contact.UpdateNeeded= B2C.ClientToUpdate "
            sQuery &= " FROM  Contact, B2C_Contact as B2C"
            sQuery &= " WHERE Contact.CompanyCode= B2C.CompanyCode"
            sQuery &= " AND Contact.ContactID= B2C.ContactID"
            rc = gGVMDB.ExecuteQuery(sQuery)

            ' The B2B copy runs second, so a contact present in both tables ends up with the B2B
            ' value.
            sQuery = "UPDATE Contact"
            sQuery &= " SET Contact.UpdateNeeded= B2B.ClientToUpdate "
            sQuery &= " FROM  Contact, B2B_Contact as B2B"
            sQuery &= " WHERE Contact.CompanyCode= B2B.CompanyCode"
            sQuery &= " AND Contact.ContactID= B2B.ContactID"
            rc = gGVMDB.ExecuteQuery(sQuery)

            ' drop ClientToUpdate
            rc = gGVMDB.DropColumn("B2B_Contact", "ClientToUpdate")
            rc = gGVMDB.DropColumn("B2C_Contact", "ClientToUpdate")

            rc = gGVMDB.AddColumn("Contact", "ExternalContactID", "varchar(32) null")

            'B2B_Contact.Description
            rc = gGVMDB.AddColumn("B2B_Contact", "Description", "varchar(256) null")

            'Order
            rc = gGVMDB.AddColumn("[Order]", "DeliveryMode", "int not null", "0")
            rc = gGVMDB.AddColumn("[Order]", "ConfirmationNumber", "varchar(32) null")

            'OrderItemAttribute
            rc = gGVMDB.ExtendColumn("[OrderItemAttribute]", "StringValue", "varchar(1024) null")

            'TicketItemAttribute
            rc = gGVMDB.ExtendColumn("[TicketItemAttribute]", "StringValue", "varchar(1024) null")

            ' SQL Server does not allow altering a column that belongs to a primary key. So the
            ' key is dropped, AKey is widened to 128 characters, and the key is then recreated on
            ' Order_InternalRef, OrderItemID and AKey.
            rc = gGVMDB.ExecuteQuery("ALTER TABLE OrderItemAttribute DROP CONSTRAINT OrderItemAttribute_PK")
            rc = gGVMDB.ExtendColumn("[OrderItemAttribute]", "AKey", "varchar(128) not null")
            rc = gGVMDB.ExecuteQuery("ALTER TABLE OrderItemAttribute ADD CONSTRAINT OrderItemAttribute_PK PRIMARY KEY (Order_InternalRef, OrderItemID, AKey)")

            ' Follows the same drop, widen and recreate sequence as above, with TicketItemID added
            ' to the key.
            rc = gGVMDB.ExecuteQuery("ALTER TABLE TicketItemAttribute DROP CONSTRAINT TicketItemAttribute_PK")
            rc = gGVMDB.ExtendColumn("[TicketItemAttribute]", "AKey", "varchar(128) not null")
            rc = gGVMDB.ExecuteQuery("ALTER TABLE TicketItemAttribute ADD CONSTRAINT TicketItemAttribute_PK PRIMARY KEY (Order_InternalRef, OrderItemID, TicketItemID, AKey)")

            ' Called after all steps, whatever each step returned in rc.
            gGVMDB.SetVersionNumber(VERSION)
        End If

        gGVMDB.Dispose()
    End Sub

End Module
