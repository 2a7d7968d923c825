''' <summary>
''' Integer-keyed collection of clsObjednavka built from a DataTable. It also exposes SystemDB's
''' query for creating a new order.
''' </summary>
Public Class colObjednavky
    Inherits cz.solrovan.common.TableBasedCollection(Of clsObjednavka, Integer)

    Public Shared Function DotazProVytvoreniNoveObjednavky() As String
        Return SystemDB.DotazProVytvoreniNoveObjednavky
    End Function


#Region " Konstruktory "
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

#End Region
End Class
