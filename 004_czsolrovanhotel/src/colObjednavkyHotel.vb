' Collection of hotel orders whose shared functions call HotelDB either for IDs, which are
' resolved through GetItem, or for DataTables, which are wrapped in a new collection.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class colObjednavkyHotel
    Inherits TableBasedCollection(Of clsObjednavkaHotel, Integer)

    Public Shared Function DejObjednavkuHotel(ByVal IDObjednavky As Integer) As clsObjednavkaHotel
        Dim ID As Integer?

        ID = HotelDB.DejIDObjednavkyHotelDleIDObjednavky(IDObjednavky)
		' When no ID is found, Nothing is returned.
		If ID IsNot Nothing Then Return GetItem(ID)

		Return Nothing
	End Function

	Public Shared Sub ZamitniNepotvrzeneObjednavky(ByVal Log As clsUlohaProvedena)
		Try
			HotelDB.ZamitniNepotvrzeneObjednavky(Log.UlohaLogy.ID)
		Catch ex As Exception
			Log.Status += 1
			Log.VlozZaznam("Nastala výjimka v úloze: " & vbCrLf)
			Log.VlozZaznam(If(ex.InnerException, ex).StackTrace)
		End Try
	End Sub

	''' <summary>
	''' Kolekce všech nearchivních objednávek.
	''' </summary>
	Public Shared Function DejNearchivniObjednavky() As colObjednavkyHotel
		Return New colObjednavkyHotel(HotelDB.DejNearchivniObjednavkyDT)
	End Function

	Public Shared Function DejAktualniObjednavkyUbytovani() As colObjednavkyHotel
		Return New colObjednavkyHotel(HotelDB.DejAktualniObjednavkyUbytovani)
	End Function


	Public Shared Function VytvorNovouObjednavku() As clsObjednavkaHotel
		Dim ID As Integer

		ID = HotelDB.VytvorNovouObjednavku
		Return GetItem(ID)
	End Function


	Public Sub New(DT As DataTable)
		MyBase.New(DT)
	End Sub

End Class
