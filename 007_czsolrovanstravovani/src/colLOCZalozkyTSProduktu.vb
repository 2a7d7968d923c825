' Provides the collection of TS product tabs. One shared instance wraps the shared table, sorted
' by ID. Each of the two factory methods builds a new, separate collection from a DataTable that
' StravovaniDB returns for today's date and a given serving time.
Imports cz.solrovan.common

Public Class colLOCZalozkyTSProduktu
    Inherits TableBasedCollection(Of clsLOCZalozkaTSProduktu, Integer)

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)

    End Sub
    Private Shared ReadOnly mMyCollection As New colLOCZalozkyTSProduktu(TableBasedCollection(Of clsLOCZalozkaTSProduktu, Integer).SharedDataTable)
    Shared Sub New()
        TableBasedCollection(Of clsLOCZalozkaTSProduktu, Integer).SharedDataTable.DefaultView.Sort = "ID"
    End Sub

    Public Shared Function DejVsechnyZalozkyTSProduktu() As colLOCZalozkyTSProduktu
        Return mMyCollection
    End Function

    ''' <summary>
    ''' The date is always Date.Today, and each call builds a new collection that is not the shared
    ''' instance.
    ''' </summary>
    Public Shared Function DejZalozkyTSProduktuJidelnicku(ByVal DobaVydeje As clsLOCDobaVydeje, Optional ByVal JeZobrazovano As Boolean = False) As colLOCZalozkyTSProduktu
        Dim DT As DataTable = StravovaniDB.DejZalozkyTSProduktuJidelnickuLOC(Date.Today, DobaVydeje, JeZobrazovano)
        Return New colLOCZalozkyTSProduktu(DT)
    End Function

    ''' <summary>
    ''' Same as above but limited to one product, with rows from the grouped query StravovaniDB
    ''' provides for that product.
    ''' </summary>
    Public Shared Function DejZalozkyTSProduktuProSlozen(ByVal DobaVydeje As clsLOCDobaVydeje, ByVal Produkt As clsLOCProdukt, Optional ByVal JeZobrazovano As Boolean = False) As colLOCZalozkyTSProduktu
        Dim DT As DataTable = StravovaniDB.DejSkupinuZalozkyTSProduktuNeslozeneProProdukt(Produkt, Date.Today, DobaVydeje, JeZobrazovano)
        Return New colLOCZalozkyTSProduktu(DT)
    End Function
End Class
