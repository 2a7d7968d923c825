''' <summary>
''' Collection of clsBookingSpecialniCena items keyed by Integer; its shared instance is built over
''' SharedDataTable.
''' </summary>
Public Class colBookingSpecialniCeny
  Inherits cz.solrovan.common.TableBasedCollection(Of clsBookingSpecialniCena, Integer)

  Private Shared ReadOnly mMyCollection As New colBookingSpecialniCeny(SharedDataTable)

  Public Sub New(DT As DataTable)
    MyBase.New(DT)
  End Sub

End Class
