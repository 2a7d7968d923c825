''' <summary>
''' Typed TableBasedCollection of clsLOCKlient with Integer, built from a given DataTable.
''' </summary>
Public Class colLOCKlienti
    Inherits cz.solrovan.common.TableBasedCollection(Of clsLOCKlient, Integer)
    ''' <summary>
    ''' Does no setup of its own beyond the base constructor.
    ''' </summary>
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
