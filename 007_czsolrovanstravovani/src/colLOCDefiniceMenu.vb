Imports cz.solrovan.common

''' <summary>
''' Kolekce definic menu
''' </summary>
Public Class colLOCDefiniceMenu
    Inherits TableBasedCollection(Of clsLOCDefiniceMenu, Int32)

    ''' <summary>
    ''' One shared instance over the shared table. Every caller of DejVsechnyDefiniceMenu gets this
    ''' same object.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As New colLOCDefiniceMenu(TableBasedCollection(Of clsLOCDefiniceMenu, Int32).SharedDataTable)

    Shared Sub New()
        ' Orders the default view of the shared table by ID.
        TableBasedCollection(Of clsLOCDefiniceMenu, Int32).SharedDataTable.DefaultView.Sort = "ID"
    End Sub

    Public Shared Function DejVsechnyDefiniceMenu() As colLOCDefiniceMenu
        Return mMyCollection
    End Function

    ''' <summary>
    ''' Vrátí kolekci menu pro daný produkt ve zvolené době výdeje(alespoň jedno pokud tam existují, obsahuje solitéry pokud existují pro daný produkt)
    ''' </summary>
    Public Shared Function DejMenuProduktuVJidelnicku(ByVal DobaVydeje As clsLOCDobaVydeje, ByVal Produkt As clsLOCProdukt) As colLOCDefiniceMenu
        ' Always uses the local date of today. The result is a new collection, separate from the
        ' shared one.
        Dim DT As DataTable = StravovaniDB.DejMenuProduktuVJidelnickuLOC(DateTime.Today, DobaVydeje, Produkt)
        Return New colLOCDefiniceMenu(DT)
    End Function


    ''' <summary>
    ''' konstruktor s datovou tabulkou
    ''' </summary>
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
