' Collection of clsOmezeni keyed by Short over the shared table. DejOmezeni and DejVsechnaOmezeni
' share one lazily created instance, and whichever runs first also sorts the shared table's
' default view by Zkratka.
Option Explicit On
Option Strict On

Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class colOmezeni
	Inherits TableBasedCollection(Of clsOmezeni, Short)

	''' <summary>
	''' Statická privátní instance, která jinak není široce přístupná.
	''' </summary>
	Private Shared mMyCollection As colOmezeni = Nothing

	Public Sub New()
		MyBase.New(SharedDataTable)
	End Sub

	Public Shared ReadOnly Property DejOmezeni() As colOmezeni
		Get
            ' In design mode this returns Nothing without creating the shared instance.
            If clsJadroISKAM.GetJadro.DesignMode Then Return Nothing
			If mMyCollection Is Nothing Then
                mMyCollection = New colOmezeni(SharedDataTable)
                SharedDataTable.DefaultView.Sort = "Zkratka"
            End If
			Return mMyCollection
		End Get
	End Property

	Public Shared Function DejVsechnaOmezeni() As colOmezeni
		If mMyCollection Is Nothing Then
			mMyCollection = New colOmezeni(SharedDataTable)
			SharedDataTable.DefaultView.Sort = "Zkratka"

		End If
		Return mMyCollection
	End Function


	Public Sub New(ByVal DT As DataTable)
		MyBase.New(DT)

	End Sub

End Class
