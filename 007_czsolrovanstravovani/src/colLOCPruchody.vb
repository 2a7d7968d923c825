' Collection of clsLOCPruchod items keyed by Guid, built from a DataTable.
Imports cz.solrovan.common
Public Class colLOCPruchody
    Inherits TableBasedCollection(Of clsLOCPruchod, Guid)

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
