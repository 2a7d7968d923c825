' Shift views for one terminal, optionally after a date. Each constructor also builds a
' colHotovostPokladny with a matching filter.
Imports cz.solrovan.common

Public Class vcolSmeny
    Inherits common.ViewBasedCollection(Of clsSmena, Integer)

    Friend Sub New(ByVal IDTerminaly As Short)
        ' This constructor sorts by Zmeneno. The dated constructor sorts by Zadano and keeps only
        ' later entries.
        MyBase.New("IDTerminaly=" & IDTerminaly, "Zmeneno DESC")
        Dim lKolHotovPok As New colHotovostPokladny("IDTerminaly=" & clsSQLDatabase.NotNull(IDTerminaly))
    End Sub

    Friend Sub New(IDTerminaly As Short, Od As Date)
        MyBase.New("IDTerminaly=" & IDTerminaly & " AND Zadano>" & clsSQLDatabase.NotNullFiltr(Od), "Zadano DESC")
        Dim lKolHotovPok As New colHotovostPokladny("IDTerminaly=" & clsSQLDatabase.NotNull(IDTerminaly) & " AND Zadano> " & clsSQLDatabase.NotNull(Od))
    End Sub

End Class
