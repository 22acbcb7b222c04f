Option Strict On
Option Explicit On 

Module Convert_12_01_00
    Private Const VERSION As String = "12.1.0"

    Public Sub Conversion_12_01_00()
        MainGVersion.Trace("UpdateGGClient")
        UpdateGGClient()
    End Sub

    Private Sub UpdateGGClient()
        ' Only entries 1 and 2 are used. They are the key names read from the LocalDatabase
        ' section.
        Dim DBVar(2) As String
        Dim gGVMDB As GVMDB
        Dim rc As Boolean
        Dim gGConfig As New GBasic.GConfig
        Dim sValue As String = ""
        Dim i As Short

        DBVar(1) = "GGClient"
        DBVar(2) = "GGClientLocal"

        ' init gConfig
        gGConfig.Init(MainGVersion.GLocalPath & "\LocalIni\GGClient.ini")

        ' Exit For means that if the first database fails to open, the second is never tried.
        For i = 1 To 2
            ' create an instance of GVMDB
            gGVMDB = New GVMDB

            ' read the connection string
            rc = gGConfig.ReadString("LocalDatabase", DBVar(i), "", sValue)

            ' init gvmdb with the read connection string
            If rc = True Then rc = gGVMDB.Init(sValue)

            ' exit if failure
            If rc = False Then Exit For

            ' if the database needs update
            If gGVMDB.IsUpdatable(VERSION) = True Then

                ' drop index on name field
                rc = gGVMDB.DropIndex("Client", "IClient1")

                ' extend name field
                If rc = True Then rc = gGVMDB.ExtendColumn("Client", "Name", "varchar (64)")

                ' create index name
                If rc = True Then rc = gGVMDB.ExecuteQuery("CREATE INDEX IClient1 ON Client(Name)")

                ' change field surname to be 64 char
                If rc = True Then rc = gGVMDB.ExtendColumn("Client", "SurName", "varchar (64)")

                ' change field Address1 to be 64 char
                If rc = True Then rc = gGVMDB.ExtendColumn("Client", "Address1", "varchar (64)")

                ' change field Address2 to be 64 char
                If rc = True Then rc = gGVMDB.ExtendColumn("Client", "Address2", "varchar (64)")

                ' change field Address3 to be 64 char
                If rc = True Then rc = gGVMDB.ExtendColumn("Client", "Address3", "varchar (64)")

                ' change field Address4 to be 64 char
                If rc = True Then rc = gGVMDB.ExtendColumn("Client", "Address4", "varchar (64)")

                ' change field PostCode to be 16 char
                If rc = True Then rc = gGVMDB.ExtendColumn("Client", "PostCode", "varchar (16)")

                ' change field Town to be 64 char
                If rc = True Then rc = gGVMDB.ExtendColumn("Client", "Town", "varchar (64)")

                ' change field TelephonNumber to be 64 char
                If rc = True Then rc = gGVMDB.ExtendColumn("Client", "TelephonNumber", "varchar (64)")

                ' change field MobilNumber to be 64 char
                If rc = True Then rc = gGVMDB.ExtendColumn("Client", "MobilNumber", "varchar (64)")
            End If

            ' free the GVMDB instance
            gGVMDB.Dispose()
            gGVMDB = Nothing
        Next i
    End Sub
End Module
