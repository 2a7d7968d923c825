''' <summary>
''' Typed collection of clsLOCOdberAPohledavka items keyed by Guid, built from a DataTable.
''' </summary>
Public Class colLOCOdberyAPohledavky
    Inherits cz.solrovan.common.TableBasedCollection(Of clsLOCOdberAPohledavka, System.Guid)
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
