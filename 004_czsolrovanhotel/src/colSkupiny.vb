' A shared collection of groups from the Skupiny table, plus helpers that fetch or create the
' groups of an order. Its shared constructor subscribes to item changes of the stay collection and
' forwards each one to the stay's group as OnUbytovaniChanged. DoNothing is empty, so clsSkupina
' can call it just to trigger that subscription.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class colSkupiny
    Inherits TableBasedCollection(Of clsSkupina, Integer)
    Shared Sub New()
        AddHandler TableBasedCollection(Of clsUbytovani, Integer).ItemChanged, AddressOf Ubytovani_Changed
    End Sub
    Public Shared Sub DoNothing()
    End Sub
    Private Shared Sub Ubytovani_Changed(sender As Object, e As TableBasedCollectionItemChangedEventArgs)
        Dim U As clsUbytovani = DirectCast(e.Item, clsUbytovani)
        ' Stays without a group are ignored.
        If U.Skupina IsNot Nothing Then U.Skupina.OnUbytovaniChanged()
    End Sub
    Friend Sub New(Where As String)
        MyBase.New(Where)
    End Sub
    Public Shared Function SkupinyObjednavky( _
            IDObjednavky As Integer) As vcolSkupiny
        Dim Objednavka As clsObjednavkaHotel = colObjednavkyHotel.DejObjednavkuHotel(IDObjednavky)
        ' Returns Nothing when DejObjednavkuHotel finds no hotel order.
        If Objednavka Is Nothing Then Return Nothing
        Return Objednavka.Skupiny
    End Function
    Public Shared Function VytvorSkupinuAVlozUbytovani( _
            Skupina As clsSkupina, UbytovaniIDs As List(Of Integer)) As clsSkupina
        ' With a Nothing or empty ID list, nothing is created and Nothing is returned.
        If UbytovaniIDs IsNot Nothing AndAlso _
                UbytovaniIDs.Count > 0 Then
            Return HotelDB.VytvorNovouSkupinuSUbytovanimi(Skupina, UbytovaniIDs)
        End If
        Return Nothing
    End Function
    Friend Shared Function DejSkupinyObjednavky(Objednavka As clsObjednavka) As colSkupiny
        Dim Where As DataTable = HotelDB.DejSkupinyObjednavky(Objednavka)
        Return New colSkupiny(Where)
    End Function
    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
