' Groups static entry points for bulk work on services, each passing a filter string to HotelDB.
' Deleting services returns data that refreshes the shared service table. Adding, billing and
' cancelling hand off without such a refresh here. The query methods build a WHERE text for a new
' collection, always excluding cancelled rows.
Imports cz.solrovan.common

Public Class colSluzby
    Inherits TableBasedCollection(Of clsSluzba, Integer)
    Friend Sub New(ByVal Where As String)
        MyBase.New(Where)
    End Sub

    Public Shared Sub SmazVsechnySluzby(ByVal Ubytovani As clsUbytovani, ByVal TypSluzby As clsTypUbytovaciSluzby, ByVal Datum As Date)
        ' Limits the delete to one stay through the alias U, which the query inside HotelDB must
        ' define.
        UpdateSharedTable(HotelDB.SmazVsechnySluzby("U.ID=" & clsSQLDatabase.NotNull(Ubytovani.ID), TypSluzby, Datum))
    End Sub

    Public Shared Sub SmazVsechnySluzby(ByVal Where As String, ByVal TypSluzby As clsTypUbytovaciSluzby, ByVal Datum As Date)
        UpdateSharedTable(HotelDB.SmazVsechnySluzby(Where, TypSluzby, Datum))
    End Sub

    Public Shared Sub PridejSluzbu(ByVal Where As String, ByVal TypUbytovaciSluzby As clsTypUbytovaciSluzby, ByVal Datum As Date, Optional ByVal CenaRucne As Decimal? = Nothing)
        HotelDB.PridejSluzbu(Where, TypUbytovaciSluzby, Datum, CenaRucne)
    End Sub

    Public Shared Sub VyuctujDo(ByVal Where As String, ByVal Datum As Date, ByVal NacitatZpet As Boolean)
        ' NacitatZpet becomes MergeResultsBack. The two-argument overload passes True.
        VyuctujDo(Where, Datum, New HotelDB.ParametryVyuctovani With {.MergeResultsBack = NacitatZpet})
    End Sub

    Public Shared Sub VyuctujDo(ByVal Where As String, ByVal Datum As Date)
        VyuctujDo(Where, Datum, True)
    End Sub

    Public Shared Sub VyuctujDo(ByVal Where As String, ByVal Datum As Date, ByVal Parametry As HotelDB.ParametryVyuctovani)
        HotelDB.VyuctujSluzby(Where, Datum, Parametry)
    End Sub

    Public Shared Sub ZrusSluzbyHromadne(ByVal Where As String)
        HotelDB.ZrusSluzbyHromadne(Where)
    End Sub

    Public Shared Sub ZrusVyuctovani(ByVal Where As String)
        HotelDB.ZrusVyuctovaniSluzeb(Where)
    End Sub

    Public Shared Function DejSpecifickeSluzbyNaUbytovani(ByVal IDUbytovani As Integer, ByVal IDTypyUbytovacichSluzeb As Integer, ByVal Datum As Date) As colSluzby
        Return New colSluzby("Zruseno IS NULL AND IDUbytovani=" & IDUbytovani & " AND IDTypyUbytovacichSluzeb=" & IDTypyUbytovacichSluzeb & " AND Zacatek <=" & clsSQLDatabase.NotNull(Datum))
    End Function

    Public Shared Function DejSpecifickeSluzbyNaUbytovani(ByVal IDUbytovani As Integer, ByVal IDTypyUbytovacichSluzeb As String, ByVal Datum As Date) As colSluzby
        ' The string is placed directly inside IN (...), so it must be a comma-separated list of
        ' IDs.
        Return New colSluzby("Zruseno IS NULL AND IDUbytovani=" & IDUbytovani & " AND IDTypyUbytovacichSluzeb IN (" & IDTypyUbytovacichSluzeb & ") AND Zacatek <=" & clsSQLDatabase.NotNull(Datum))
    End Function

    Public Shared Function DejSluzbyVRozmezi(ByVal DatumOd As Date, ByVal DatumDo As Date) As colSluzby
        ' Selects services that overlap the range: those starting by DatumDo and ending on or
        ' after DatumOd. For example, a range covering days 5 to 10 includes a service running
        ' from day 1 to day 6.
        Return New colSluzby("Zruseno IS NULL AND Zacatek <= " & clsSQLDatabase.NotNull(DatumDo) & " AND Konec >= " & clsSQLDatabase.NotNull(DatumOd))
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
