' A TextBox for filter text that sets IsFiltering whenever the text is more than empty or a lone
' "*". When a mouse click gives it focus and nothing is selected, the caret moves to just before
' the last "*". PreviewMouseDown records whether the click is focusing the box, and PreviewMouseUp
' acts on that record.
Imports System.Windows.Automation.Peers
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows

Public Class GarmeNixFilterTextBox
    Inherits TextBox

    ''' <summary>
    ''' True only when the most recent mouse-down arrived while the box was unfocused.
    ''' </summary>
    Private mClickToFocus As Boolean

    Public Shared ReadOnly IsFilteringProperty As DependencyProperty = DependencyProperty.Register("IsFiltering", GetType(Boolean), GetType(GarmeNixFilterTextBox), New FrameworkPropertyMetadata(False))

    <ComponentModel.Category("GarmeNix")> _
    Public Property IsFiltering As Boolean
        Get
            Return CType(GetValue(IsFilteringProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsFilteringProperty, value)
        End Set
    End Property
    Public Sub New()

        MyBase.New()
        mClickToFocus = False
    End Sub

    Private Sub TextBox_PreviewMouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles Me.PreviewMouseUp
        Dim t = TryCast(sender, TextBox)
        ' For example, clicking into an unfocused box holding "abc*" puts the caret at index 3,
        ' before the "*".
        If mClickToFocus And Me.SelectedText.Length = 0 And Me.Text.Contains("*") Then
            ' Odfiltrujeme hodnoty v textboxu, jen první část, před znakem '*'
            Dim pos = CType(Me.Text.LastIndexOf("*"), Short)
            Me.Select(pos, 0)
        End If
    End Sub

    Private Sub TextBox_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseDown
        If Not TryCast(sender, TextBox).IsFocused Then
            mClickToFocus = True
        Else
            mClickToFocus = False
        End If

    End Sub

    Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
        MyBase.OnTextChanged(e)

        'Nastavení, zda se jedná o filtry, doplněné wildcardem - '*'
        If String.IsNullOrEmpty(Me.Text) OrElse Me.Text = "*" Then
            IsFiltering = False
        Else
            IsFiltering = True
        End If
    End Sub
End Class
