''' <summary>
''' Collection of clsBookingSluzba items keyed by Short. DejBookingSluzby wraps a fresh table from
''' HotelDB in a new collection. DejSluzbyPodleBookingType asks HotelDB for an ID, narrows it with
''' CShort and returns the shared item, or Nothing.
''' </summary>
Public Class colBookingSluzby
  Inherits cz.solrovan.common.TableBasedCollection(Of clsBookingSluzba, Short)

  Private Shared ReadOnly mMyCollection As New colBookingSluzby(SharedDataTable)

  Public Shared Function DejBookingSluzby() As colBookingSluzby
    Return New colBookingSluzby(HotelDB.DejBookingSluzby())
  End Function

  Public Shared Function DejSluzbyPodleBookingType(Type As Integer) As clsBookingSluzba

    Dim ID = HotelDB.DejSluzbuDleBookingType(Type)
    If Not ID.HasValue Then
      Return Nothing
    Else
      Return colBookingSluzby.GetItem(CShort(ID))
    End If

  End Function

  Public Sub New(DT As DataTable)
    MyBase.New(DT)
  End Sub

End Class
