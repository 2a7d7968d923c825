''' <summary>
''' Collections of order-card links. colKartyObjednavek wraps a DataTable, either the shared one or
''' the rows StravovaniDB returns for a single order. vcolKartyObjednavek applies a row filter and
''' sort to a view.
''' </summary>
Public Class colKartyObjednavek
    Inherits cz.solrovan.common.TableBasedCollection(Of clsKartaObjednavky, Integer)

    Private Shared ReadOnly mMyCollection As New colKartyObjednavek(SharedDataTable)

    ''' <summary>
    ''' Each call builds a new collection over a freshly fetched table.
    ''' </summary>
    Public Shared Function DejKartyObjednavky(ByVal ObjednavkaStravovani As clsObjednavkaStravovani) As colKartyObjednavek
        Dim DT As System.Data.DataTable = StravovaniDB.DejKartyObjednavky(ObjednavkaStravovani)
        Return New colKartyObjednavek(DT)
    End Function

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub

End Class

Public Class vcolKartyObjednavek
    Inherits cz.solrovan.common.ViewBasedCollection(Of clsKartaObjednavky, Integer)

    Public Sub New(ByVal RowFilter As String, ByVal Sort As String)
        MyBase.New(RowFilter, Sort)
    End Sub

End Class
