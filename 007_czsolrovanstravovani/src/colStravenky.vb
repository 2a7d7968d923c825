' Collection of clsStravenka keyed by Short. The static constructor sorts the shared table's view
' by Nazev before wrapping that table in the single instance that DejStravenky returns.
Imports cz.solrovan.common


Public Class colStravenky
  Inherits TableBasedCollection(Of clsStravenka, Short)

  Private Shared ReadOnly mMyCollection As colStravenky

  Shared Sub New()
    With TableBasedCollection(Of clsStravenka, Short).SharedDataTable.DefaultView
      .Sort = "Nazev"
    End With
    mMyCollection = New colStravenky(TableBasedCollection(Of clsStravenka, Short).SharedDataTable)
  End Sub

  Public Sub New()
    MyBase.New()
  End Sub


  Public Shared Function DejStravenky() As colStravenky
    Return mMyCollection
  End Function

  Public Sub New(ByVal DT As DataTable)
    MyBase.New(DT)

  End Sub
End Class
