' Gives access to hotel rooms in two forms: colPokoje holds a DataTable of rooms, and vcolPokoje
' is a filtered, sorted view over the shared room table. colPokoje's shared methods either build a
' collection or hand the work to HotelDB. A collection is built from the shared table filtered in
' memory, from a table HotelDB returns, or from an SQL text. The view filters exclude rooms whose
' Zruseno is set, and so do most of the colPokoje queries; DejVsechnyPokoje, DejPokojeNaBloc…,
' DejVyberPokoju and the Where constructor leave that to the caller, to HotelDB or to the query
' text. ZmenTypPokojeACenovouSkupinu is the one method here that passes changed rows back into the
' shared table.
Imports cz.solrovan.common
Imports cz.solrovan.common.clsSQLDatabase
Imports cz.solrovan.sys
Imports System.Collections.ObjectModel

''' <summary>
''' Room collection built from a DataTable; its shared methods cover room creation, copying, lookup
''' and counting.
''' </summary>
Public Class colPokoje
    Inherits TableBasedCollection(Of clsPokoj, Integer)

    ''' <summary>
    ''' The string is passed whole to the base class; DejPokoje(Patro, KeDni) gives it a complete
    ''' SELECT statement rather than a bare condition.
    ''' </summary>
    Friend Sub New(ByVal Where As String)
        MyBase.New(Where)
    End Sub

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

    ''' <summary>
    ''' HotelDB.UlozPokoje takes Kapacita before Patro, so the argument order here differs from this
    ''' method's own parameter order.
    ''' </summary>
    Public Shared Sub NovePokoje(ByVal Zacatek As Short, ByVal Konec As Short, ByVal Krok As Short, ByVal Blok As clsBlok, ByVal Patro As Short, ByVal Kapacita As clsKapacita, Optional ByVal Pripona As String = "", Optional ByVal Predpona As String = "")
        Call HotelDB.UlozPokoje(Zacatek, Konec, Krok, Blok, Kapacita, Patro, Pripona, Predpona)
    End Sub

    ''' <summary>
    ''' Copies the rooms of one floor to a floor in the target block, adding PricistKCislum to the
    ''' room numbers as HotelDB applies it.
    ''' </summary>
    Public Shared Sub KopirujPokoje(ByVal PatroZdroj As clsPatro, ByVal BlokCil As clsBlok, ByVal PatroCil As Short, ByVal PricistKCislum As Integer)
        Call HotelDB.KopirujPokoje(PatroZdroj, BlokCil, PatroCil, PricistKCislum)
    End Sub

    ''' <summary>
    ''' Whole-block variant of the copy, with no floor mapping.
    ''' </summary>
    Public Shared Sub KopirujPokoje(ByVal BlokZdroj As clsBlok, ByVal BlokCil As clsBlok, ByVal PricistKCislum As Integer)
        Call HotelDB.KopirujPokoje(BlokZdroj, BlokCil, PricistKCislum)
    End Sub

    Public Shared Sub OdstranPokojZeSkupiny(ByVal Skupina As clsSkupina, ByVal PoradiPokojeSkupina As Short)
        Call HotelDB.OdstranitPokojVeSkupine(Skupina, PoradiPokojeSkupina)
    End Sub

    ''' <summary>
    ''' Passes the shared table itself with no filter, so cancelled rooms and all blocks are
    ''' included.
    ''' </summary>
    Public Shared Function DejVsechnyPokoje() As colPokoje
        Return New colPokoje(TableBasedCollection(Of clsPokoj, Integer).SharedDataTable)
    End Function

    Public Shared Function DejVsechnyPokojeProCteni() As colPokoje
        ' Only blocks the current user may read are kept in the filter below.
        Dim Provoz = clsOpravneniProvozy.DejBlokyCteniKomplet
        Dim Data = TableBasedCollection(Of clsPokoj, Integer).SharedDataTable
        ' When no readable blocks are returned, the NULL placeholder keeps the IN list non-empty,
        ' because an empty IN () would not parse as a filter expression; it matches no room.
        Dim Filtr = "IDProvozyBlok IN (" & If(Provoz IsNot Nothing AndAlso Provoz.Count > 0, String.Join(",", Provoz), "NULL") & ") AND Zruseno IS NULL"

        ' CopyToDataTable throws when no row matches, so an empty result takes an empty copy of
        ' the table instead. Rows are ordered by block, then floor, then name.
        Dim Radky = From Radek In Data.Select(Filtr) Order By Radek("IDProvozyBlok") Ascending, Radek("Patro") Ascending, Radek("Nazev") Ascending
        ' Clone copies only the schema, giving an empty table with the right columns.
        Return New colPokoje(If(Radky.Any, Radky.CopyToDataTable(), Data.Clone))
    End Function

    Public Shared Function DejPokojeNaBlocichProTypOsoby(ByVal BlokyIDs As IEnumerable(Of Short), ByVal TypOsoby As clsTypOsoby, ByVal Zacatek As Date, ByVal Konec As Date) As colPokoje
        Return New colPokoje(HotelDB.DejPokojeNaBlocichProTypOsoby(BlokyIDs, TypOsoby, Zacatek, Konec))
    End Function

    Public Shared Function DejPokojeNaBlocichProFiltrKapacit(ByVal BlokyIDs As IEnumerable(Of Short), ByVal KapacityFiltr As IEnumerable(Of clsKapacita), ByVal Zacatek As Date, ByVal Konec As Date) As colPokoje
        Return New colPokoje(HotelDB.DejPokojeNaBlocichProFiltrKapacit(BlokyIDs, KapacityFiltr, Zacatek, Konec))
    End Function

    Public Shared Function DejPokoje(ByVal Patro As clsPatro) As vcolPokoje
        Return New vcolPokoje(Patro)
    End Function

    ''' <summary>
    ''' The LEFT JOIN with MP.ID IS NULL keeps only rooms with no active out-of-service period
    ''' covering KeDni. Example: a period from the 1st to the 10th drops the room for KeDni on the
    ''' 5th and keeps it on the 11th. Periods with MP.Zruseno set are ignored because that test sits
    ''' in the ON clause.
    ''' </summary>
    Public Shared Function DejPokoje(ByVal Patro As clsPatro, ByVal KeDni As Date) As colPokoje
        Return New colPokoje("SELECT DISTINCT " & _
                             "POK.* FROM Pokoje POK " & _
                             "LEFT JOIN ObdobiMimoProvozPokoju MP " & _
                             "ON MP.IDPokoje=POK.ID AND " & NotNullFiltr(KeDni) & " BETWEEN MP.Zacatek AND MP.Konec AND MP.Zruseno IS NULL " & _
                             "WHERE MP.ID IS NULL " & _
                             "AND POK.Zruseno IS NULL AND POK.Patro=" & NotNullFiltr(Patro.Patro) & _
                             " AND POK.IDProvozyBlok=" & NotNullFiltr(Patro.Blok.Provoz.ID) & _
                             " ORDER BY POK.Nazev")
    End Function

    Public Shared Function DejPokoje(ByVal BlokyIDs As ObservableCollection(Of Short)) As vcolPokoje
        Return New vcolPokoje(BlokyIDs)
    End Function

    Public Shared Function DejPokoje(ByVal BlokID As Short) As vcolPokoje
        Return New vcolPokoje(BlokID)
    End Function

    Public Shared Function DejPrazdnyPohledPokoje() As vcolPokoje
        Return New vcolPokoje()
    End Function

    ''' <summary>
    ''' Vrátí collection pokojů v konkrétní bunce
    ''' </summary>
    Public Shared Function DejPokojeVBunce(ByVal Bunka As clsBunka) As vcolPokoje
        Return New vcolPokoje(Bunka)
    End Function

    ''' <summary>
    ''' Vrátí collection pokojů, které měří konkrétní elektřoměr
    ''' </summary>
    Public Shared Function DejPokojeSElektromerem(ByVal Elektromer As clsElektromer) As vcolPokoje
        Return New vcolPokoje(Elektromer)
    End Function

    ''' <summary>
    ''' GetCheckedIDs yields a comma-separated ID list. An empty list returns 0 without computing,
    ''' because IN () would not parse. Example: IDs "3,5" and capacity 2 count rooms with IDKapacity
    ''' 2 in blocks 3 or 5 that are not cancelled.
    ''' </summary>
    Public Shared Function PocetPokojuNaBlocich(ByVal Kapacita As clsKapacita, ByVal VybraneBloky As colVybraneBloky) As Integer
        Dim IDcka As String = VybraneBloky.GetCheckedIDs

        If IDcka <> "" Then
            With TableBasedCollection(Of clsPokoj, Integer).SharedDataTable
                Return CInt(.Compute("COUNT(ID)", "Zruseno IS NULL AND IDKapacity=" & Kapacita.ID & " AND IDProvozyBlok IN (" & IDcka & ")"))
            End With
        Else
            Return 0
        End If
    End Function

    Public Shared Function PocetPokojuNaBlocich(ByVal Kapacita As clsKapacita, ByVal VybraneBloky As ObservableCollection(Of clsBlok)) As Integer
        ' Same count as above, with the ID list built from the block objects.
        Dim IDcka As String = clsGlobalTools.DejIDCkaObjektu(Of clsBlok)(VybraneBloky)
        If IDcka <> "" Then
            With TableBasedCollection(Of clsPokoj, Integer).SharedDataTable
                Return CInt(.Compute("COUNT(ID)", "Zruseno IS NULL AND IDKapacity=" & Kapacita.ID & " AND IDProvozyBlok IN (" & IDcka & ")"))
            End With
        Else
            Return 0
        End If
    End Function

    Public Shared Function DejPokojeSElektromeryPodleBloku(ByVal IDProvozyBlok As Integer) As colPokoje
        ' CopyToDataTable throws when nothing matches, so an empty result returns Nothing rather
        ' than an empty collection, and callers must test for Nothing. The same holds for the
        ' three methods below. Rows are sorted by Nazev.
        Try
            Return New colPokoje(SharedDataTable.Select("IDProvozyBlok=" & IDProvozyBlok & " AND IDElektromery IS NOT NULL AND Zruseno IS NULL", "Nazev").CopyToDataTable())
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function DejPokojeBezElektromeruPodleBloku(ByVal IDProvozyBlok As Integer) As colPokoje
        Try
            ' No sort is given, so rows keep the shared table's order.
            Return New colPokoje(SharedDataTable.Select("IDProvozyBlok=" & IDProvozyBlok & " AND IDElektromery IS NULL AND Zruseno IS NULL").CopyToDataTable())
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function DejPokojeBezElektromeruPodleBlokuVBunkach(ByVal IDProvozyBlok As Integer) As colPokoje
        Try
            ' Only rooms assigned to a cell, grouped by cell and then by name.
            Return New colPokoje(SharedDataTable.Select("IDProvozyBlok=" & IDProvozyBlok & " AND IDElektromery IS NULL AND IDBunky IS NOT NULL AND Zruseno IS NULL", "IDBunky, Nazev").CopyToDataTable())
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function DejPokojePodleElektromeru(ByVal IDElektromery As Integer) As colPokoje
        Try
            ' Finds rooms by meter ID, sorted by name.
            Return New colPokoje(SharedDataTable.Select("IDElektromery=" & IDElektromery & " AND Zruseno IS NULL", "Nazev").CopyToDataTable())
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw DataTable from HotelDB, not a room collection.
    ''' </summary>
    Public Shared Function DejVyberPokoju(ByVal Zacatek As Date, ByVal Konec As Date, ByVal TypOsoby As clsTypOsoby, ByVal TypObsazeniPokoje As clsPokoj.TypObsazeniPokoje, ByVal MuzZenaVse As Char, ByVal IgnorovatPohlavi As Boolean) As DataTable
        Return HotelDB.seznamPrazdnychPokoju(Zacatek, Konec, TypOsoby, TypObsazeniPokoje, MuzZenaVse, IgnorovatPohlavi)
    End Function

    Public Shared Function DejVyberPokoju(ByVal Zacatek As Date, ByVal Konec As Date, ByVal TypOsoby As clsTypOsoby, ByVal TypObsazeniPokoje As clsPokoj.TypObsazeniPokoje, ByVal MuzZenaVse As Char, ByVal IgnorovatPohlavi As Boolean, ByVal BlokyIDs As String) As DataTable
        ' Same search restricted by BlokyIDs, which is passed through as a string.
        Return HotelDB.seznamPrazdnychPokoju(Zacatek, Konec, TypOsoby, TypObsazeniPokoje, MuzZenaVse, IgnorovatPohlavi, BlokyIDs)
    End Function

    Public Shared Sub ZmenTypPokojeACenovouSkupinu(ByVal IDcka As List(Of String), ByVal TypPokoje As clsTypPokoje, ByVal CenovaSkupina As clsCenovaSkupina)
        ' HotelDB returns the changed rows, which are then merged into the shared table through
        ' UpdateSharedTable.
        Dim Tabulka = HotelDB.ZmenTypPokojeACenovouSkupinu(IDcka, TypPokoje, CenovaSkupina)

        Call TableBasedCollection(Of clsPokoj, Integer).UpdateSharedTable(Tabulka)
    End Sub

End Class

''' <summary>
''' A live, filtered view over the shared room table, sorted by Nazev unless the caller gives its
''' own sort.
''' </summary>
Public Class vcolPokoje
    Inherits ViewBasedCollection(Of clsPokoj, Integer)

    Public Sub New(ByVal RowFilter As String, ByVal Sort As String)
        MyBase.New(RowFilter, Sort)
    End Sub

    Friend Sub New(ByVal Kapacita As clsKapacita)
        MyBase.New("Zruseno IS NULL AND IDKapacity=" & Kapacita.ID, "Nazev")
    End Sub

    Friend Sub New(ByVal Patro As clsPatro)
        MyBase.New("Zruseno IS NULL AND Patro=" & NotNullFiltr(Patro.Patro) & " AND IDProvozyBlok=" & NotNullFiltr(Patro.Blok.Provoz.ID), "Nazev")
    End Sub

    Friend Sub New(ByVal Blok As clsBlok)
        MyBase.New("Zruseno IS NULL AND IDProvozyBlok=" & NotNullFiltr(Blok.Provoz.ID), "Nazev")
    End Sub

    Friend Sub New(ByVal BlokID As Short)
        MyBase.New("Zruseno IS NULL AND IDProvozyBlok=" & NotNullFiltr(BlokID), "Nazev")
    End Sub

    Friend Sub New(ByVal BlokyIDs As ObservableCollection(Of Short))
        ' An empty collection drops the block condition, so every room that is not cancelled is
        ' shown. DejVsechnyPokojeProCteni, by contrast, shows no rooms when it has no blocks.
        MyBase.New("Zruseno IS NULL" & If(BlokyIDs.Count > 0, " AND IDProvozyBlok IN (" & String.Join(",", BlokyIDs) & ")", ""), "Nazev")
    End Sub

    Friend Sub New(ByVal Bunka As clsBunka)
        MyBase.New("IDBunky=" & NotNullFiltr(Bunka.ID) & " AND Zruseno IS NULL", "Nazev")
    End Sub

    Friend Sub New(ByVal Elektromer As clsElektromer)
        MyBase.New("IDElektromery=" & NotNullFiltr(Elektromer.ID) & " AND Zruseno IS NULL", "Nazev")
    End Sub

    Friend Sub New()
        ' The filter 0=1 matches no row, which gives an empty view with the normal schema and
        ' sort.
        MyBase.New("0=1", "Nazev")
    End Sub

    Public Sub SetFiltr(ByVal NovyFiltr As String)
        ' The filter is assigned only when it changes, because each assignment makes the DataView
        ' re-filter its rows.
        If mView.RowFilter <> NovyFiltr Then mView.RowFilter = NovyFiltr
    End Sub
End Class
