''' <summary>
''' Shared collection of clsBookingRezervaceObjednavka items keyed by Integer, built over
''' SharedDataTable. Both lookups ask HotelDB for the ID of the row that belongs to a reservation or
''' to an order. They then return that item through GetItem, or Nothing when HotelDB returns no ID.
''' </summary>
Public Class colBookingRezervaceObjednavky
  Inherits cz.solrovan.common.TableBasedCollection(Of clsBookingRezervaceObjednavka, Integer)

  Private Shared ReadOnly mMyCollection As New colBookingRezervaceObjednavky(SharedDataTable)


  Public Shared Function DejBookingRezervaceObjednavka(IDRezervace As Integer) As clsBookingRezervaceObjednavka

    Dim ID = HotelDB.DejBookingRezervaceObjednavka(IDRezervace)
    If ID.HasValue Then
      Return colBookingRezervaceObjednavky.GetItem(ID)
    Else
      Return Nothing
    End If

  End Function

  Public Shared Function DejBookingRezervaceObjednavkaDleObjednavky(IDObjednavky As Integer) As clsBookingRezervaceObjednavka

    Dim ID = HotelDB.DejBookingRezervaceObjednavkaDleObjednavky(IDObjednavky)
    If ID.HasValue Then
      Return colBookingRezervaceObjednavky.GetItem(ID)
    Else
      Return Nothing
    End If

  End Function

  Public Sub New(DT As DataTable)
    MyBase.New(DT)
  End Sub

End Class
