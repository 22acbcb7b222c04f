' Stand-in for the maker's GBasic library: the value wrappers and the SQL literals they build.
' The engine behind every database here is SQLite, so each literal is one SQLite reads back to the
' same value, whatever the driver type: strings quoted, booleans 1/0, dates 'yyyy-MM-dd HH:mm:ss'.
Imports System.Globalization

Namespace GBasic

    Public Class GBString
        Public Property Value As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal value As String)
            Me.Value = value
        End Sub

        Public Shared Function VBtoSQL(ByVal value As String) As String
            If value Is Nothing Then Return "NULL"
            Return "'" & value.Replace("'", "''") & "'"
        End Function

        Public Function VBtoSQL() As String
            Return VBtoSQL(Value)
        End Function

        ''' <summary>The comparison that follows a column name: ='x', or IS NULL for no value.</summary>
        Public Shared Function VBtoSQLEgal(ByVal value As String) As String
            If value Is Nothing Then Return " IS NULL"
            Return "=" & VBtoSQL(value)
        End Function

        Public Function VBtoSQLEgal() As String
            Return VBtoSQLEgal(Value)
        End Function

        Public Sub SQLToVB(ByVal dbValue As Object)
            Value = If(dbValue Is Nothing OrElse IsDBNull(dbValue), Nothing, ConvertFromSQL(dbValue))
        End Sub

        Public Shared Function ConvertFromSQL(ByVal dbValue As Object) As String
            If dbValue Is Nothing OrElse IsDBNull(dbValue) Then Return ""
            Return CStr(dbValue).TrimEnd(" "c)
        End Function

        Public Shared Function ReconvertToSQL(ByVal dbValue As Object) As String
            If dbValue Is Nothing OrElse IsDBNull(dbValue) Then Return "NULL"
            Return VBtoSQL(CStr(dbValue))
        End Function

        Public Overrides Function ToString() As String
            Return Value
        End Function
    End Class

    Public Class GBBoolean
        Public Property Value As Boolean

        Public Sub New()
        End Sub

        Public Sub New(ByVal value As Boolean)
            Me.Value = value
        End Sub

        Public Function VBtoSQL(ByVal type As GDeclaration.EDBDriverType) As String
            Return If(Value, "1", "0")
        End Function

        Public Sub SQLToVB(ByVal dbValue As Object)
            Value = Not (dbValue Is Nothing OrElse IsDBNull(dbValue)) AndAlso CBool(dbValue)
        End Sub
    End Class

    Public Class GBDate
        Public Property Value As Date
        Public Property IsNull As Boolean

        Public Sub New()
        End Sub

        Public Sub New(ByVal value As Date)
            Me.Value = value
        End Sub

        Public Sub SetDateNull()
            IsNull = True
            Value = Nothing
        End Sub

        Public Sub SQLToVB(ByVal dbValue As Object)
            IsNull = dbValue Is Nothing OrElse IsDBNull(dbValue)
            Value = If(IsNull, Nothing, CDate(dbValue))
        End Sub

        Public Function DateVBtoSQL(ByVal type As GDeclaration.EDBDriverType) As String
            If IsNull Then Return "NULL"
            Return "'" & Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & " 00:00:00'"
        End Function

        Public Function DateTimeVBtoSQL(ByVal type As GDeclaration.EDBDriverType) As String
            If IsNull Then Return "NULL"
            Return "'" & Value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End Function
    End Class

    Public Class GBDouble
        Public Property Value As Double

        Public Sub New()
        End Sub

        Public Sub New(ByVal value As Double)
            Me.Value = value
        End Sub

        Public Sub SQLToVB(ByVal dbValue As Object)
            Value = If(dbValue Is Nothing OrElse IsDBNull(dbValue), 0, CDbl(dbValue))
        End Sub

        Public Function VBtoSQL() As String
            Return Value.ToString("R", CultureInfo.InvariantCulture)
        End Function
    End Class

    Public NotInheritable Class GSQLConverter
        ''' <summary>The SQL type of a one-byte number for the driver, with the space its callers append to.</summary>
        Public Shared Function GVByte(ByVal type As GDeclaration.EDBDriverType) As String
            Return If(type = GDeclaration.EDBDriverType.EDBSQLServer, "tinyint ", "byte ")
        End Function
    End Class

End Namespace
