Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports GBasic

''' <summary>
''' Wraps GMDB with the schema-change helpers used by the conversion steps. Every change is sent as
''' raw SQL text, so table, column, type and value arguments must already be valid SQL for the
''' engine in use.
''' </summary>
Friend Class GVMDB
    Inherits GMDB

    Private _DSN As String

    ''' <summary>
    ''' Only the exact strings "ACCESS" and "SQL" are mapped; anything else, including Nothing,
    ''' gives EDBUNDEFINED.
    ''' </summary>
    Public Shared Function EnumDriverType(ByVal DriverType As String) As GBasic.GDeclaration.EDBDriverType
        Select Case DriverType
            Case "ACCESS" : Return GBasic.GDeclaration.EDBDriverType.EDBJet
            Case "SQL" : Return GBasic.GDeclaration.EDBDriverType.EDBSQLServer
            Case Else : Return GBasic.GDeclaration.EDBDriverType.EDBUNDEFINED
        End Select

    End Function

    ''' <summary>
    ''' _DSN is kept only to prefix the lines written by DBWriteLog.
    ''' </summary>
    Public Function Init(ByVal DSN As String) As Boolean
        Me._DSN = DSN
        Return MyBase.InitAndTryOldPasswords(DSN)
    End Function

    Public Function InitDontChangePassword(ByVal DSN As String) As Boolean
        Me._DSN = DSN
        Return MyBase.Init(DSN)
    End Function

    Public Overrides Sub OnTrace(level As GBasicCS.TraceLevel, baseName As String, method As String, executionTime As Double, status As String, query As String)
        MyBase.OnTrace(level, baseName, method, executionTime, status, query)
        ' Only query-level traces are copied to the upgrade log, after the base class has handled
        ' the trace.
        If (level = GBasicCS.TraceLevel.Query) Then
            MainGVersion.WriteLog("[" & baseName & "] " & method & " " & query & vbCrLf & status & vbCrLf)
        End If
    End Sub

    Private Sub DBWriteLog(ByVal msg As String)
        MainGVersion.WriteLog("[" & Me._DSN & "] " & msg)
    End Sub

    ''' <summary>
    ''' A version that cannot be read gives False even when bForceUpdateSQLDatabases is set.
    ''' Otherwise the force flag makes any readable database updatable.
    ''' </summary>
    Public Function IsUpdatable(ByVal version As String) As Boolean
        Dim strCurrentVersionNumber As String = ""
        If Not Me.GetVersionNumber(strCurrentVersionNumber) Then
            Return False
        End If
        Dim result As Boolean = (MainGVersion.CompareVersion(strCurrentVersionNumber, version) < 0) Or MainGVersion.bForceUpdateSQLDatabases
        If MainGVersion.bForceUpdateSQLDatabases Then
            DBWriteLog("IsUpdatable: " & result & " (Force Update)")
        Else
            DBWriteLog("IsUpdatable: " & result)

        End If
        Return result
    End Function
    ''' <summary>
    ''' Ixnorel must hold exactly one row. A failed query, zero or several rows, or a blank value
    ''' all return False with versionNumber left empty.
    ''' </summary>
    Public Function GetVersionNumber(ByRef versionNumber As String) As Boolean
        versionNumber = ""
        Dim strReq = "SELECT VersionNumber FROM Ixnorel"
        Dim rs As GMDBResultSet = Nothing
        Dim count As Integer
        If Not Me.ExecuteQueryWithResult(strReq, rs, count) Then
            DBWriteLog("GetVersion failed")
            Return False
        Else
            If (count = 1) Then
                versionNumber = Trim(CStr(rs.rdoColumns("VersionNumber").Value))
                DBWriteLog("GetVersion: " & versionNumber)
            Else
                DBWriteLog("GetVersion failed (not found) - nbr= " & CStr(count))
            End If
            If rs IsNot Nothing Then rs.Close()
            Return Not String.IsNullOrEmpty(versionNumber)
        End If
    End Function

    Public Function SetVersionNumber(ByRef versionNumber As String) As Boolean

        Dim dtNow As GBasic.GBDate = New GBasic.GBDate
        dtNow.Value = Now()
        ' There is no WHERE clause, so every Ixnorel row gets the new number and the current
        ' time.
        Dim strReq As String = "UPDATE Ixnorel SET VersionNumber='" & Replace(versionNumber, "'", "''") & "', VersionDate=" & dtNow.DateVBtoSQL(Me.BaseType)
        Return Me.ExecuteQuery(strReq)
    End Function

    ''' <summary>
    ''' strValue is pasted in as SQL text, so a string default must carry its own quotes, e.g.
    ''' "'N'". MainField only matters when strValue is given.
    ''' </summary>
    Public Function AddColumn(ByVal strTable As String _
    , ByVal strColumn As String _
    , ByVal strType As String _
    , Optional ByVal strValue As String = Nothing _
    , Optional ByVal MainField As String = Nothing) As Boolean

        If Me.IsSQLServerUnicode Then
            ' 20070613 - Somme de CHAR() pas homogène en simple/double byte
            Dim strTypeUpper As String
            ' On Unicode SQL Server a leading CHAR, VARCHAR or TEXT becomes its N form,
            ' uppercased: "varchar(20)" gives "NVARCHAR(20)". Other types keep their text.
            strTypeUpper = strType.ToUpper
            strTypeUpper = strTypeUpper.Trim
            If strTypeUpper.StartsWith("CHAR") Then
                strType = "N" & strTypeUpper
            ElseIf strTypeUpper.StartsWith("VARCHAR") Then
                strType = "N" & strTypeUpper
            ElseIf strTypeUpper.StartsWith("TEXT") Then
                strType = "N" & strTypeUpper
            End If

        End If

        Dim eDV As EDefaultValue

        ' Nothing equals "" in VB string comparisons, so an omitted strValue means no default.
        If strValue = String.Empty Then
            eDV = EDefaultValue.No
        ElseIf MainField = String.Empty Then
            eDV = EDefaultValue.Yes
        Else
            eDV = EDefaultValue.YesWithDepends
        End If

        Dim strReq As String = "ALTER TABLE " & strTable & " ADD " & strColumn & " " & strType
        ' Only SQL Server gets a DEFAULT clause. With YesWithDepends neither engine gets one.
        If eDV = EDefaultValue.Yes And Me.BaseType = GBasic.GDeclaration.EDBDriverType.EDBSQLServer Then
            strReq &= " DEFAULT " & strValue
        End If

        Dim bOK As Boolean = Me.ExecuteQuery(strReq)

        If Not bOK Then Return False

        If eDV = EDefaultValue.YesWithDepends Then
            ' Only rows whose MainField is not null receive the value. Other rows stay NULL, and
            ' later inserts get no default.
            strReq = "UPDATE " & strTable & " SET " & strColumn & "=" & strValue
            strReq &= " WHERE " & MainField & " IS NOT NULL"
            bOK = Me.ExecuteQuery(strReq)

            If Not bOK Then Return False
        ElseIf eDV = EDefaultValue.Yes And Me.BaseType = GBasic.GDeclaration.EDBDriverType.EDBJet Then
            strReq = "UPDATE " & strTable & " SET " & strColumn & "=" & strValue
            bOK = Me.ExecuteQuery(strReq)
            If Not bOK Then Return False
        End If

        Return True
    End Function

    Public Function DropColumn(ByVal strTable As String _
    , ByVal strColumn As String) As Boolean

        Dim strReq As String = "ALTER TABLE " & strTable & " DROP COLUMN " & strColumn
        Return Me.ExecuteQuery(strReq)
    End Function

    Public Function DropIndex(ByVal strTable As String _
    , ByVal strIndex As String) As Boolean
        Dim strReq As String
        ' Jet takes "DROP INDEX idx ON table"; SQL Server takes "DROP INDEX table.idx".
        If (Me.BaseType = GBasic.GDeclaration.EDBDriverType.EDBJet) Then strReq = String.Format("DROP INDEX {0} ON {1}", strIndex, strTable) _
        Else strReq = String.Format("DROP INDEX {0}.{1}", strTable, strIndex)

        Return Me.ExecuteQuery(strReq)
    End Function

    ''' <summary>
    ''' Jet path: copy the values into colTmpBidon, drop the column, re-add it with the new type,
    ''' copy the values back, then drop the temporary column. A column named colTmpBidon must not
    ''' already exist.
    ''' </summary>
    Public Function ExtendColumn(ByVal strTable As String _
    , ByVal strCol As String _
    , ByVal strType As String) As Boolean
        Dim strReq As String

        'Jet doesn't have a 'Alter Column' sql statement
        '2 Steps: the field will be given a temporary type
        If Me.BaseType = GBasic.GDeclaration.EDBDriverType.EDBJet Then
            'Step 1
            'Create a temporary column (Bidon)
            If Not Me.AddColumn(strTable, "colTmpBidon", strType) Then
                Return False
            End If
            'Square values
            strReq = String.Format("UPDATE {0} set ColTmpBidon = {1}", strTable, strCol)
            If Not Me.ExecuteQuery(strReq) Then
                Return False
            End If
            'Delete the column
            If Not Me.DropColumn(strTable, strCol) Then
                Return False
            End If

            'Recreate it with the new type
            If Not Me.AddColumn(strTable, strCol, strType) Then
                ' From here on, a failure returns False with the old column gone and its values
                ' held only in colTmpBidon.
                Return False
            End If

            'Step 2
            'One scuare values
            strReq = String.Format("UPDATE {0} set  {1} = ColTmpBidon", strTable, strCol)
            If Not Me.ExecuteQuery(strReq) Then
                Return False
            End If

            'Finaly, Delete the column
            Return Me.DropColumn(strTable, "colTmpBidon")

        Else
            '20070522 - NChar
            If Me.IsSQLServerUnicode Then
                'Somme de CHAR() pas homogène en simple/double byte
                Dim strTypeUpper As String
                ' Same N conversion as in AddColumn.
                strTypeUpper = strType.ToUpper
                strTypeUpper = strTypeUpper.Trim
                If strTypeUpper.StartsWith("CHAR") Then
                    strType = "N" & strTypeUpper
                ElseIf strTypeUpper.StartsWith("VARCHAR") Then
                    strType = "N" & strTypeUpper
                ElseIf strTypeUpper.StartsWith("TEXT") Then
                    strType = "N" & strTypeUpper
                End If
            End If
            strReq = String.Format("ALTER TABLE {0} ALTER COLUMN {1} {2}", strTable, strCol, strType)
            Return Me.ExecuteQuery(strReq)
        End If

    End Function

    ''' <summary>
    ''' Samples only one non-null row and returns True when its trimmed length is at most
    ''' LengthBeforeInsert. An empty table, an all-null column or a failed query gives False. A
    ''' value already longer than LengthBeforeInsert counts as done.
    ''' </summary>
    Public Function IsInsertHaveToBeDone(ByVal strTable As String _
    , ByVal strCol As String _
    , ByVal LengthBeforeInsert As Integer) As Boolean

        Dim rs As GMDBResultSet = Nothing
        Dim count As Integer
        'Find the value for the first row
        Dim strReq As String
        Dim strValue As String = ""
        strReq = "SELECT TOP 1 " & strCol & " FROM " & strTable & " WHERE " & strCol & " IS NOT NULL"
        If Me.ExecuteQueryWithResult(strReq, rs, count) Then
            If count = 1 Then
                strValue = Trim(CStr(rs.rdoColumns(strCol).Value))
            End If
        End If
        'release rs
        If rs IsNot Nothing Then rs.Close()

        If strValue <> "" Then
            If strValue.Length > LengthBeforeInsert Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If

    End Function

    Public Function CreateTable(ByVal req As String) As Boolean

        Dim strReqUP As String = req.ToUpper

        Dim position As Integer

        ' 20070613 - Somme de CHAR() pas homogène en simple/double byte

        If Me.BaseType = GBasic.GDeclaration.EDBDriverType.EDBSQLServer Then

            ' " BYTE" becomes " Tinyint": "Qty BYTE" gives "Qty Tinyint", while a column name such
            ' as " ByteCount" stays. Each search starts after the last match, so the loop ends. A
            ' match at index 0 is skipped.
            position = strReqUP.IndexOf(" BYTE")
            While position > 0
                If IsWholeWord(strReqUP, position + 5) Then req = req.Substring(0, position + 1) & "Tinyint" & req.Substring(position + 5)
                strReqUP = req.ToUpper
                position = strReqUP.IndexOf(" BYTE", position + 1)
            End While
            ' Refresh so the Unicode pass searches the rewritten text.
            strReqUP = req.ToUpper

        End If ' 20070613

        If Me.IsSQLServerUnicode Then
            ' Each pass puts N after the space: " VARCHAR(10)" gives " NVARCHAR(10)", while a column
            ' name such as " TextLabel" stays. Each search starts after the last match, which ends
            ' the loop, and " CHAR" cannot match inside " NVARCHAR" later.
            position = strReqUP.IndexOf(" VARCHAR")
            While position > 0
                If IsWholeWord(strReqUP, position + 8) Then req = req.Substring(0, position + 1) & "N" & req.Substring(position + 1)
                strReqUP = req.ToUpper
                position = strReqUP.IndexOf(" VARCHAR", position + 1)
            End While
            'RESET FOR INDEXOF CHAR
            strReqUP = req.ToUpper
            position = strReqUP.IndexOf(" CHAR")
            While position > 0
                If IsWholeWord(strReqUP, position + 5) Then req = req.Substring(0, position + 1) & "N" & req.Substring(position + 1)
                strReqUP = req.ToUpper
                position = strReqUP.IndexOf(" CHAR", position + 1)
            End While
            'RESET FOR INDEXOF TEXT
            strReqUP = req.ToUpper
            position = strReqUP.IndexOf(" TEXT")
            While position > 0
                If IsWholeWord(strReqUP, position + 5) Then req = req.Substring(0, position + 1) & "N" & req.Substring(position + 1)
                strReqUP = req.ToUpper
                position = strReqUP.IndexOf(" TEXT", position + 1)
            End While
        End If

        Return MyBase.ExecuteQuery(req)

    End Function

    ''' <summary>
    ''' True when the word that ends at wordEnd is whole: the next character, if any, is not a
    ''' letter, digit or underscore.
    ''' </summary>
    Private Shared Function IsWholeWord(ByVal text As String, ByVal wordEnd As Integer) As Boolean
        Return wordEnd >= text.Length OrElse Not (Char.IsLetterOrDigit(text(wordEnd)) OrElse text(wordEnd) = "_"c)
    End Function

    ''' <summary>
    ''' Rewrites every row as its first NbCarLeft characters, then strVal, then NbCarRight
    ''' characters from position NbCarLeft + 1. With 3, "X" and 5, "ABCDEFGH" gives "ABCXDEFGH".
    ''' Returns True without any change when IsInsertHaveToBeDone says no.
    ''' </summary>
    Public Function InsertStringInColumn(ByVal strTable As String _
    , ByVal strCol As String _
    , ByVal strVal As String _
    , ByVal NbCarLeft As Short _
    , ByVal NbCarRight As Short _
    , ByVal LengthBeforeInsert As Integer) As Boolean

        'Compute if query will be exec. If concatenation is not possible return true
        If Me.IsInsertHaveToBeDone(strTable, strCol, LengthBeforeInsert) Then
            Dim strReq As String
            If Me.BaseType = GBasic.GDeclaration.EDBDriverType.EDBSQLServer Then
                strReq = " UPDATE " & strTable & " SET " & strCol
                strReq = strReq & "= LEFT(" & strCol & "," & Trim(NbCarLeft.ToString)
                strReq = strReq & ") +'" & Replace(strVal, "'", "''") & "' + SUBSTRING(" & strCol
                strReq = strReq & "," & Trim((NbCarLeft + 1).ToString) & "," & Trim(NbCarRight.ToString) & ")"
            Else
                strReq = " UPDATE " & strTable & " SET " & strCol
                strReq = strReq & "= LEFT(" & strCol & "," & Trim(NbCarLeft.ToString)
                strReq = strReq & ") +'" & Replace(strVal, "'", "''") & "' + MID(" & strCol
                strReq = strReq & "," & Trim((NbCarLeft + 1).ToString) & "," & Trim(NbCarRight.ToString) & ")"
            End If
            Return Me.ExecuteQuery(strReq)
        Else
            Return True
        End If

    End Function

    Public Function GrantSelectGUserOnTable(ByVal TableName As String) As Boolean

        ' On Jet nothing is sent and True is returned.
        If (Me.BaseType = GBasic.GDeclaration.EDBDriverType.EDBSQLServer) Then
            'JIRA GESTION-7182 : Les droits 'ALTER' et 'VIEW DEFINITION' ont été ajoutés en prod
            'Par sécurité si un client a modifié la base (ajout de droit sur des tables...)
            'On va lui clean ses droits
            Dim sqlReq As String = "REVOKE ALL ON " & TableName & " TO GUser"
            ' The REVOKE result is ignored, so a failing REVOKE still lets the GRANT run. Only the
            ' GRANT decides the result.
            Me.ExecuteQuery(sqlReq)


            ' 20090417 - [0066249] Problèmes d'enre d'une acquisition via le DTAEngine
            'GRANT est la classe MSAdox
            'C'est pour ca qu'on ajoute pas les droits via les classes 

            sqlReq = "GRANT SELECT ON " & TableName & " TO GUser"

            ' 20090320 - [0065589] Echec de la session
            If Not Me.ExecuteQuery(sqlReq) Then
                Return False
            End If

        End If

        Return True
    End Function


    Private Enum EDefaultValue
        No
        Yes
        YesWithDepends
    End Enum

End Class
