Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Sloupec data gridu, ktery zobrazuje agregovana data
''' </summary>
Public Class DataGridAggregateColumn
    Inherits DataGridTemplateColumn
    Implements cz.solrovan.sys.BindingColumn

    ''' <summary>
    ''' Backing store for the Binding property; GenerateElement below does not read it.
    ''' </summary>
    Private mBinding As Windows.Data.Binding
    ''' <summary>
    ''' Passes straight to DataGridTemplateColumn, so each cell is built from the column's
    ''' CellTemplate.
    ''' </summary>
    Protected Overrides Function GenerateElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As System.Windows.FrameworkElement
        Return MyBase.GenerateElement(cell, dataItem)
    End Function

    ''' <summary>
    ''' Implements sys.BindingColumn.Binding by reading and writing mBinding with no checks, so
    ''' Nothing is accepted.
    ''' </summary>
    Public Property Binding As Windows.Data.Binding Implements sys.BindingColumn.Binding
        Get
            Return mBinding
        End Get
        Set(value As Windows.Data.Binding)
            mBinding = value
        End Set
    End Property
End Class
