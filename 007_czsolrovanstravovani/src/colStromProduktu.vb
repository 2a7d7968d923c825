' Shared table-backed collection of all product-tree nodes, plus cached and empty views over it.
Imports cz.solrovan.common

Public Class colStromProduktu

	Inherits TableBasedCollection(Of clsStromProduktu, Integer)

	Private Shared ReadOnly mMyCollection As New colStromProduktu(SharedDataTable)

	Public Shared Function DejVsechnyStromProduktu() As colStromProduktu

		Return mMyCollection

	End Function

	Public Shared Function StromProduktuRoot() As vcolStromProduktu

		' The Static local builds the root view on the first call and returns that same instance
		' afterwards.
		Static _StromProduktuRoot As New vcolStromProduktu("IDStromProduktuSkupina IS NULL AND Zruseno IS NULL", "Poradi, Zkratka")

		Return _StromProduktuRoot

	End Function

	Public Shared Function DejPrazdnyPohledNaStromProduktu() As vcolStromProduktu

		Return New vcolStromProduktu

	End Function

	Public Sub New(DT As DataTable)

		MyBase.New(DT)

	End Sub


End Class
