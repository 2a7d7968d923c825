' Access to attribute prices through the shared collection: a dated lookup of the valid price,
' history views, and bulk operations passed straight to HotelDB.
Imports cz.solrovan.common
Imports System.Data

Public Class colCenyAtributuPokoju
    Inherits TableBasedCollection(Of clsCenaAtributuPokoje, Integer)

    Public Shared Function DejCenuAtributuPokoje(ByVal TypAtributu As clsTypAtributu, ByVal TypOsob As clsTypOsoby, ByVal Datum As Date) As clsCenaAtributuPokoje
        ' Both objects must be set, since their IDs are read. Rows are sorted with the newest
        ' start first, so rows(0) is the latest price starting on or before Datum. For example,
        ' starts on day 1 and day 10 with Datum on day 15 give the day-10 row.
        Dim rows = SharedDataTable.Select("IDTypyAtributu=" & clsSQLDatabase.NotNullFiltr(TypAtributu.ID) & " AND IDTypyOsob=" & clsSQLDatabase.NotNullFiltr(TypOsob.ID) & " AND Zacatek<=" & clsSQLDatabase.NotNullFiltr(Datum) & " AND Zruseno IS NULL", "Zacatek DESC")

        If rows.Length = 0 Then
            ' When no valid price exists, a new unsaved item is returned rather than Nothing, so
            ' callers always get an object.
            Return GetNewItem()
        Else
            Return GetItem(rows(0)("ID"))
        End If
    End Function

    Public Shared Sub HromadneUlozeni(ByVal NaplneniTabulkyZmeny As String, ByVal Datum As Date)
        HotelDB.HromadneUlozeniZmenCenAtributuPokoje(NaplneniTabulkyZmeny, Datum)
    End Sub



    Public Shared Function DejCenuAtributuPokojeHistorie(IDTypyAtributu As Integer, IDTypyOsob As Integer) As vcolCenyAtributuPokoju
        Return New vcolCenyAtributuPokoju(IDTypyAtributu, IDTypyOsob)
    End Function

    Public Shared Sub OdstranZHistorie(CenaAtributuPokoje As clsCenaAtributuPokoje)
        HotelDB.OdstranZHistorie(CenaAtributuPokoje)
    End Sub

    Public Shared Function DejPrazdnyPohledCenyAtributuPokoje() As vcolCenyAtributuPokoju
        ' The parameterless view uses the filter 0=1, which no row matches.
        Return New vcolCenyAtributuPokoju
    End Function

    Public Shared Sub ZkopirovatZRadku(Odkud As clsTypAtributu, Kam As clsTypAtributu)
        HotelDB.ZkopirovatZRadku(Odkud, Kam)
    End Sub

    Public Shared Sub ZkopirovatZeSloupce(Odkud As clsTypOsoby, Kam As clsTypOsoby)
        HotelDB.ZkopirovatZeSloupce(Odkud, Kam)
    End Sub


    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub

End Class
