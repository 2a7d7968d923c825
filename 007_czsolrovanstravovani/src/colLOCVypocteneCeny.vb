Imports cz.solrovan.common
Imports cz.solrovan.sys
''' <summary>
''' Obsahuje kolekci položek vypočtených cen produktů pro objednávky stravování. Data načítána na základě pokynů dodaných pro DT (viz metoda GetLoadParams()).
''' </summary>
''' <remarks></remarks>
Public Class colLOCVypocteneCeny
    Inherits TableBasedCollection(Of clsLOCVypoctenaCena, Integer)

    ''' <summary>
    ''' A single instance over the shared table, sorted by ID in the default view.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As colLOCVypocteneCeny

    Shared Sub New()
        mMyCollection = New colLOCVypocteneCeny(TableBasedCollection(Of clsLOCVypoctenaCena, Integer).SharedDataTable)

        'Výchozí řazení
        TableBasedCollection(Of clsLOCVypoctenaCena, Integer).SharedDataTable.DefaultView.Sort = "ID"
    End Sub

    ''' <summary>
    ''' Vrací kolekci všech vypočtených cen
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DejVypocteneCeny() As colLOCVypocteneCeny
        Return mMyCollection
    End Function

    ''' <summary>
    ''' Vrací požadovanou položku z kolekce vypočtených cen.
    ''' </summary>
    ''' <param name="Produkt"></param>
    ''' <param name="Objednavka"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DejVypoctenuCenu(ByVal Produkt As clsLOCProdukt, ByVal Objednavka As clsLOCObjednavkaStravovani) As clsLOCVypoctenaCena
        ' The database chooses the matching row ID. The object itself comes from the shared
        ' collection, which is keyed by Integer.
        Dim ID = StravovaniDB.DejVypoctenuCenuProduktu(Objednavka, Produkt)
        Dim VypocitanaCena As clsLOCVypoctenaCena = TableBasedCollection(Of clsLOCVypoctenaCena, Integer).GetItem(ID)
        Return VypocitanaCena
    End Function

    ''' <summary>
    ''' Vrací požadovanou položku z kolekce vypočtených cen,
    ''' </summary>
    ''' <param name="Produkt"></param>
    ''' <param name="IDCenik"></param>
    ''' <param name="TypObjednavkyStravovani"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DejVypoctenuCenu(ByVal Produkt As clsLOCProdukt, ByVal IDCenik As Integer, ByVal TypObjednavkyStravovani As clsLOCTypObjednavkyStravovani) As clsLOCVypoctenaCena
        ' Same lookup, but with an explicit price list ID and order type instead of an order.
        Dim ID = StravovaniDB.DejVypoctenuCenuProduktu(IDCenik, Produkt, TypObjednavkyStravovani)
        Dim VypocitanaCena As clsLOCVypoctenaCena = TableBasedCollection(Of clsLOCVypoctenaCena, Integer).GetItem(ID)
        Return VypocitanaCena
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
