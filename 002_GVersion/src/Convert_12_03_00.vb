' Brings GACDTA and GSDControl to 12.3.0 in that order, with no version check or stamp in either.
' GACDTA gets a Notification table seeded with one row. GSDControl, found through GSDControl.ini,
' gets a ReadOnlyCoder column.
Option Strict On
Option Explicit On 

Imports GBasic

Module Convert_12_03_00
    Private Const VERSION As String = "12.3.0"

    Public Sub Conversion_12_03_00()
        MainGVersion.Trace("Update GACDTA")

        UpdateGACDTA()

        MainGVersion.Trace("Update GSDControl")

        UpdateGSDControl()
    End Sub

    Private Sub UpdateGACDTA()
        Dim gGVMDB As New GVMDB
        Dim sQuery As String

        If gGVMDB.Init("GACDTA") = False Then
            Return
        End If

        sQuery = "CREATE Table Notification (ShortName varchar(64) null,UserName varchar(64) null,Password varchar(64) null,"
        sQuery &= "ConfigurationServiceURL varchar(255) null,LastCall datetime not null)"

        ' The seed row is inserted only when the table was created. It holds empty strings and a
        ' LastCall built from a GBDate set by SetDateNull, formatted for the database's BaseType.
        If gGVMDB.CreateTable(sQuery) Then
            Dim gNullDate As New GBasic.GBDate
            gNullDate.SetDateNull()

            sQuery = "INSERT INTO Notification VALUES ('','','',''," & gNullDate.DateVBtoSQL(gGVMDB.BaseType) & ")"
            gGVMDB.ExecuteQuery(sQuery)
        End If

        gGVMDB.Dispose()
    End Sub

    Private Sub UpdateGSDControl()
        Dim gGConfig As New GConfig
        Dim gDatabaseName As String = ""
        Dim gGVMDB As New GVMDB

        'Init Gconfig and GVMDB
        gGConfig.Init(MainGVersion.GPath & "\Ini\GSDControl.ini")
        ' AndAlso makes Init run only after ReadString succeeds. Dispose runs only inside this
        ' branch.
        If gGConfig.ReadString("Database", "GSDControl", "", gDatabaseName) AndAlso gGVMDB.Init(gDatabaseName) Then
            gGVMDB.AddColumn("Config", "ReadOnlyCoder", "bit not null", "0")

            gGVMDB.Dispose()
        End If
    End Sub
End Module
