' Provides filtered views of service types, all sorted by Nazev through the Friend constructor.
' Each shared function keeps its view in a Static local, so repeated calls return the same
' instance instead of building a new one.
Option Strict On

Public Class vcolTypyUbytovacichSluzeb
    Inherits cz.solrovan.common.ViewBasedCollection(Of clsTypUbytovaciSluzby, Short)


    Public Shared Function VratnicoveSluzby() As vcolTypyUbytovacichSluzeb
        Static col As New vcolTypyUbytovacichSluzeb("ZadavatNaVratnicich=1 AND Zruseno IS NULL")
        Return col
    End Function


    Public Shared Function VratnicoveSluzbyProUbytovacihoPruvodce() As vcolTypyUbytovacichSluzeb
        Static col As New vcolTypyUbytovacichSluzeb("RucneCenu=0 AND ZadavatNaVratnicich=1 AND Jednorazova=0 AND ZobrazovatVUbytPruvodci=1 AND Zruseno IS NULL")
        Return col
    End Function
    Public Shared Function TypySluzebProUbytovacihoPruvodce() As vcolTypyUbytovacichSluzeb
        Static col As New vcolTypyUbytovacichSluzeb("RucneCenu=0 AND Jednorazova=0 AND ZobrazovatVUbytPruvodci=1 AND Zruseno IS NULL")
        Return col
    End Function

    Public Shared Function PrazdnyPohled() As vcolTypyUbytovacichSluzeb
        Static col As vcolTypyUbytovacichSluzeb
        ' The filter 1=0 matches no row, which gives an empty view.
        If col Is Nothing Then col = New vcolTypyUbytovacichSluzeb("1=0")
        Return col
    End Function

    Friend Sub New(ByVal Where As String)
        MyBase.New(Where, "Nazev")
    End Sub

End Class
