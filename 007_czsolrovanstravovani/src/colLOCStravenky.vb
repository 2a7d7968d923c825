Imports cz.solrovan.common


''' <summary>
''' Obsahuje kolekci ciselnika typu LOCStravenky. Data načítána na základě pokynů dodaných pro DT (viz metoda GetLoadParams()).
''' </summary>
''' <remarks></remarks>
Public Class colLOCStravenky
    Inherits TableBasedCollection(Of clsLOCStravenka, Int16)

    ''' <summary>
    ''' One instance per process, wrapping the shared DataTable. Every caller of DejVsechnyStravenky
    ''' gets this same object.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As colLOCStravenky

    ''' <summary>
    ''' The sort is set on the shared table's DefaultView, so it applies to every consumer of that
    ''' view.
    ''' </summary>
    Shared Sub New()
        mMyCollection = New colLOCStravenky(TableBasedCollection(Of clsLOCStravenka, Int16).SharedDataTable)

        'Výchozí řazení
        TableBasedCollection(Of clsLOCStravenka, Int16).SharedDataTable.DefaultView.Sort = "Nazev"
    End Sub

    ''' <summary>
    ''' Vrací kolekci položek LOC stravenek.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DejVsechnyStravenky() As colLOCStravenky
        Return mMyCollection
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
