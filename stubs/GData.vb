' Stand-in for the maker's GData library: the info lists, kept in the table InfoListItem of the
' database behind the DSN GData. DsnDB, the parameter queries on a DSN's database, serves the GDta
' and GGCLient stand-ins too.
Imports System.Data
Imports GBasic

Namespace GData

    Public Class GInfoListItem
    End Class

    Public Class GD
        ''' <summary>True when value is an item of the company's list.</summary>
        Public Function FindInfoListItem(ByVal company As GBString, ByVal list As GBString, ByVal value As GBString, ByVal item As GInfoListItem) As Boolean
            Dim t As DataTable = DsnDB.Rows("GData", "SELECT ItemCode FROM InfoListItem WHERE CompanyCode=@p0 AND ListCode=@p1 AND ItemCode=@p2", company.Value, list.Value, value.Value)
            Return t IsNot Nothing AndAlso t.Rows.Count > 0
        End Function
    End Class

    Public Class GDGlobal
        Public ReadOnly Property GD As New GD
    End Class

    ''' <summary>A database opened through its DSN for one statement, its values passed as parameters @p0, @p1, ...</summary>
    Friend Class DsnDB
        Inherits GMDB

        ''' <summary>The rows of a query, or Nothing when the database or the query fails.</summary>
        Public Shared Function Rows(ByVal dsn As String, ByVal sql As String, ParamArray values As Object()) As DataTable
            Using db As New DsnDB
                Dim t As New DataTable
                If db.Init(dsn) AndAlso db.Run("Rows", sql, t, values) Then Return t
                Return Nothing
            End Using
        End Function

        ''' <summary>The number of rows a statement changed, or -1 when the database or the statement fails.</summary>
        Public Shared Function Execute(ByVal dsn As String, ByVal sql As String, ParamArray values As Object()) As Integer
            Using db As New DsnDB
                Dim t As New DataTable
                If db.Init(dsn) AndAlso db.Run("Execute", sql, Nothing, values) AndAlso db.Run("Execute", "SELECT changes()", t) Then Return CInt(t.Rows(0)(0))
                Return -1
            End Using
        End Function
    End Class

End Namespace
