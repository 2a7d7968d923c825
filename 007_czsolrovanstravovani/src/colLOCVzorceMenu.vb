Imports cz.solrovan.common
Imports cz.solrovan.sys
''' <summary>
''' Obsahuje kolekci ciselnika typu LOCVzorceMenu. Načítá ze SharedCollection (s omezenou podmnožinou) této kolekce.
''' </summary>
''' <remarks></remarks>
Public Class colLOCVzorceMenu
    Inherits TableBasedCollection(Of clsLOCVzorecMenu, Int16)

    ''' <summary>
    ''' Created once over the shared table. No default sort is set, unlike the other collections.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As New colLOCVzorceMenu(TableBasedCollection(Of clsLOCVzorecMenu, Int16).SharedDataTable)

    ''' <summary>
    ''' Vrací vzorec daného produktu,ze kterého se generuje menu, pokud existuje. Jinak Nothing.
    ''' </summary>
    ''' <param name="IDProdukt">ID produktu, pro který provádíme hledání vzorce menu.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DejVzorecMenu(ByVal IDProdukt As Int32) As clsLOCVzorecMenu
        ' The database resolves the formula ID. Nothing comes back when a product has no formula,
        ' and the collection is not touched then.
        Dim IDVzorec As Int32? = StravovaniDB.DejVzorecMenu(IDProdukt)
        If Not IDVzorec.HasValue Then Return Nothing
        ' The collection is keyed by Int16, so the Int32 ID is narrowed here.
        Return TableBasedCollection(Of clsLOCVzorecMenu, Int16).GetItem(IDVzorec)
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
