' Extends the DAO database class for the version tool. Query traces are copied to the tool's log,
' and helpers add a service row, read and write the Ixnorel version number, and splice a string
' into a column. Every SQL statement is built by concatenation. Text values pass through Replace
' to double single quotes, while table and column names go in as given.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports DAO
Imports GBasic

Friend Class GVMDBDAO
    Inherits GMDBDAO

    ''' <summary>
    ''' The base trace runs first. Only Query-level events are echoed to the log, as "[base] method
    ''' query" followed by the status, each ending in CR LF.
    ''' </summary>
    Public Overrides Sub OnTrace(level As GBasicCS.TraceLevel, baseName As String, method As String, executionTime As Double, status As String, query As String)
        MyBase.OnTrace(level, baseName, method, executionTime, status, query)
        If (level = GBasicCS.TraceLevel.Query) Then
            MainGVersion.WriteLog("[" & baseName & "] " & method & " " & query & vbCrLf & status & vbCrLf)
        End If
    End Sub

    ''' <summary>
    ''' ToV11OrLater picks the target table. It is ProfileService with profileCode as the profile,
    ''' or UserService with it as the user. Both write the literal 'CashDeskType', the same text as
    ''' PCCASHDESKTYPE_C. The ByRef arguments are not changed.
    ''' </summary>
    Public Function AddNewServiceForEachWorkStation(ByRef profileCode As String, ByRef serviceCode As String, ByVal ToV11OrLater As Boolean) As Boolean

        Dim strReq As String = ""
        'Add the service for each workstation
        '20100730
        If (ToV11OrLater) Then
            strReq = "INSERT INTO ProfileService (Profile_Code, Profile_CompanyCode, Service_Code) " _
            + "VALUES ('" & Replace(profileCode, "'", "''") & "', 'CashDeskType', '" & Replace(serviceCode, "'", "''") & "')"
        Else
            strReq = "INSERT INTO UserService (User_Code,Service_Code,User_ProfilCode) " _
                            & "VALUES ('" & Replace(profileCode, "'", "''") & "','" & Replace(serviceCode, "'", "''") & "','CashDeskType')"
        End If

        If Not Me.ExecuteQuery(strReq) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Returns "" both when the query fails and when Ixnorel has no row, so callers cannot tell
    ''' the two apart. Only the first row is read.
    ''' </summary>
    Public Function GetVersionNumber() As String

        Dim strReq, result As String

        strReq = "SELECT VersionNumber FROM Ixnorel"
        Dim rs As DAO.Recordset = Nothing
        Dim nRows As Integer
        ' On a failed query rs is never read and "" is returned.
        If Not Me.ExecuteQueryWithResult(strReq, rs, nRows) Then
            Return ""
        Else

            result = ""
            ' The EOF check keeps Fields from being read on an empty result.
            If Not rs.EOF Then
                result = Trim(CStr(rs.Fields("VersionNumber").Value))
            End If

            SafeCloseResult(rs)
            Return result
        End If

    End Function


    ''' <summary>
    ''' There is no WHERE clause, so every Ixnorel row is updated.
    ''' </summary>
    Public Function SetVersionNumber(ByVal versionNumber As String) As Boolean

        Dim dtNow As GBasic.GBDate = New GBasic.GBDate
        dtNow.Value = Now()
        ' The date literal is always formatted for Jet.
        Dim strReq As String = "UPDATE Ixnorel SET VersionNumber='" & Replace(versionNumber, "'", "''") & "', VersionDate=" & dtNow.DateVBtoSQL(GBasic.GDeclaration.EDBDriverType.EDBJet)
        Return Me.ExecuteQuery(strReq)
    End Function
    ''' <summary>
    ''' Unlike GVMDB.InsertStringInColumn, there is no length check here, so each call inserts strVal
    ''' again.
    ''' </summary>
    Public Function InsertStringInColumn(ByVal strTable As String _
    , ByVal strCol As String _
    , ByVal strVal As String _
    , ByVal NbCarLeft As Short _
    , ByVal NbCarRight As Short) As Boolean


        ' Example: NbCarLeft 3, NbCarRight 5 and strVal "X" turn "ABCDEFGH" into "ABC" & "X" &
        ' MID(col,4,5), which is "ABCXDEFGH". Characters past position 8 are dropped, and every
        ' row of the table is updated.
        Dim strReq As String
            strReq = " UPDATE " & strTable & " SET " & strCol
            strReq = strReq & "= LEFT(" & strCol & "," & Trim(NbCarLeft.ToString)
            strReq = strReq & ") +'" & Replace(strVal, "'", "''") & "' + MID(" & strCol
            strReq = strReq & "," & Trim((NbCarLeft + 1).ToString) & "," & Trim(NbCarRight.ToString) & ")"

        Return Me.ExecuteQuery(strReq)

    End Function

End Class
