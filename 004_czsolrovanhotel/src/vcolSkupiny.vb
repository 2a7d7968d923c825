' A filtered, sorted view over the shared group table, either for one order or for a date window
' that can be moved later. Each filter is applied to the view with NotNullFiltr. A colSkupiny is
' also constructed with the same condition formatted by NotNull, and then dropped. The window
' variants do that construction on a logged background thread.
Imports cz.solrovan.common

Public Class vcolSkupiny
    Inherits ViewBasedCollection(Of clsSkupina, Integer)
    Private mZacatek As Date
    Private mKonec As Date

    ''' <summary>
    ''' The order's groups that are not cancelled, loaded from the database first.
    ''' </summary>
    Public Sub New(Objednavka As cz.solrovan.sys.clsObjednavka)
        MyBase.New("IDObjednavky=" & clsSQLDatabase.NotNullFiltr(Objednavka.ID) & " AND Zruseno IS NULL", "Zacatek, Konec DESC")
        Dim Nacteni As New colSkupiny("IDObjednavky=" & clsSQLDatabase.NotNull(Objednavka.ID) & " AND Zruseno IS NULL")
    End Sub
    Public Sub New(Zacatek As Date, Konec As Date)
        ' This is an overlap test: with a window from day 10 to day 20, a group from day 5 to 12
        ' matches and one from day 21 to 25 does not.
        MyBase.New("Konec>=" & clsSQLDatabase.NotNullFiltr(Zacatek) & _
                   " AND Zacatek<=" & clsSQLDatabase.NotNullFiltr(Konec) & _
                   " AND Zruseno IS NULL", "Zacatek, Konec DESC")
        mZacatek = Zacatek
        mKonec = Konec
        clsLogError.RunAsLoggedBackgroundThread( _
            Sub()
                Dim Nacteni As New colSkupiny( _
                    "Konec>=" & clsSQLDatabase.NotNull(mZacatek) & _
                    " AND Zacatek<=" & clsSQLDatabase.NotNull(mKonec) & _
                    " AND Zruseno IS NULL")
            End Sub)
    End Sub
    Public Sub NastavData(Zacatek As Date, Konec As Date)
        ' Only a changed bound refilters and reloads. The background work reads mZacatek and
        ' mKonec when it runs, so it uses the latest window.
        If mZacatek <> Zacatek Or _
           mKonec <> Konec Then
            mZacatek = Zacatek
            mKonec = Konec
            mView.RowFilter = _
                "Konec>=" & clsSQLDatabase.NotNullFiltr(Zacatek) & _
                " AND Zacatek<=" & clsSQLDatabase.NotNullFiltr(Konec) & _
                " AND Zruseno IS NULL"
            clsLogError.RunAsLoggedBackgroundThread( _
                Sub()
                    Dim Nacteni As New colSkupiny( _
                            "Konec>=" & clsSQLDatabase.NotNull(mZacatek) & _
                            " AND Zacatek<=" & clsSQLDatabase.NotNull(mKonec) & _
                            " AND Zruseno IS NULL")
                End Sub)
        End If
    End Sub
    Public Function ToTable(Filtr As String) As DataTable
        Dim mFiltr As String = mView.RowFilter
        ' An extra filter is ANDed with the current one, giving "(current) AND  (extra)"; an empty
        ' extra filter leaves the current filter alone. The copy keeps the view's sort and
        ' row-state filter.
        If Filtr <> "" Then
            If mFiltr <> "" Then mFiltr = "(" & mFiltr & ") AND "
            mFiltr = mFiltr & " (" & Filtr & ")"
        End If
        Dim MyView As New DataView(SharedDataTable, mFiltr, mView.Sort, mView.RowStateFilter)
        Return MyView.ToTable
    End Function

End Class
