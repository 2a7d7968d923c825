' Integer-keyed collection of clsAdresa items, built by the base class from a DataTable.
Imports cz.solrovan.common

Public Class colAdresy
    Inherits TableBasedCollection(Of clsAdresa, Integer)

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
