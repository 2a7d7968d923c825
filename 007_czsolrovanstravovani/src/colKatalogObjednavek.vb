Imports cz.solrovan.sys

Public Class colKatalogObjednavek
    Inherits cz.solrovan.common.TableBasedCollection(Of clsKatalogObjednavek, Integer)

    Private Shared ReadOnly mMyCollection As New colKatalogObjednavek(SharedDataTable)

    ''' <summary>
    ''' Keeps the shared default view sorted by ID for every user of the shared table.
    ''' </summary>
    Shared Sub New()
        SharedDataTable.DefaultView.Sort = "ID"
    End Sub

    ''' <summary>
    ''' Vrátí kolekci položek katalogu objednávek (všechny co jsou povolené výdejní doby, provozy atd. )
    ''' </summary>
    Public Shared Function DejKatalogObjednavekKJidelnicku(pProvoz As clsProvoz, pDobyVydeje As clsDobaVydeje, pDen As Date) As colKatalogObjednavek
        Dim DT As System.Data.DataTable = StravovaniDB.DejKatalogObjednavekKAktualnimuJidelnicku(pProvoz, pDobyVydeje, pDen)
        ' A null table from the database layer gives Nothing here, not an empty collection.
        If DT Is Nothing Then Return Nothing
        ' The rows are merged into the shared table before wrapping, so items reached through the
        ' shared collection match this result.
        UpdateSharedTable(DT)
        Return New colKatalogObjednavek(DT)
    End Function

    Public Shared Function ExistujeKatalogObjednavekKVybranemuJidelnicku(Jidelnicek As clsJidelnicek) As Boolean
        Return cz.solrovan.stravovani.StravovaniDB.ExistujeKatalogObjednavekKJidelnicku(Jidelnicek)
    End Function

    Public Shared Function HromadneUlozeniKataloguObjednavekZJidelnicku(pTabulkaJidelnickyID As String) As colKatalogObjednavek
        Dim DT As System.Data.DataTable = StravovaniDB.UlozJidelnickyDoKatalogu(pTabulkaJidelnickyID)
        ' Unlike loading for a menu, this result is not merged into the shared table.
        If DT Is Nothing Then Return Nothing
        Return New colKatalogObjednavek(DT)
    End Function

    Public Shared Function DejKatalogObjednavekKDatuAProvozu(pProvoz As clsProvoz, pDen As Date) As colKatalogObjednavek
        Dim DT As System.Data.DataTable = StravovaniDB.DejKatalogObjednavekKDatuAProvozu(pProvoz, pDen)
        Return New colKatalogObjednavek(DT)
    End Function

    ''' <summary>
    ''' Vrátí kolekci provozů, které mají záznam v katalogu objednávek v zadaný den, daný parametrem pDen.
    ''' </summary>
    ''' <param name="pDen">Den kdy se má hledat záznam v katalogu objednávek.</param>
    ''' <returns>Kolekci provozů s záznamem v katalogu objednávek.</returns>
    Public Shared Function DejProvozyKataloguNaDen(pDen As Date) As colProvozy
        Dim DT As System.Data.DataTable = StravovaniDB.DejProvozyKataloguNaDen(pDen)
        Return New colProvozy(DT)
    End Function

    Public Shared Function JeKatalogObjednavekVTydnuADal(pDen As Date) As Boolean
        ' Moves back to Monday of the same week, with Sunday counted as day 7. Example: a
        ' Wednesday (3) goes back 2 days, and a Sunday goes back 6 days.
        Dim Den As Date = pDen.AddDays((CInt(IIf(pDen.DayOfWeek = DayOfWeek.Sunday, 7, pDen.DayOfWeek)) - 1) * -1)
        Return cz.solrovan.stravovani.StravovaniDB.JeKatalogObjednavekVTydnuaDal(Den)
    End Function

    ''' <summary>
    ''' Vrátí kolekci dob výdeje, které mají objednávky v danou dobu, pro daný provoz
    ''' </summary>
    ''' <param name="pDatum">Datum, pro které se má vrátit kolekce dob výdeje.</param>
    Public Shared Function DejDobyVydejeKataloguObjednavekKDatuAProvozu(pProvoz As clsProvoz, pDatum As Date) As colDobyVydeje
        Dim DT As System.Data.DataTable = StravovaniDB.DejDobyVydejeKataloguObjednavekKDatuAProvozu(pProvoz, pDatum)
        Return New colDobyVydeje(DT)
    End Function

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub

End Class

Public Class vcolKatalogObjednavek
    Inherits cz.solrovan.common.ViewBasedCollection(Of clsKatalogObjednavek, Integer)

    Public Sub New(ByVal RowFilter As String, ByVal Sort As String)
        MyBase.New(RowFilter, Sort)
    End Sub

    Friend Sub RaiseCollectionChanged(e As Specialized.NotifyCollectionChangedEventArgs)
        OnCollectionChanged(e)
    End Sub

End Class
