' A filtered view of meter readings: the Friend constructor limits it to one meter, newest
' DatumOdectu first with Zadano breaking ties, while the public one takes any filter and sort.
Imports cz.solrovan.common
Public Class vcolElektromeryOdecty
    Inherits ViewBasedCollection(Of clsElektromerOdecet, Integer)

#Region " Konstruktory "
    Public Sub New(RowFiltr As String, Sort As String)
        MyBase.New(RowFiltr, Sort)
    End Sub
    Friend Sub New(Elektromer As clsElektromer)
        MyBase.New("IDElektromery=" & Elektromer.ID, NameOf(clsElektromerOdecet.DatumOdectu) & " DESC, " & NameOf(clsElektromerOdecet.Zadano) & " DESC")
    End Sub
#End Region 'Konstruktory

End Class
