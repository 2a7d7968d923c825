''' <summary>
''' Filtered, sorted view of one-off orders; the parameterless Friend constructor uses 0=1, matching
''' nothing.
''' </summary>
Public Class vcolObjednavkyJednorazove
    Inherits cz.solrovan.common.ViewBasedCollection(Of clsObjednavkaJednorazova, Integer)

    Friend Sub New()
        MyBase.New("0=1", "Nazev")
    End Sub

    Public Sub New(ByVal RowFilter As String, ByVal Sort As String)
        MyBase.New(RowFilter, Sort)
    End Sub
End Class
