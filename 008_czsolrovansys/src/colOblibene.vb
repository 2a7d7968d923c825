' Holds one user's favourites. The collection loads ID and Zmeneno of that user's rows. A weakly
' held subscriber on the shared Oblibene DataTable then calls UpdateMe whenever a row is added or
' changed.
Imports cz.solrovan.common

Public Class colOblibene
	Inherits cz.solrovan.common.TableBasedCollection(Of clsOblibene, Integer)

	Public Sub New(Uzivatel as clsUzivatel)
		MyBase.New("SELECT ID, Zmeneno FROM Oblibene WHERE Zmenil=" & clsSQLDatabase.NotNull(Uzivatel.ID))
		Dim Odberatel As New SlabyOdberatel(Me)
	End Sub

	Private NotInheritable Class SlabyOdberatel
		Private ReadOnly Cil As WeakReference

		Public Sub New(ByVal Kolekce As colOblibene)
			' The shared table's event keeps this subscriber alive, but the weak reference still
			' lets the collection itself be collected.
			Cil = New WeakReference(Kolekce)
			AddHandler cz.solrovan.common.TableBasedCollection(Of clsOblibene, Integer).SharedDataTable.RowChanged, AddressOf PriZmene
		End Sub

		Private Sub PriZmene(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
			Dim Kolekce As colOblibene = TryCast(Cil.Target, colOblibene)
			If Kolekce Is Nothing Then
				' Once the collection is gone, the handler detaches itself on the next row event.
				RemoveHandler cz.solrovan.common.TableBasedCollection(Of clsOblibene, Integer).SharedDataTable.RowChanged, AddressOf PriZmene
			Else
				Kolekce.VsechnyOblibene_CollectionChanged(sender, e)
			End If
		End Sub
	End Class

	Private Sub VsechnyOblibene_CollectionChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
		Select Case e.Action
			' Deleted rows don't trigger a refresh here.
			Case DataRowAction.Change, DataRowAction.Add
				Me.UpdateMe
		End Select
	End Sub
	
	Public Shared Function DejMojeOblibene As colOblibene
		Return New colOblibene(clsJadroISKAM.GetJadro.PrihlasenyUzivatel)
	End Function

#Region " Konstruktory "
	Public Sub New(ByVal DT As DataTable)
		MyBase.New(DT)
	End Sub

#End Region
End Class
