' Filtered views over the shared collection of stays (clsUbytovani). Each constructor builds a row
' filter and a sort order for the base view. Date filters treat stays as overlapping a period when
' Zacatek < DatumDo and Konec > DatumOd. ZmenObdobi, MinZacatek, MaxKonec and ToTable then work on
' the same mView.
Imports cz.solrovan.common

Public Class vcolUbytovani
    Inherits ViewBasedCollection(Of clsUbytovani, Integer)

    Friend Sub New()
        ' "1=0" gives an empty view whose filter can be replaced later.
        MyBase.New("1=0", "")
    End Sub

    Friend Sub New(ByVal Skupina As clsSkupina, ByVal PouzeBezPokoju As Boolean)
        ' With PouzeBezPokoju set, only stays that have a start but no room yet are kept.
        MyBase.New("IDSkupiny=" & Skupina.ID & " AND Zruseno IS NULL " & If(PouzeBezPokoju, " AND (IDPokoje IS NULL AND Zacatek IS NOT NULL)", ""), "ID")
    End Sub

    Public Sub New(ByVal Skupina As clsSkupina, ByVal PoradiPokojeSkupina As Integer)
        ' A positive order number is matched exactly (2 gives "PoradiPokojeSkupina=2"). Zero or a
        ' negative number selects stays with no order set.
        MyBase.New("IDSkupiny=" & Skupina.ID & " AND Zruseno IS NULL AND PoradiPokojeSkupina" & IIf(PoradiPokojeSkupina > 0, "=" & PoradiPokojeSkupina, " IS NULL"), "ID")
    End Sub

    Friend Sub New(ByVal Pokoj As clsPokoj, ByVal DatumOd As Date, ByVal DatumDo As Date)
        ' The inequalities are strict, so a stay that only touches the period does not count. For
        ' example, a stay from day 1 to day 5 against a period from day 5 to day 8 fails because
        ' Konec 5 > 5 is false.
        MyBase.New("IDPokoje=" & clsSQLDatabase.NotNullFiltr(Pokoj.ID) & " AND Zruseno IS NULL AND Zacatek<" & clsSQLDatabase.NotNullFiltr(DatumDo) & " AND Konec>" & clsSQLDatabase.NotNullFiltr(DatumOd), "Zacatek")
    End Sub

    Friend Sub New(ByVal DatumOd As Date, ByVal DatumDo As Date)
        MyBase.New("Zruseno IS NULL AND Zacatek<" & clsSQLDatabase.NotNullFiltr(DatumDo) & " AND Konec>" & clsSQLDatabase.NotNullFiltr(DatumOd), "Zacatek")
    End Sub

    ''' <summary>
    ''' Stays overlapping the period in the given blocks. ZmenObdobi later drops the block condition.
    ''' </summary>
    Friend Sub New(ByVal DatumOd As Date, ByVal DatumDo As Date, ByVal Bloky As System.Collections.ObjectModel.ObservableCollection(Of Short))
        ' An empty block list becomes "IN (-1)", so the filter stays valid SQL.
        MyBase.New("Zruseno IS NULL AND Zacatek<" & clsSQLDatabase.NotNullFiltr(DatumDo) & " AND Konec>" & clsSQLDatabase.NotNullFiltr(DatumOd) & " AND IDProvozyBlok IN (" & String.Join(",", Bloky.DefaultIfEmpty(-1)) & ")", "Zacatek")
    End Sub

    Public Sub New(ByVal Where As String, ByVal OrderBy As String)
        MyBase.New(Where, OrderBy)
    End Sub

    Friend Sub New(ByVal Zadost As clsZadost)
        MyBase.New("Zruseno IS NULL AND IDZadosti=" & clsSQLDatabase.NotNullFiltr(Zadost.ID), "Zacatek")
    End Sub

    Friend Sub ZmenObdobi(ByVal DatumOd As Date, ByVal DatumDo As Date)
        ' Replaces the whole filter, so any room, group or block condition set in the constructor
        ' is lost.
        mView.RowFilter = "Zruseno IS NULL AND Zacatek<" & clsSQLDatabase.NotNullFiltr(DatumDo) & " AND Konec>" & clsSQLDatabase.NotNullFiltr(DatumOd)
    End Sub


    Public Function MinZacatek() As Date
        ' Runs the aggregate on a copy of the filtered rows. With no matching rows Compute returns
        ' DBNull. Nothing for a Date is its default value, the smallest date.
        Dim Result As Object = mView.ToTable.Compute("MIN(Zacatek)", "Zacatek IS NOT NULL")
        If IsDBNull(Result) Then
            Return Nothing
        Else
            Return CDate(Result)
        End If
    End Function
    Public Function MaxKonec() As Date
        ' Same as MinZacatek, but takes the latest Konec; an empty view gives the default Date.
        Dim Result As Object = mView.ToTable.Compute("MAX(Konec)", "Konec IS NOT NULL")
        If IsDBNull(Result) Then
            Return Nothing
        Else
            Return CDate(Result)
        End If
    End Function

    Public Function ToTable() As DataTable
        Return mView.ToTable
    End Function

End Class
