' A templated money input that wraps the TextBox named PART_TypeTextBox and exposes a nullable
' decimal Value, two-way by default. OnApplyTemplate hooks handlers to that inner box. These
' handlers clear Value when the text is empty, and when the box loses focus with a validation
' error and non-empty text, they return focus to the box. They also select all text on the first
' click after focus or on arrival by Tab. TextAlignment is forwarded to the inner box on change.
' ZobrazovanaMena (default "Kč") and PocetDesetMist (default 0) are only stored here.
Imports System.Windows.Automation.Peers
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows
Imports System.ComponentModel

''' <summary>
''' Declares the template part that OnApplyTemplate looks up by this name.
''' </summary>
<TemplatePart(Name:=GarmeNixMoneyTextBox.PART_TypeTextBox, Type:=GetType(TextBox))>
Public Class GarmeNixMoneyTextBox
    Inherits System.Windows.Controls.UserControl

    Friend Const PART_TypeTextBox As String = "PART_TypeTextBox"

    Private mTextBox As TextBox

    Public Shared ReadOnly TextAlignmentProperty As DependencyProperty = DependencyProperty.Register("TextAlignment", GetType(TextAlignment), GetType(GarmeNixMoneyTextBox), _
        New FrameworkPropertyMetadata(TextAlignment.Right, AddressOf OnTextAlignmentChanged))


    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Decimal?), GetType(GarmeNixMoneyTextBox), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    Public Shared ReadOnly ZobrazovanaMenaProperty As DependencyProperty =
      DependencyProperty.Register("ZobrazovanaMena", GetType(String), GetType(GarmeNixMoneyTextBox),
                                  New PropertyMetadata("Kč"))

    Public Shared ReadOnly PocetDesetMistProperty As DependencyProperty =
      DependencyProperty.Register("PocetDesetMist", GetType(Integer), GetType(GarmeNixMoneyTextBox),
                                  New PropertyMetadata(0))


    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(GarmeNixMoneyTextBox), _
                New FrameworkPropertyMetadata(GetType(GarmeNixMoneyTextBox)))
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Private mFocus As Boolean = False

    Private mMouseUp As Boolean = False


    Private mMouseDown As Boolean = False

    ''' <summary>
    ''' Handlers are removed from the previous part before the new one is hooked. Re-templating then
    ''' leaves no handlers on a discarded TextBox and no double subscriptions.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()

        ' Remove event handlers from old instance
        If mTextBox IsNot Nothing Then
            RemoveHandler mTextBox.PreviewTextInput, AddressOf mTypeTextBox_PreviewTextInput
            RemoveHandler mTextBox.LostFocus, AddressOf OnTextBoxLostFocus
            RemoveHandler mTextBox.TextChanged, AddressOf onTextChanged
            RemoveHandler mTextBox.GotFocus, AddressOf onTextBoxFocus
            RemoveHandler mTextBox.PreviewMouseUp, AddressOf onTextBoxPreviewMouseUp
            RemoveHandler mTextBox.GotKeyboardFocus, AddressOf onTextBoxGotKeyboardFocus
        End If
        ' Get new instance
        mTextBox = CType(GetTemplateChild(PART_TypeTextBox), TextBox)
        If mTextBox IsNot Nothing Then
            AddHandler mTextBox.PreviewTextInput, AddressOf mTypeTextBox_PreviewTextInput
            AddHandler mTextBox.LostFocus, AddressOf OnTextBoxLostFocus
            AddHandler mTextBox.TextChanged, AddressOf onTextChanged
            AddHandler mTextBox.GotFocus, AddressOf onTextBoxFocus
            AddHandler mTextBox.PreviewMouseUp, AddressOf onTextBoxPreviewMouseUp
            AddHandler mTextBox.GotKeyboardFocus, AddressOf onTextBoxGotKeyboardFocus

            ' Padding is copied once when the template is applied. Later Padding changes are not
            ' forwarded here.
            mTextBox.Padding = Padding
        End If
    End Sub

    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)
    End Sub


    <Category("GarmeNix")> _
    Public Property Value As Decimal?
        Get
            Dim v As Object
            v = MyBase.GetValue(GarmeNixMoneyTextBox.ValueProperty)
            ' An unset value comes back as Nothing rather than failing the unboxing.
            If v Is Nothing Then
                Return Nothing
            End If
            Return CType(v, Decimal?)
        End Get
        Set(value As Decimal?)
            SetValue(GarmeNixMoneyTextBox.ValueProperty, value)
        End Set
    End Property

    <ComponentModel.Category("GarmeNix")>
    Public Property TextAlignment As TextAlignment
        Get
            Return CType(GetValue(GarmeNixMoneyTextBox.TextAlignmentProperty), TextAlignment)
        End Get
        Set(value As TextAlignment)
            SetValue(GarmeNixMoneyTextBox.TextAlignmentProperty, value)
        End Set
    End Property

    <Category("GarmeNix")>
    Public Property ZobrazovanaMena As String
        Get
            Return CStr(GetValue(ZobrazovanaMenaProperty))
        End Get
        Set(value As String)
            SetValue(ZobrazovanaMenaProperty, value)
        End Set
    End Property

    <Category("GarmeNix")>
    Public Property PocetDesetMist As Integer
        Get
            Return CInt(GetValue(PocetDesetMistProperty))
        End Get
        Set(value As Integer)
            SetValue(PocetDesetMistProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Before the template is applied, mTextBox is Nothing and the new alignment is not passed on.
    ''' </summary>
    Private Shared Sub OnTextAlignmentChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim tMoneyTextBox As GarmeNixMoneyTextBox
        tMoneyTextBox = CType(d, GarmeNixMoneyTextBox)

        If Not tMoneyTextBox.mTextBox Is Nothing Then
            tMoneyTextBox.mTextBox.TextAlignment = DirectCast(e.NewValue, TextAlignment)
        End If
    End Sub

    ''' <summary>
    ''' On a validation error, empty text clears Value. Any other text gets focus back through the
    ''' dispatcher at Input priority, so the call runs after the current focus change has finished.
    ''' </summary>
    Private Sub OnTextBoxLostFocus(sender As Object, e As RoutedEventArgs)
        If System.Windows.Controls.Validation.GetHasError(Me.mTextBox) Then
            If mTextBox.Text = "" Then
                Value = Nothing
            Else
                Me.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input, New Func(Of Boolean)(Function() DirectCast(e.OriginalSource, IInputElement).Focus()))
            End If

        End If
    End Sub

    ''' <summary>
    ''' Preview input runs before the typed character is inserted, so this checks the text as it was
    ''' before the keystroke.
    ''' </summary>
    Private Sub mTypeTextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        If mTextBox.Text = "" Then
            Value = Nothing
        End If
    End Sub

    Private Shared Sub Value_Changed(ByVal d As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim mBox As GarmeNixMoneyTextBox = CType(d, GarmeNixMoneyTextBox)
    End Sub
    ''' <summary>
    ''' Both branches mark TextChanged handled, so it does not bubble to ordinary handlers higher in
    ''' the tree.
    ''' </summary>
    Private Sub onTextChanged(sender As Object, e As TextChangedEventArgs)
        If mTextBox.Text = "" AndAlso Not Value.HasValue Then
            Value = Nothing
            e.Handled = True
        Else
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Flags that the next mouse-up should select all, since the click that gave focus would
    ''' otherwise just place the caret.
    ''' </summary>
    Private Sub onTextBoxFocus(sender As Object, e As RoutedEventArgs)
        mFocus = True
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Only the first mouse-up after gaining focus selects all. Later clicks position the caret
    ''' normally.
    ''' </summary>
    Private Sub onTextBoxPreviewMouseUp(sender As Object, e As MouseButtonEventArgs)
        If mFocus Then
            CType(sender, TextBox).SelectAll()
            mFocus = False
        End If
    End Sub

    ''' <summary>
    ''' Focus reached by Tab selects all at once and clears mFocus, so a later mouse-up does not
    ''' select all again.
    ''' </summary>
    Private Sub onTextBoxGotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
        If e.KeyboardDevice.IsKeyDown(Key.Tab) Then
            CType(sender, TextBox).SelectAll()
            mFocus = False
        End If
    End Sub

End Class
