Imports cz.solrovan.common

Public Class vcolSluzby
    Inherits ViewBasedCollection(Of clsSluzba, Integer)
    ''' <summary>
    ''' Exposes the protected collection-change notification within the assembly.
    ''' </summary>
    Friend Shadows Sub RaiseCollectionChanged(ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        MyBase.OnCollectionChanged(e)
    End Sub

    Public Function JeNekteraSluzbaVyuctovana() As Boolean
        ' An empty view has nothing billed.
        If Count = 0 Then Return False

        Return Me.Any(Function(f) f.JeVyuctovana)
    End Function

End Class
