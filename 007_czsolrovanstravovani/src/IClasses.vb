Imports System.Collections.ObjectModel

''' <summary>
''' Tridy, ktera implementuje toto rozhrani je moxno zavesit do Treeview
''' </summary>
Public Interface IStromProduktuAProdukt

    ''' <summary>
    ''' Each of these interfaces declares its own NazevProTVControll. A class that implements
    ''' several of them can map one property to each of them in its Implements clause.
    ''' </summary>
    ReadOnly Property NazevProTVControll() As String

End Interface

''' <summary>
''' tridy, ktera implemtnuje toto rozhrani je mozne pridat vlastnosti ProduktyTypuMenu, a pak je pouzit pro vytvoreni stromu Menu
''' </summary>
Public Interface IStromTypuMenu

    ReadOnly Property NazevProTVControll() As String

    ''' <summary>
    ''' divincka produkty, ktere jsou zaradeny do menu
    ''' </summary>
    Property ProduktyTypuMenu() As ObservableCollection(Of clsProdukt)

End Interface

''' <summary>
''' trida, ktera implementuje toto rozhrani, muze byt zobrazena v jidelnicku
''' </summary>
Public Interface ITypZalozkyTSJidelnicek
    ReadOnly Property NazevProTVControll() As String
End Interface

''' <summary>
''' trida, ktera implementuje toto rozhrani, muze byt zobrazena v jidelnicku
''' </summary>
Public Interface IProduktStravenka

    Property Barva() As Integer
    ReadOnly Property NazevProTS() As String
    Property JePovolen() As Boolean
    Property JeZobrazovano() As Boolean

End Interface
