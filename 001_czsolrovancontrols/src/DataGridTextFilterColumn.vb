Imports System.Windows
Imports System.Windows.Controls

Public Class DataGridTextFilterColumn
    Inherits DataGridTextColumn

    ''' <summary>
    ''' Boolean dependency property with no change callback and a default of False. The class itself
    ''' only stores it, and as a dependency property it can be bound or read from styles such as the
    ''' header style.
    ''' </summary>
    Public Shared ReadOnly PovolitFiltrProperty As DependencyProperty = DependencyProperty.Register("PovolitFiltr", GetType(Boolean), GetType(DataGridTextFilterColumn), New FrameworkPropertyMetadata(CType(Nothing, PropertyChangedCallback)))

    Public Sub New()
        MyBase.New()
        ' The header style is looked up once, at construction. Application.Current must already
        ' exist, and a missing key leaves HeaderStyle as Nothing.
        Me.HeaderStyle = CType(Application.Current.TryFindResource("DataGridTextFilterColumnHeaderStyle"), Style)
    End Sub

    Public Property PovolitFiltr() As Boolean
        Get
            Return GetValue(PovolitFiltrProperty)
        End Get
        Set(value As Boolean)
            SetValue(PovolitFiltrProperty, value)
        End Set
    End Property

End Class
