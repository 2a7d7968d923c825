' Collection of letter templates for stays, built from a data table by the base class.
Imports cz.solrovan.sys


Public Class colUbytovaciDopisySablony
    Inherits colDopisySablony

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

    ''' <summary>
    ''' Reports the item type, clsUbytovaciDopisSablona.
    ''' </summary>
    Public Shared ReadOnly Property GetItemType() As Type
        Get
            Return GetType(clsUbytovaciDopisSablona)
        End Get
    End Property
End Class
