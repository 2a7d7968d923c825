Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

''' <summary>
''' Sloupec data gridu, ktery zobrazuje info button. Button obsahuje vazby na samotne tlacitko a jeho viditelnost
''' </summary>
Public Class DataGridButtonColumn
    Inherits DataGridBoundColumn

    ''' <summary>
    ''' Hidden FrameworkElement used as the target of VisibilityBinding. A DataGridColumn is not a
    ''' FrameworkElement, so the binding is attached here through SetBinding, and its changes come
    ''' back as PropertyChanged events.
    ''' </summary>
    Private ReadOnly _notifier As New Notifier

    Private _visibilityBinding As Binding

    ''' <summary>
    ''' The setter has two effects. The binding is kept for GenerateElement, which binds each
    ''' button's Visibility to it, and it is attached to the notifier, which drives the Visibility
    ''' of the whole column through ToggleVisibility.
    ''' </summary>
    Public Property VisibilityBinding As Binding
        Set(value As Binding)
            _visibilityBinding = value
            _notifier.SetBinding(Notifier.MyVisibilityProperty, _visibilityBinding)
        End Set
        Get
            Return _visibilityBinding
        End Get
    End Property

    ''' <summary>
    ''' Subscribes in the constructor, before any binding can be set, so the first value the
    ''' notifier receives already reaches ToggleVisibility.
    ''' </summary>
    Public Sub New()
        AddHandler _notifier.PropertyChanged, AddressOf Me.ToggleVisibility
    End Sub

    ''' <summary>
    ''' Prehozeni viditelnosti sloupce podle notifikatoru
    ''' </summary>
    Private Sub ToggleVisibility(sender As Object, e As PropertyChangedEventArgs)
        ' Reacts only to the name "Visibility", which is the name raised by
        ' Notifier.MyVisibilityChanged; the new value is read from the notifier because the event
        ' args carry no value.
        If e.PropertyName = "Visibility" Then
            Visibility = _notifier.MyVisibility
        End If
    End Sub

    ''' <summary>
    ''' Returning Nothing gives this column no editing content.
    ''' </summary>
    Protected Overrides Function GenerateEditingElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As System.Windows.FrameworkElement
        Return Nothing
    End Function

    Protected Overrides Function GenerateElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As System.Windows.FrameworkElement
        Dim lButton As New Button()
        ' The inherited column Binding becomes the button's Command, so for each row it must
        ' resolve to an ICommand.
        lButton.SetBinding(Button.CommandProperty, Binding)
        If Not VisibilityBinding Is Nothing Then lButton.SetBinding(Button.VisibilityProperty, VisibilityBinding)
        ' The style is looked up by key in application resources; if the key is missing,
        ' TryFindResource yields Nothing and the button keeps its default style.
        lButton.Style = CType(Application.Current.TryFindResource("DataGridInfoButton"), Style)
        Return lButton
    End Function

    ''' <summary>
    ''' Podtrida pro zajisteni notifikace na vazbu pro data widget
    ''' </summary>
    Private Class Notifier
        Inherits FrameworkElement
        Implements INotifyPropertyChanged
        ''' <summary>
        ''' Registered with a change callback, so each value the binding pushes in is raised as a
        ''' PropertyChanged event.
        ''' </summary>
        Public Shared ReadOnly MyVisibilityProperty As DependencyProperty = DependencyProperty.Register("MyVisibility", GetType(Visibility), GetType(Notifier), New PropertyMetadata(AddressOf MyVisibilityChanged))
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Private Sub OnNeDPPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            RaiseEvent PropertyChanged(sender, e)
        End Sub
        ''' <summary>
        ''' Only the change callback writes this property, through the private setter; the getter
        ''' converts the boxed dependency value to Visibility.
        ''' </summary>
        Public Property MyVisibility As Visibility
            Private Set(value As Visibility)
                SetValue(MyVisibilityProperty, value)
            End Set
            Get
                Return GetValue(MyVisibilityProperty)
            End Get
        End Property
        Private Shared Sub MyVisibilityChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim lValue As Notifier = TryCast(d, Notifier)
            If Not lValue Is Nothing Then
                lValue.MyVisibility = e.NewValue
                ' The notifier is the sender and "Visibility" is the property name, which is the
                ' only name ToggleVisibility checks.
                lValue.OnNeDPPropertyChanged(lValue, New PropertyChangedEventArgs("Visibility"))
            End If
        End Sub
    End Class

End Class
