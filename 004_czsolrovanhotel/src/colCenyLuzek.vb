' Lookups of bed prices for a room price, working on the shared CenyLuzek table. Single prices and
' per-room collections are built from rows of that table. DejCenyLuzek2 instead filters a table
' supplied by the caller, such as one from DejTabulkuAktualnichCenLuzekKDatu.
Imports cz.solrovan.common
Imports System.Collections.Generic

Public Class colCenyLuzek
    Inherits TableBasedCollection(Of clsCenaLuzka, Integer)

    Private Shared ReadOnly mCenyLuzekNaPokoji As New Dictionary(Of clsCenaPokoje, colCenyLuzek)

    Public Shared Function DejCenuLuzka(ByVal CenaPokoje As clsCenaPokoje, ByVal TypLuzka As TypyLuzek, ByVal Pocet As Integer) As clsCenaLuzka
        Dim rows() As DataRow
        Select Case TypLuzka
            ' Only this type is also matched on Pocet; for the other two types the count argument
            ' is ignored and the first row for the room price is used.
            Case TypyLuzek.Neobsazene
                rows = SharedDataTable.Select("IDCenyPokoju=" & clsSQLDatabase.NotNullFiltr(CenaPokoje.ID) & " AND IDkTypyLuzek='N' AND Pocet=" & clsSQLDatabase.NotNullFiltr(Pocet))
            Case TypyLuzek.Pristylka
                rows = SharedDataTable.Select("IDCenyPokoju=" & clsSQLDatabase.NotNullFiltr(CenaPokoje.ID) & " AND IDkTypyLuzek='P'")
            Case TypyLuzek.Standardni
                rows = SharedDataTable.Select("IDCenyPokoju=" & clsSQLDatabase.NotNullFiltr(CenaPokoje.ID) & " AND IDkTypyLuzek='S'")
            Case Else
                ' Any other enum value throws ArgumentException instead of returning Nothing.
                Throw New ArgumentException("Neznámý typ lůžka")
        End Select

        If rows.Count < 1 Then
            Return Nothing
        Else
            Return GetItem(rows(0)("ID"))
        End If
    End Function

    ''' <summary>
    ''' The bed prices of one room price. One collection is kept per room price and brought to the
    ''' shared table's current rows on every call, so bed prices added later appear in it.
    ''' </summary>
    Public Shared Function DejCenyLuzekNaPokoji(ByVal CenaPokoje As clsCenaPokoje) As colCenyLuzek
        ' The lock makes the check, the add and the refresh one step, so concurrent callers cannot
        ' add the same key twice or refresh the same collection at once. A new entry starts on an
        ' empty clone of the table's schema.
        SyncLock mCenyLuzekNaPokoji
            If Not mCenyLuzekNaPokoji.ContainsKey(CenaPokoje) Then
                mCenyLuzekNaPokoji.Add(CenaPokoje, New colCenyLuzek(SharedDataTable.Clone))
            End If
            mCenyLuzekNaPokoji(CenaPokoje).Prizpusob(From Radek As DataRow In SharedDataTable.Select("IDCenyPokoju=" & clsSQLDatabase.NotNullFiltr(CenaPokoje.ID)) Select GetItem(Radek("ID")))
            Return mCenyLuzekNaPokoji(CenaPokoje)
        End SyncLock
    End Function

    Public Shared Function DejTabulkuAktualnichCenLuzekKDatu(ByVal Datum As Date) As DataTable
        Return HotelDB.DejTabulkuAktualnichCenLuzekData(Datum)
    End Function

    Public Shared Function DejCenyLuzek2(ByVal CenovaSkupina As clsCenovaSkupina, ByVal TypOsoby As clsTypOsoby, ByVal Tabulka As DataTable) As DataRow()
        Dim tabulka_prislusnych_cen = Tabulka
        Dim radky_cen = tabulka_prislusnych_cen.Select("IDCenoveSkupiny=" & clsSQLDatabase.NotNullFiltr(CenovaSkupina.ID) & " AND IDTypyOsob=" & clsSQLDatabase.NotNullFiltr(TypOsoby.ID))

        ' No match gives Nothing, not an empty array, so callers must check for Nothing before
        ' iterating.
        If radky_cen.Length = 0 Then
            Return Nothing
        Else
            Return radky_cen
        End If
    End Function

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class
