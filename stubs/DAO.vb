' Stand-in for the DAO COM library (Data Access Objects): a recordset read from an .mdb file.
' There is no COM here; GBasic.GMDBDAO fills it with the rows of a query.
Imports System.Data

Namespace DAO

    Public Class Field
        Public Property Value As Object
    End Class

    ''' <summary>The rows of a query, as GBasic's result set walks them, read through Fields.</summary>
    Public Class Recordset
        Inherits GBasic.GMDBResultSet

        Public Sub New(ByVal table As DataTable)
            MyBase.New(table)
        End Sub

        ''' <summary>The named column of the current row; a column name is found whatever its case.</summary>
        Public ReadOnly Property Fields(ByVal name As String) As Field
            Get
                Return New Field With {.Value = rdoColumns(name).Value}
            End Get
        End Property
    End Class

End Namespace
