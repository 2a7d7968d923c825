''' <summary>
''' Table collection of service billings, reached either through a service's own view looked up by
''' service ID or as a fresh collection filtered to that service's uncancelled rows.
''' </summary>
Public Class colVyuctovaniSluzeb
    Inherits cz.solrovan.common.TableBasedCollection(Of clsVyuctovaniSluzby, Integer)

    Friend Sub New(Where As String)
        MyBase.New(Where)
    End Sub

    Public Shared Function VyuctovaniSluzby(IDSluzby As Integer) As vcolVyuctovaniSluzeb
        ' An ID of 0, which is what Nothing means for an Integer, is rejected before the
        ' lookup.
        If IDSluzby = Nothing Then Throw New ArgumentOutOfRangeException("IDSluzby")
        Return cz.solrovan.common.TableBasedCollection(Of clsSluzba, Integer).GetItem(IDSluzby).VyuctovaniSluzeb
    End Function

    Public Shared Function NactiVyuctovaniSluzby(Sluzba As clsSluzba)
        ' Each call builds a new collection from its own filter instead of returning the service's
        ' shared view.
        Return New colVyuctovaniSluzeb("Zruseno IS NULL AND IDSluzby=" & cz.solrovan.common.clsSQLDatabase.NotNull(Sluzba.ID))
    End Function

    Public Sub New(DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class
