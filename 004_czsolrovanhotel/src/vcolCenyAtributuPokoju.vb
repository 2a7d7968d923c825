' View of active attribute prices sorted by Zacatek, either for one attribute type and person type
' or, through the Friend constructor, matching no row.
Imports cz.solrovan.common

Public Class vcolCenyAtributuPokoju
    Inherits ViewBasedCollection(Of clsCenaAtributuPokoje, Integer)

    Public Sub New(ByVal IDTypyAtributu As Integer, IDTypyOsob As Integer)
        MyBase.New("IDTypyAtributu=" & IDTypyAtributu & " AND IDTypyOsob=" & IDTypyOsob & " AND Zruseno IS NULL", "Zacatek")
    End Sub

    Friend Sub New()
        MyBase.New("0=1", "Zacatek")
    End Sub
End Class
