Option Strict On
Option Explicit On
Imports cz.solrovan.common
Imports cz.solrovan.common.Roos
Imports cz.solrovan.sys


''' <summary>
''' Kolekce objednávek stravování
''' </summary>
Public Class colObjednavkyStravovani
	Inherits TableBasedCollection(Of clsObjednavkaStravovani, Integer)

	''' <summary>
	''' Statická privátní instance, která jinak není široce přístupná.
	''' </summary>
	Private Shared ReadOnly mMyCollection As colObjednavkyStravovani = New colObjednavkyStravovani(SharedDataTable)

	''' <summary>
	''' Vrátí objednávku stravování dle jejího ID (z ISKAM!)
	''' </summary>
	''' <param name="IDObjednavky">ID objednávky stravování</param>
	Public Shared Function DejObjednavkuStravovani(ByVal IDObjednavky As Integer) As clsObjednavkaStravovani

		' The incoming number is the order ID from ISKAM, not this collection's key. It is first
		' mapped to the local key, and Nothing is returned when no mapping exists.
		Dim ID As Integer? = StravovaniDB.DejIDObjednavkyStravovaniDleIDObjednavky(IDObjednavky)
		If ID.HasValue Then
			DejObjednavkuStravovani = colObjednavkyStravovani.GetItem(CType(ID, Integer))
		Else
			DejObjednavkuStravovani = Nothing
		End If
	End Function

	''' <summary>
	''' Builds a new collection over the table returned by the query rather than over the shared
	''' table.
	''' </summary>
	Public Shared Function DejNearchivniObjednavkyStravovani() As colObjednavkyStravovani

		DejNearchivniObjednavkyStravovani = New colObjednavkyStravovani(StravovaniDB.DejNearchivniObjednavkyStravovaniDT)

	End Function

	''' <summary>
	''' Vrátí kolekci VŠECH objednávek stravování
	''' </summary>
	Public Shared Function DejVsechnyObjednavky() As colObjednavkyStravovani

		DejVsechnyObjednavky = New colObjednavkyStravovani(StravovaniDB.DejVsechnyObjednavkyStravovaniDT)

	End Function

	''' <summary>
	''' Vrátí kolekci objednávek stravování, které stravu pokrývají obdobím 'DatumOd' až 'DatumDo'
	''' </summary>
	Public Shared Function DejObjednavkyPlatneVRozmezi(ByVal DatumOd As Date, ByVal DatumDo As Date) As colObjednavkyStravovani
		DejObjednavkyPlatneVRozmezi = New colObjednavkyStravovani(StravovaniDB.DejObjednavkyStravovaniPlatneVObdobiDT(DatumOd, DatumDo))
	End Function

	''' <summary>
	''' Najde pro všechny karty objednávky stravování a přiřadí je kartám
	''' </summary>
	''' <param name="DatumOd">Datum, od kterého jsou objednávky hledány</param>
	''' <param name="DatumDo">Datum, do kterého chceme objednávky hledat (datum jsou objednávky na stravné)</param>
	Public Shared Sub PriradObjednavkyKartam(ByVal DatumOd As Date, Optional ByVal DatumDo As Date? = Nothing)
		' With no end date, the window is ten days from DatumOd. For example, DatumOd on the 1st
		' gives DatumDo on the 11th.
		If Not DatumDo.HasValue Then
			DatumDo = DatumOd.AddDays(10)
		End If
		StravovaniDB.SpocitejObjednavkyProKarty(DatumOd, CType(DatumDo, Date))
	End Sub


	''' <summary>
	''' Vrací DT s přiřazenými objednávkami stravování kartám. Musí se zavolat po PriradObjednavkyKartam v tomtéž připojení k DB
	''' </summary>
	Public Shared Function DejPrirazeniObjednavekKartam() As DataTable
		DejPrirazeniObjednavekKartam = StravovaniDB.DejPrirazeniObjednavekKartam
	End Function

	''' <summary>
	''' Vytvoří novou objednávku stravování podle požadované specifikace. Pokud je objednávka v neshodě s
	''' nějakou již existující objednávkou stravování, nevytvoří se. Namísto toho se vrací existující objednávka s takovými
	''' parametry.
	''' </summary>
	''' <param name="ObjednavkaStravovani">Specifikace objednávky stravování</param>
	Public Shared Function VytvorNovouObjednavku(ByVal ObjednavkaStravovani As clsObjednavkaStravovani) As clsObjednavkaStravovani

		' The caller gets the object the collection returns for the stored ID, not the
		' specification passed in. Later edits to the argument do not reach that result.
		Dim ID As Integer = StravovaniDB.VytvorNovouObjednavkuStravovani(ObjednavkaStravovani)
		VytvorNovouObjednavku = colObjednavkyStravovani.GetItem(ID)
	End Function

	Public Shared Function DejObjednavkuStravovaniKeKarte(ByVal pKarta As clsKarta) As clsObjednavkaStravovani
		' Returns Nothing when no order is stored for the card.
		Dim ID As Integer? = StravovaniDB.DejObjednavkuStravovaniKarty(pKarta)
		Dim ObjednavkaStravovani As clsObjednavkaStravovani
		If ID.HasValue Then
			ObjednavkaStravovani = GetItem(CType(ID, Integer))
		Else
			ObjednavkaStravovani = Nothing
		End If
		Return ObjednavkaStravovani
	End Function

	Public Sub New(ByVal DT As DataTable)
		MyBase.New(DT)
	End Sub

End Class
