' A filtered, sorted view over clsStromProduktu rows keyed by Integer.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class vcolStromProduktu
    Inherits ViewBasedCollection(Of clsStromProduktu, Integer)

    Friend Sub New()
        MyBase.New("0=1", "Nazev")
    End Sub

    Public Sub New(RowFilter As String, Sort As String)
        MyBase.New(RowFilter, Sort)
    End Sub

    Public Function ToTable() As DataTable
        Return mView.ToTable
    End Function

    Public Function IDs() As String
        ' Joins the IDs in view order, e.g. "3,7"; an empty view gives an empty string.
        Return String.Join(",", Me.Select(Function(f) f.ID.ToString))
    End Function

End Class
