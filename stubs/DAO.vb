' Stand-in for the DAO COM library (Data Access Objects): a recordset read from an .mdb file.
' There is no COM here; GBasic.GMDBDAO fills it with the rows of a query.
Imports System.Data

Namespace DAO

    Public Class Field
        Public Property Value As Object
    End Class

    Public Class Recordset
        Private ReadOnly _table As DataTable
        Private _row As Integer

        Public Sub New(ByVal table As DataTable)
            _table = table
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return _table Is Nothing OrElse _row >= _table.Rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            _row += 1
        End Sub

        Public Sub Close()
            _row = Integer.MaxValue
        End Sub

        ''' <summary>The named column of the current row; a column name is found whatever its case.</summary>
        Public ReadOnly Property Fields(ByVal name As String) As Field
            Get
                Return New Field With {.Value = _table.Rows(_row)(name)}
            End Get
        End Property
    End Class

End Namespace
