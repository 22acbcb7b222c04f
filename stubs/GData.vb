' Stand-in for the maker's GData library: the info lists.
Imports GBasic

Namespace GData

    Public Class GInfoListItem
    End Class

    Public Class GD
        Public Function FindInfoListItem(ByVal company As GBString, ByVal list As GBString, ByVal value As GBString, ByVal item As GInfoListItem) As Boolean
            Throw New NotImplementedException("GData.GD: issue 6")
        End Function
    End Class

    Public Class GDGlobal
        Public ReadOnly Property GD As New GD
    End Class

End Namespace
