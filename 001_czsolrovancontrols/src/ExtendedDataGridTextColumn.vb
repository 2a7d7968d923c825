Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

''' <summary>
''' Text column with two optional extra bindings. BackgroundBinding colours each cell's TextBlock,
''' and VisibilityBinding shows or hides the whole column through the nested Notifier, in the same
''' way as DataGridButtonColumn.
''' </summary>
Public Class ExtendedDataGridTextColumn
    Inherits DataGridTextColumn

    Private ReadOnly mNotifier As New Notifier
    Private mVisibilityBinding As Binding
    Private mBackgroundBinding As Binding
    ''' <summary>
    ''' Holds the TextBlock of the most recently generated cell and is reassigned on every
    ''' GenerateElement call.
    ''' </summary>
    Private mTextBlock As TextBlock

    Public Sub New()
        AddHandler mNotifier.PropertyChanged, AddressOf Me.ToggleVisibility
    End Sub

    Protected Overrides Function GenerateElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As System.Windows.FrameworkElement
        Try
            ' BackgroundBinding is read here for each cell, so it only affects cells generated
            ' after it is set.
            Dim lElement = MyBase.GenerateElement(cell, dataItem)
            mTextBlock = TryCast(lElement, TextBlock)
            If Not mTextBlock Is Nothing Then
                If Not mBackgroundBinding Is Nothing Then
                    ' A margin of -1 on each side pushes the TextBlock one unit past both cell
                    ' edges so its background fills the width. The padding (3 left, 10 right)
                    ' keeps the text inset from those edges.
                    mTextBlock.Margin = New Thickness(-1, 0, -1, 0)
                    mTextBlock.Padding = New Thickness(3, 0, 10, 0)
                    mTextBlock.SetBinding(TextBlock.BackgroundProperty, mBackgroundBinding)
                End If
            End If
            Return lElement
        Catch ex As Exception
            ' Any exception is logged through common.clsLogError, and the function then ends
            ' without a Return, so that cell gets Nothing.
            common.clsLogError.LogError(ex)
        End Try
    End Function

    ''' <summary>
    ''' The binding goes only to the notifier. Unlike in DataGridButtonColumn, no cell binds to it;
    ''' only the Visibility of the whole column follows it.
    ''' </summary>
    Public Property VisibilityBinding As Binding
        Set(value As Binding)
            mVisibilityBinding = value
            mNotifier.SetBinding(Notifier.MyVisibilityProperty, mVisibilityBinding)
        End Set
        Get
            Return mVisibilityBinding
        End Get
    End Property

    ''' <summary>
    ''' Prehozeni viditelnosti sloupce podle notifikatoru
    ''' </summary>
    Private Sub ToggleVisibility(sender As Object, e As PropertyChangedEventArgs)
        ' Acts only on the "Visibility" name raised by the notifier and copies the notifier's
        ' current value onto the column.
        If e.PropertyName = "Visibility" Then
            Visibility = mNotifier.MyVisibility
        End If
    End Sub

    ''' <summary>
    ''' Only stored here; GenerateElement applies it to cells built afterwards.
    ''' </summary>
    Public Property BackgroundBinding As Binding
        Set(value As Binding)
            mBackgroundBinding = value
        End Set
        Get
            Return mBackgroundBinding
        End Get
    End Property

    ''' <summary>
    ''' Same helper as in DataGridButtonColumn: MyVisibility is the binding target, and its change
    ''' callback raises PropertyChanged named "Visibility".
    ''' </summary>
    Private Class Notifier
        Inherits FrameworkElement
        Implements INotifyPropertyChanged
        Public Shared ReadOnly MyVisibilityProperty As DependencyProperty = DependencyProperty.Register("MyVisibility", GetType(Visibility), GetType(Notifier), New PropertyMetadata(AddressOf MyVisibilityChanged))
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Private Sub OnNeDPPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            RaiseEvent PropertyChanged(sender, e)
        End Sub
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
                ' Raising "Visibility" here is what reaches ToggleVisibility in the outer column.
                lValue.OnNeDPPropertyChanged(lValue, New PropertyChangedEventArgs("Visibility"))
            End If
        End Sub
    End Class
End Class
