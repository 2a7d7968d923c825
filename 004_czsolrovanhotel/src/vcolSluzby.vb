Imports cz.solrovan.common

Public Class vcolSluzby
    Inherits ViewBasedCollection(Of clsSluzba, Integer)

    ''' <summary>
    ''' The stay's services that are not cancelled, loaded from the database first.
    ''' </summary>
    Friend Sub New(ByVal Ubytovani As clsUbytovani)
        MyBase.New("IDUbytovani=" & clsSQLDatabase.NotNullFiltr(Ubytovani.ID) & " AND Zruseno IS NULL", "Zacatek")
        colSluzby.UpdateSharedTable("IDUbytovani=" & clsSQLDatabase.NotNull(Ubytovani.ID))
    End Sub

    ''' <summary>
    ''' The stay's services that are not cancelled and start on Od or later.
    ''' </summary>
    Friend Sub New(ByVal Ubytovani As clsUbytovani, ByVal Od As Date)
        MyBase.New("IDUbytovani=" & clsSQLDatabase.NotNullFiltr(Ubytovani.ID) & " AND Zruseno IS NULL AND Zacatek>=" & clsSQLDatabase.NotNullFiltr(Od), "Zacatek")
        colSluzby.UpdateSharedTable("IDUbytovani=" & clsSQLDatabase.NotNull(Ubytovani.ID))
    End Sub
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
