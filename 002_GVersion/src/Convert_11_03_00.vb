' Applies the 11.3.0 changes: it registers services, corrects BadgeHisto card types in both
' GGClient databases, and rewrites ActionPad XML in GData. The GData step reads every ActionPad
' row and trims a malformed XMLDescription down to its outer tags. It then replaces listed action
' ids inside Key="ActionId;…;" entries and writes back only the rows it changed.
Imports GUI
Imports GBasic


Module Convert_11_03_00

    Private Const VERSION As String = "11.3.0"

    Public Sub Conversion_11_03_00()

        Trace("AddNewServices")
        AddNewServices()
        Trace("UpdateGGClient")
        UpdateGGClient()
        Trace("UpdateGData")
        UpdateGData()

    End Sub

    ''' <summary>
    ''' SCashDeskCustomize is registered and then removed with DeleteService, and
    ''' SCDICashDeskCustomize is registered with the same number 273.
    ''' </summary>
    Private Sub AddNewServices()
        AddNewServiceCompanyAndUser("SCashDeskCustomize", "40000000000000000000080000000000", 273, ECashDeskType.ECDTPAD, True, EAddNewService.EANSNone, "")
        DeleteService("SCashDeskCustomize", True)
        AddNewServiceCompanyAndUser("SCDICashDeskCustomize", "00000400000000000000000000000800", 273, ECashDeskType.ECDTPAD, True, EAddNewService.EANSNone, "")
        AddNewServiceCompanyAndUser("SCRMChangeMilesContract", "00100000000000000000000000001003", 274, ECashDeskType.ECDTPAD, True, EAddNewService.EANSNone, "")

    End Sub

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
                ' Only rows with CardType 20 and no contract match, so running this again finds
                ' nothing left to change.
                sSQLQuery = "UPDATE BadgeHisto SET CardType = 0 WHERE CardType = 20 AND ContractCode IS NULL"
                oGVMDB.ExecuteQuery(sSQLQuery)
            End If

            oGVMDB.Dispose()
            oGVMDB = Nothing

        Next

    End Sub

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
            ' Maps each old action id to its replacement; both entries here become "None".
            UpdateActionPadActionId(New Dictionary(Of String, String) From {
                {"ShowB2CCustomerCreation", "None"},
                {"ShowPaymentTypesCustomPad", "None"}
            }, oGVMDB)

            oGVMDB.Dispose()
            oGVMDB = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Walks the whole ActionPad result set once, builds each row's new XMLDescription in memory,
    ''' and issues one UPDATE per changed row through the same connection.
    ''' </summary>
    Private Sub UpdateActionPadActionId(
        ByVal actionIdsToUpdate As Dictionary(Of String, String),
        ByVal gDataGVMDB As GVMDB)
        Dim SQLQuery As String
        Dim rs As GMDBResultSet = Nothing
        Dim iCount As Integer = 0
        SQLQuery = "SELECT * FROM [ActionPad]"

        ' A failed query or an empty table returns without any writes.
        If Not gDataGVMDB.ExecuteQueryWithResult(SQLQuery, rs, iCount) Then
            Return
        End If
        If iCount <= 0 Then
            Return
        End If

        While Not rs.EOF
            Dim bUpdated As Boolean = False

            Dim xmlDescription As String = GBasic.GBString.ConvertFromSQL(rs.rdoColumns("XMLDescription").Value)
            ' The start and end check runs before trimming, so text with surrounding spaces is
            ' also marked changed. The value "Empty" is left as is. For example, "  abc<Pad/>x "
            ' trims to "abc<Pad/>x", where iStart is 3 and iEnd is 8, giving Substring(3, 6) =
            ' "<Pad/>".
            If Not (xmlDescription.StartsWith("<") AndAlso xmlDescription.EndsWith(">")) AndAlso _
               Not (String.Compare(xmlDescription, "Empty") = 0) Then
                bUpdated = True
                xmlDescription = xmlDescription.Trim
                Dim iStart As Integer = xmlDescription.IndexOf("<")
                Dim iEnd As Integer = xmlDescription.LastIndexOf(">")
                ' If no "<" or ">" pair is found, the trimmed text is kept and the row is still
                ' written back.
                If iStart >= 0 AndAlso iEnd >= iStart Then
                    xmlDescription = xmlDescription.Substring(iStart, iEnd - iStart + 1)
                End If
            End If

            For Each actionId As String In actionIdsToUpdate.Keys
                ' The trailing ";" stops an id that is only a prefix of a longer one from
                ' matching. With the current keys, Key="ActionId;ShowB2CCustomerCreation; becomes
                ' Key="ActionId;None;.
                Dim actionIdToReplace As String = "Key=""ActionId;" & actionId & ";"
                If ContainsCaseInsensitive(xmlDescription, actionIdToReplace) Then
                    ' The pattern goes to Regex unescaped; the current ids hold only letters, so
                    ' it matches literally, and matching ignores case like the
                    ' ContainsCaseInsensitive check.
                    xmlDescription = System.Text.RegularExpressions.Regex.Replace(xmlDescription,
                                                                                  actionIdToReplace,
                                                                                  "Key=""ActionId;" & actionIdsToUpdate(actionId) & ";",
                                                                                  System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    bUpdated = True
                End If
            Next

            If bUpdated Then
                ' The update targets the current row through its CompanyCode and Code columns.
                SQLQuery = "UPDATE [ActionPad]" & " SET [XMLDescription]" & GBString.VBtoSQLEgal(xmlDescription) & " WHERE [CompanyCode]" & GBString.VBtoSQLEgal(GBString.ConvertFromSQL(rs.rdoColumns("CompanyCode").Value)) & " AND [Code]" & GBString.VBtoSQLEgal(GBString.ConvertFromSQL(rs.rdoColumns("Code").Value))
                gDataGVMDB.ExecuteQuery(SQLQuery)
            End If
            ' Advanced on every row whether or not it was updated, so the loop ends at EOF.
            rs.MoveNext()
        End While
        If rs IsNot Nothing Then
            rs.Close()
        End If

    End Sub

End Module
