''' <summary>
''' Holds one-off orders on top of TableBasedCollection, keyed by Integer. A shared instance wraps
''' the shared data table, whose default view is sorted by ID. The Dej... factory methods wrap each
''' DataTable returned by a StravovaniDB query in a new collection. The view methods keep one
''' filtered vcolObjednavkyJednorazove per overload in shared fields and rebuild it when the
''' catalogue ID changes. Creating an order also goes through StravovaniDB, and the new item is then
''' fetched by the key it returns.
''' </summary>
Public Class colObjednavkyJednorazove
    Inherits cz.solrovan.common.TableBasedCollection(Of clsObjednavkaJednorazova, Integer)

    Public Shared Function VytvorObjednavkuJednorazovu(ByVal pKatalogObjednavek As clsKatalogObjednavek, ByVal pKlient As sys.clsKlient, ByVal pKarta As sys.clsKarta, ByVal pObjednavka As sys.clsObjednavka) As clsObjednavkaJednorazova
        ' StravovaniDB creates the order and returns its key. GetItem then resolves that key to
        ' the item.
        Return GetItem(StravovaniDB.VytvorObjednavkuJednorazovu(pKatalogObjednavek, pKlient, pKarta, pObjednavka))
    End Function
    Private Shared ReadOnly mMyCollection As New colObjednavkyJednorazove(SharedDataTable)
    Shared Sub New()
        ' Runs once before the first use of the shared members and sorts the shared table's
        ' default view by ID.
        SharedDataTable.DefaultView.Sort = "ID"
    End Sub
    Public Shared Function DejObjednavkyKatalogu(ByVal pKatalog As clsKatalogObjednavek) As colObjednavkyJednorazove
        ' Every call runs a new query and wraps its rows in a new collection, separate from the
        ' shared table.
        Dim DT As DataTable = StravovaniDB.DejObjednavkyJednorazove(pKatalog)
        Return New colObjednavkyJednorazove(DT)
    End Function

    Public Shared Function DejObjednavkyKatalogu(ByVal pKatalog As clsLOCKatalogObjednavky) As colObjednavkyJednorazove
        Dim DT As DataTable = StravovaniDB.DejObjednavkyJednorazove(pKatalog)
        Return New colObjednavkyJednorazove(DT)
    End Function
    Public Shared Function DejObjednavkyKataloguOdebrane(ByVal pKatalog As clsLOCKatalogObjednavky) As colObjednavkyJednorazove
        Dim DT As DataTable = StravovaniDB.DejObjednavkyJednorazoveOdebrane(pKatalog)
        Return New colObjednavkyJednorazove(DT)
    End Function

    Private Shared DejViewObjednavkyKataloguView As vcolObjednavkyJednorazove
    Private Shared DejViewObjednavkyKataloguID As Integer
    ''' <summary>
    ''' The view is kept in a shared field and built again when another catalogue is passed.
    ''' </summary>
    Public Shared Function DejViewObjednavkyKatalogu(ByVal pKatalog As clsLOCKatalogObjednavky) As vcolObjednavkyJednorazove
        ' Only the last catalogue's view is kept. Catalogues 5, 7, 5 in turn build three views,
        ' while 5 followed by 5 returns the same object. pKatalog.ID is read before anything else,
        ' so pKatalog must be set.
        If DejViewObjednavkyKataloguView Is Nothing OrElse DejViewObjednavkyKataloguID <> pKatalog.ID Then
            DejViewObjednavkyKataloguID = pKatalog.ID
            DejViewObjednavkyKataloguView = New vcolObjednavkyJednorazove("Zruseno IS NULL AND IDKatalogObjednavek=" & common.clsSQLDatabase.NotNull(pKatalog.ID), "Objednano")
            ' Runs DejObjednavkyKatalogu for the same catalogue on a logged background thread. The
            ' view is returned without waiting, and the loaded collection is held only in Dummy.
            common.clsLogError.RunAsLoggedBackgroundThread(Sub()
                                                               Dim Dummy = DejObjednavkyKatalogu(pKatalog)
                                                           End Sub)
        End If
        Return DejViewObjednavkyKataloguView
    End Function
    Private Shared DejViewObjednavkyKataloguOdebraneView As vcolObjednavkyJednorazove
    Private Shared DejViewObjednavkyKataloguOdebraneID As Integer
    Public Shared Function DejViewObjednavkyKataloguOdebrane(ByVal pKatalog As clsLOCKatalogObjednavky) As vcolObjednavkyJednorazove
        If DejViewObjednavkyKataloguOdebraneView Is Nothing OrElse DejViewObjednavkyKataloguOdebraneID <> pKatalog.ID Then
            DejViewObjednavkyKataloguOdebraneID = pKatalog.ID
            ' Adds Odebrano IS NOT NULL, so only picked-up orders appear. The item's initial load
            ' query leaves these rows out.
            DejViewObjednavkyKataloguOdebraneView = New vcolObjednavkyJednorazove("Zruseno IS NULL AND Odebrano IS NOT NULL AND IDKatalogObjednavek=" & common.clsSQLDatabase.NotNull(pKatalog.ID), "Objednano")
            common.clsLogError.RunAsLoggedBackgroundThread(Sub()
                                                               Dim Dummy = DejObjednavkyKataloguOdebrane(pKatalog)
                                                           End Sub)
        End If
        Return DejViewObjednavkyKataloguOdebraneView
    End Function

    Public Shared Function DejObjednavkyKlientaNaDen(ByVal pKlient As sys.clsKlient, ByVal pDen As Date) As colObjednavkyJednorazove
        Dim DT As DataTable = StravovaniDB.DejObjednavkyJednorazoveKlientaNaDen(pKlient, pDen)
        Return New colObjednavkyJednorazove(DT)
    End Function
    Private Shared VsechnyObjednavkyView As vcolObjednavkyJednorazove
    Private Shared VsechnyObjednavkyKatalogID As Integer
    Public Shared Function DejViewObjednavkyKatalogu(ByVal pKatalog As clsKatalogObjednavek) As vcolObjednavkyJednorazove
        ' In a single-line If, the statement after the colon also belongs to Then, so the ID and
        ' the view are replaced together. These cache fields are separate from the
        ' clsLOCKatalogObjednavky overload, and no background load starts here.
        If VsechnyObjednavkyView Is Nothing OrElse VsechnyObjednavkyKatalogID <> pKatalog.ID Then VsechnyObjednavkyKatalogID = pKatalog.ID : VsechnyObjednavkyView = New vcolObjednavkyJednorazove("Zruseno IS NULL AND IDKatalogObjednavek=" & common.clsSQLDatabase.NotNull(pKatalog.ID), "Objednano")
        Return VsechnyObjednavkyView
    End Function

    Public Shared Function JsouObjednavkyNaDnesNaProvozu(ByVal Provoz As sys.clsProvoz) As Boolean
        Return StravovaniDB.JsouObjednavkyDnesObjednavkyNaProvozu(Provoz)
    End Function

    ''' <summary>
    ''' Wraps the given DataTable; the factory methods pass their query results here.
    ''' </summary>
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
