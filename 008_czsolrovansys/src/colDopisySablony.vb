' Gives access to letter templates through one shared, table-backed collection of all templates
' and through factory methods that build filtered, name-sorted vcolDopisySablony views from
' row-filter strings. Every filter excludes rows whose Zruseno is set and selects the template
' type by a one-character code. DejDefaultniSablonu supplies built-in template text for each
' document type and falls back to an empty template. DejSablonuDokladu leaves the choice of stored
' template to SystemDB.
Imports cz.solrovan.common

Public Class colDopisySablony
    Inherits TableBasedCollection(Of clsDopisSablona, Short)

#Region "Kolekce"

    ''' <summary>
    ''' A single shared instance over SharedDataTable, returned by DejVsechnySablony.
    ''' </summary>
    Private Shared mMyCollection As New colDopisySablony(SharedDataTable)

    Friend Shared Function DejVsechnySablony() As colDopisySablony
        Return mMyCollection
    End Function

    Public Shared Function DejSablony(ByVal TypSablony As TypySablony) As vcolDopisySablony
        Return DejSablony(TypSablony, False)
    End Function

    Public Shared Function DejSablony(ByVal TypSablony As TypySablony, ByVal ZnakovaTiskarna As Boolean) As vcolDopisySablony
        ' The type code is the character whose code equals the enum's value, so CByte throws
        ' OverflowException for a value above 255. The filter also requires ZnakovaTiskarna to
        ' match, and the view is sorted by Nazev.
        Return New vcolDopisySablony("Zruseno IS NULL AND IDkTypySablony=" & clsSQLDatabase.NotNull(Chr(CByte(TypSablony))) & " AND ZnakovaTiskarna=" & clsSQLDatabase.NotNull(ZnakovaTiskarna), "Nazev")
    End Function

    Public Shared Function DejSablonyProCarkovac(ByVal TypSablony As TypySablony, ByVal ZnakovaTiskarna As Boolean) As vcolDopisySablony
        ' Same filter as DejSablony, with ZobrazitVCarkovaci = 1 added.
        Return New vcolDopisySablony("Zruseno IS NULL AND IDkTypySablony=" & clsSQLDatabase.NotNull(Chr(CByte(TypSablony))) &
                                     " AND ZnakovaTiskarna=" & clsSQLDatabase.NotNull(ZnakovaTiskarna) & " AND ZobrazitVCarkovaci = 1", "Nazev")
    End Function

    Public Shared Function DejSablonuDokladu(ByVal TypDokladu As TypyDokladu, ByVal ZnakovaTiskarna As Boolean) As clsDopisSablona
        Return SystemDB.DejSablonuDokladu(TypDokladu, ZnakovaTiskarna)
    End Function

    Friend Shared Function DejDefaultniSablonu(ByVal TypDokladu As TypyDokladu, ByVal ZnakovaTiskarna As Boolean) As String
        ' Case lines with no statement leave the Select and reach the empty-template return below.
        ' DokladNaPrijatouPlatbu, DanovyDokladNadLimit, Dobropis, PotvrzeniKPlatbeKartou,
        ' VydajovyPokladniDoklad and any unlisted value all get DefPrazdnaSablona.
        Select Case TypDokladu
            Case TypyDokladu.DokladNaPrijatouPlatbu
            Case TypyDokladu.DanovyDokladVPredpisu : Return clsDopisSablona.DefSablonaDanovyDokladVPredpisu(ZnakovaTiskarna)
            Case TypyDokladu.DanovyDokladNadLimit
            Case TypyDokladu.Dobropis
            Case TypyDokladu.DokladOPouziti : Return clsDopisSablona.DefSablonaDokladOPouziti(ZnakovaTiskarna)
            Case TypyDokladu.Faktura : Return clsDopisSablona.DefSablonaFaktura(ZnakovaTiskarna)
            Case TypyDokladu.PotvrzeniKPlatbeKartou
            Case TypyDokladu.PrijmovyPokladniDoklad : Return clsDopisSablona.DefSablonaPokladniPrijmovyDoklad(ZnakovaTiskarna)
            Case TypyDokladu.Vnitrofaktura : Return clsDopisSablona.DefSablonaVnitroFaktura(ZnakovaTiskarna)
            Case TypyDokladu.Vratka : Return clsDopisSablona.DefSablonaVratka(ZnakovaTiskarna)
            Case TypyDokladu.VydajovyPokladniDoklad
            Case TypyDokladu.ZalohovaFaktura : Return clsDopisSablona.DefSablonaZalolhovaFaktura(ZnakovaTiskarna)
        End Select
        Return clsDopisSablona.DefPrazdnaSablona(ZnakovaTiskarna)
    End Function

    Public Shared Function Smlouvy(ByVal KategorieSmlouvy As KategorieSablon) As vcolDopisySablony
        ' Assigning to the function name sets its return value; JenZobrazovane is False here.
        Smlouvy = Smlouvy(KategorieSmlouvy, False)
    End Function

    Public Shared Function Smlouvy(ByVal KategorieSmlouvy As KategorieSablon, ByVal JenZobrazovane As Boolean) As vcolDopisySablony
        ' The type is fixed to 'U', and the category is coded the same way as the type in
        ' DejSablony. JenZobrazovane adds Zobrazovat=1.
        Return New vcolDopisySablony("Zruseno IS NULL AND IDkTypySablony='U' AND IDkKategorieSablon=" & clsSQLDatabase.NotNull(Chr(CByte(KategorieSmlouvy))) &
                                     If(JenZobrazovane, " AND Zobrazovat=1", ""), "Nazev")
    End Function

    Public Shared Function SmlouvyPodleTypuSablony(ByVal TypSablony As TypySablony) As vcolDopisySablony
        Return SmlouvyPodleTypuSablony(TypSablony, False)
    End Function

    Public Shared Function SmlouvyPodleTypuSablony(ByVal TypSablony As TypySablony, ByVal JenZobrazovane As Boolean) As vcolDopisySablony
        ' Unlike DejSablony, the letter comes from an explicit mapping. A type not listed leaves
        ' Rs empty, and the filter becomes IDkTypySablony=''.
        Dim Rs As String = New String("")
        Select Case TypSablony
            Case TypySablony.Doklad : Rs = "D"
            Case TypySablony.Klientovi : Rs = "K"
            Case TypySablony.KObjednavceUbytovani : Rs = "O"
            Case TypySablony.Smlouva : Rs = "S"
            Case TypySablony.KUbytovani : Rs = "U"
            Case TypySablony.PotrvzeniVypujcek : Rs = "V"
        End Select

        Return New vcolDopisySablony("Zruseno IS NULL AND IDkTypySablony='" & Rs & "'" & If(JenZobrazovane, " AND Zobrazovat=1", ""), "Nazev")

    End Function

#End Region

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
Public Class vcolDopisySablony
    Inherits ViewBasedCollection(Of clsDopisSablona, Short)

    Public Sub New(ByVal RowFilter As String, ByVal [Sort] As String)
        MyBase.New(RowFilter, [Sort])
    End Sub

End Class
