' Provides a view of allotment capacity blocks from the shared table, filtered by one allotment or
' by overlap with a date range. The range can be changed later, and the filtered rows can be
' copied to a separate DataTable.
Imports cz.solrovan.common

Public Class vcolAllotmentyKapacitaBlok
    Inherits ViewBasedCollection(Of clsAllotmentyKapacitaBlok, Long)

    Private mZacatek As Date
    Private mKonec As Date

    Public Sub New(ByVal RowFilter As String, ByVal Sort As String)
        MyBase.New(RowFilter, Sort)
    End Sub

    Public Sub New(ByVal Zacatek As Date, ByVal Konec As Date)
        ' Keeps rows that overlap the range, bounds included. For the range day 1 to 10, a block
        ' from day 5 to 20 is kept and one from day 11 to 15 is not.
        MyBase.New("Konec>=" & clsSQLDatabase.NotNullFiltr(Zacatek) & " AND Zacatek<=" & clsSQLDatabase.NotNullFiltr(Konec) & "", "Zacatek, Konec DESC")
        mZacatek = Zacatek
        mKonec = Konec
    End Sub

    Public Sub New(ByVal Allotment As clsAllotment)
        MyBase.New("IDAllotmenty = " & Allotment.ID & " ", "Zacatek, Konec DESC")
    End Sub

    Public Sub NastavData(ByVal Zacatek As Date, ByVal Konec As Date)
        ' The filter is rebuilt only when a bound changes, and it replaces any previous filter,
        ' including one set by the allotment constructor.
        If mZacatek <> Zacatek Or mKonec <> Konec Then
            mZacatek = Zacatek
            mKonec = Konec
            mView.RowFilter = "Konec>=" & clsSQLDatabase.NotNullFiltr(Zacatek) & " AND Zacatek<=" & clsSQLDatabase.NotNullFiltr(Konec) & " "
        End If
    End Sub

    Public Function ToTable(ByVal Filtr As String) As DataTable
        Dim CelyFiltr As String = mView.RowFilter
        ' An extra filter is ANDed with the current one, so A and B give "(A) AND  (B)".
        If Filtr <> "" Then
            If CelyFiltr <> "" Then CelyFiltr = "(" & CelyFiltr & ") AND "
            CelyFiltr = CelyFiltr & " (" & Filtr & ")"
        End If
        Dim dv As New DataView(TableBasedCollection(Of clsAllotmentyKapacitaBlok, Long).SharedDataTable, CelyFiltr, mView.Sort, mView.RowStateFilter)
        Return dv.ToTable()
    End Function

End Class
