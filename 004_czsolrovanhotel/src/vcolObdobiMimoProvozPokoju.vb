' Filtered, Zacatek-sorted views over the out-of-service periods.
Imports cz.solrovan.common
Imports cz.solrovan.common.clsSQLDatabase
Public Class vcolObdobiMimoProvozPokoju
    Inherits ViewBasedCollection(Of clsObdobiMimoProvozPokoje, Integer)

    Public Sub New(ByVal RowFilter As String, ByVal Sort As String)
        MyBase.New(RowFilter, Sort)
    End Sub

    Friend Sub New(Pokoj As clsPokoj)
        ' Shows one room's active periods in order of start.
        MyBase.New("Zruseno IS NULL AND IDPokoje=" & NotNullFiltr(Pokoj.ID), "Zacatek")
    End Sub

    Friend Sub New()
        ' "0=1" is never true, so this view starts empty.
        MyBase.New("0=1", "Zacatek")
    End Sub

End Class
