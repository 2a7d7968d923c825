Imports cz.solrovan.common
''' <summary>
''' Obsahuje kolekci ciselnika typu LOCTypyMenu. Data načítána na základě pokynů dodaných pro DT (viz metoda GetLoadParams()).
''' </summary>
''' <remarks></remarks>
Public Class colLOCTypyMenu
    Inherits TableBasedCollection(Of clsLOCTypMenu, Int16)

    Private Shared ReadOnly mMyCollection As colLOCTypyMenu

    ''' <summary>
    ''' A single instance over the shared table. The default view is sorted by Poradi, and rows with
    ''' a null Poradi come first in ascending order.
    ''' </summary>
    Shared Sub New()
        mMyCollection = New colLOCTypyMenu(TableBasedCollection(Of clsLOCTypMenu, Int16).SharedDataTable)

        'Výchozí řazení
        TableBasedCollection(Of clsLOCTypMenu, Int16).SharedDataTable.DefaultView.Sort = "Poradi"
    End Sub

    ''' <summary>
    ''' Vrací kolekci typů menu.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DejVsechnyTypyMenu() As colLOCTypyMenu
        ' Always the same instance, created in the shared constructor.
        Return mMyCollection
    End Function

    ''' <summary>
    ''' Unlike the shared instance, this one is not given the shared DataTable.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
