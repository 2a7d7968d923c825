' A numeric entry control that edits a Decimal Value through a templated TextBox, keeps it between
' Minimum and Maximum, and steps it by Step with the up and down commands. Typed text flows from
' the text box's TextChanged into Value. Changes to Value are formatted back into Text with
' StringFormat only while mJeLostFocus is set, which is not the case between gaining keyboard
' focus and losing it. Losing focus normalizes the text and parses it back into Value. Each bound
' is coerced against the other only when it changes itself, so set Maximum before raising Minimum
' above the current Maximum.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports cz.solrovan.common
''' <summary>
''' Requires the template to supply a TextBox with this part name, which OnApplyTemplate looks up.
''' </summary>
<TemplatePart(Name:=GarmeNixNumericBox.ELEMENT_PART_TYPE_TEXTBOX, Type:=GetType(TextBox))> _
Public Class GarmeNixNumericBox
    Inherits UserControl
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Used by both the TemplatePart attribute and the GetTemplateChild lookup; a template whose
    ''' text box has another name leaves mTextBox as Nothing.
    ''' </summary>
    Friend Const ELEMENT_PART_TYPE_TEXTBOX As String = "PART_TypeTextBox"

    Private mTextBox As TextBox
    ''' <summary>
    ''' True when the text box is not being edited. SelectAllText clears it on focus or double
    ''' click, and both lost-focus handlers set it again. Value_Changed reformats Text only while it
    ''' is True, so a Value pushed by typing does not rewrite the text under the caret.
    ''' </summary>
    Private mJeLostFocus As Boolean = True
    
#Region "Dependency properties definitions"
    'tohle je potřeba pouze pro read only properties
    'Upcommand and Downcommand je potřeba pro přeposílání příkazů pro nahoru a dolu (pokud chcete nějak ovlivňovat jejich běh pokuste se o nastavování CanExecut)
    Private Shared ReadOnly UpCommandPropertyKey As DependencyPropertyKey = _
        DependencyProperty.RegisterReadOnly("UpCommand", GetType(ICommand), GetType(GarmeNixNumericBox), _
        New FrameworkPropertyMetadata(Nothing))
    ''' <summary>
    ''' Zajišťuje možnost pomocí command receptor automaticky detekovat CanExecute (nastavování stylu disabled)
    ''' </summary>
    Public Shared ReadOnly UpCommandProperty As DependencyProperty = UpCommandPropertyKey.DependencyProperty
    Private Shared ReadOnly DownCommandPropertyKey As DependencyPropertyKey = _
        DependencyProperty.RegisterReadOnly("DownCommand", GetType(ICommand), GetType(GarmeNixNumericBox), _
        New FrameworkPropertyMetadata(Nothing))
    ''' <summary>
    ''' Zajišťuje možnost pomocí command receptor automaticky detekovat CanExecute (nastavování stylu disabled)
    ''' </summary>
    Public Shared ReadOnly DownCommandProperty As DependencyProperty = DownCommandPropertyKey.DependencyProperty

    ''' <summary>
    ''' The default "0" matches the default Value 0 formatted with the default StringFormat "0".
    ''' </summary>
    Public Shared ReadOnly TextProperty As DependencyProperty = _
        DependencyProperty.Register("Text", GetType(String), GetType(GarmeNixNumericBox), _
        New PropertyMetadata("0", AddressOf Text_Changed))
    Public Shared ReadOnly StringFormatProperty As DependencyProperty = _
        DependencyProperty.Register("StringFormat", GetType(String), GetType(GarmeNixNumericBox), _
        New PropertyMetadata("0", AddressOf StringFormat_Changed))
    Public Shared ReadOnly TextAlignmentProperty As DependencyProperty = _
      DependencyProperty.Register("TextAlignment", GetType(System.Windows.TextAlignment), _
      GetType(GarmeNixNumericBox), New FrameworkPropertyMetadata(TextAlignment.Right, AddressOf OnTextAlignmentChanged))
    Public Shared ReadOnly SelectAllOnFocusProperty As DependencyProperty = _
      DependencyProperty.Register("SelectAllOnFocus", GetType(Boolean), _
      GetType(GarmeNixNumericBox), New FrameworkPropertyMetadata(True))
    ''' <summary>
    ''' Each bound is coerced only against the other's value at the moment of its own change, and
    ''' zmenaMinima and zmenaMaxima re-coerce Value, not the other bound. With the defaults 0 and
    ''' 100, setting Minimum to 200 and then Maximum to 500 leaves Minimum at 100.
    ''' </summary>
    Public Shared ReadOnly MinimumProperty As DependencyProperty = DependencyProperty.Register("Minimum", GetType(Decimal), GetType(GarmeNixNumericBox), _
               New FrameworkPropertyMetadata(0D, AddressOf zmenaMinima, AddressOf coerceMinimum))
    Public Shared ReadOnly MaximumProperty As DependencyProperty = DependencyProperty.Register("Maximum", GetType(Decimal), GetType(GarmeNixNumericBox), _
               New FrameworkPropertyMetadata(100D, AddressOf zmenaMaxima, AddressOf coerceMaximum))
    Public Shared ReadOnly StepProperty As DependencyProperty = DependencyProperty.Register("Step", GetType(Decimal), GetType(GarmeNixNumericBox), _
               New PropertyMetadata(1D))
    ''' <summary>
    ''' Binds two-way by default, so a binding on Value receives every change made by typing, by the
    ''' step commands or by clamping. CoerceValue2 keeps the effective value inside Minimum and
    ''' Maximum.
    ''' </summary>
    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Decimal), GetType(GarmeNixNumericBox), _
               New FrameworkPropertyMetadata(0D, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf Value_Changed, AddressOf CoerceValue2))
    Public Shared ReadOnly UpDownProperty As DependencyProperty = DependencyProperty.Register("UpDown", GetType(Boolean), GetType(GarmeNixNumericBox), _
               New PropertyMetadata(True))
    Public Shared ReadOnly MaxLengthProperty As DependencyProperty = DependencyProperty.Register("MaxLength", GetType(Integer), GetType(GarmeNixNumericBox), _
               New PropertyMetadata(Integer.MaxValue))
    Public Shared ReadOnly SchovavatSipkyProperty As DependencyProperty = DependencyProperty.Register("SchovavatSipky", GetType(Boolean), GetType(GarmeNixNumericBox), _
               New FrameworkPropertyMetadata(False))
    Public Shared ReadOnly SchovatNulyProperty As DependencyProperty = DependencyProperty.Register("SchovatNuly", GetType(Boolean), GetType(GarmeNixNumericBox), _
          New FrameworkPropertyMetadata(False, AddressOf SchovatNuly_Changed))
#End Region
    ''' <summary>
    ''' Points the default style key at this type, so the theme style and template defined for
    ''' GarmeNixNumericBox are used.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(GarmeNixNumericBox), _
          New FrameworkPropertyMetadata(GetType(GarmeNixNumericBox)))
    End Sub

    Public Sub New()
        ' Read-only command properties can only be set through their keys. Each instance gets its
        ' own pair of commands, which wrap the step methods at the end of the class.
        Me.SetValue(GarmeNixNumericBox.UpCommandPropertyKey, New clsGenericCommand(AddressOf btnIncreaseValue_Execute))
        Me.SetValue(GarmeNixNumericBox.DownCommandPropertyKey, New clsGenericCommand(AddressOf btnDecreaseValue_Execute))
    End Sub
    ''' <summary>
    ''' Připojení eventhandle k potřebným eventům textboxu
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        ' Detaches from the text box of any earlier template first, so applying a template again
        ' does not leave the old part wired or attach the handlers twice.
        If Not mTextBox Is Nothing Then
            RemoveHandler mTextBox.PreviewMouseLeftButtonDown, AddressOf SelectivelyIgnoreMouseButton 
            RemoveHandler mTextBox.GotKeyboardFocus, AddressOf SelectAllText
            RemoveHandler mTextBox.MouseDoubleClick, AddressOf SelectAllText
            RemoveHandler mTextBox.PreviewTextInput, AddressOf mTypeTextBox_PreviewTextInput
            RemoveHandler mTextBox.LostFocus, AddressOf OnTextBoxLostFocus
            RemoveHandler mTextBox.TextChanged, AddressOf onTextChanged
        End If
        ' CType gives Nothing when the part is missing, and the control then runs without any text
        ' box handlers. An element of another type under this name makes the cast throw.
        mTextBox = CType(Me.GetTemplateChild(ELEMENT_PART_TYPE_TEXTBOX), TextBox)
        If Not mTextBox Is Nothing Then
            AddHandler mTextBox.PreviewMouseLeftButtonDown, AddressOf SelectivelyIgnoreMouseButton
            AddHandler mTextBox.GotKeyboardFocus, AddressOf SelectAllText
            AddHandler mTextBox.MouseDoubleClick, AddressOf SelectAllText
            AddHandler mTextBox.PreviewTextInput, AddressOf mTypeTextBox_PreviewTextInput
            AddHandler mTextBox.LostFocus, AddressOf OnTextBoxLostFocus
            AddHandler mTextBox.TextChanged, AddressOf onTextChanged
            ' Copied once here because OnTextAlignmentChanged skips the push while mTextBox is
            ' Nothing. Padding has no change callback, so later Padding changes are not copied by
            ' this class.
            mTextBox.TextAlignment = TextAlignment
            mTextBox.Padding = Padding
        End If
    End Sub

    ''' <summary>
    ''' Raised only through OnNeDPPropertyChanged; none of the dependency property callbacks here
    ''' raise it.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub OnNeDPPropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)
        ' MyBase.OnInitialized has already raised Initialized, so the Handles handler further down
        ' has re-applied Value before it is formatted into Text here.
        Me.Text = FormatujText(Value, StringFormat, SchovatNuly)
    End Sub


#Region "Dependency property wrapper"

    <Category("GarmeNix")> _
    Public Property SchovavatSipky As Boolean
        Get
            Return GetValue(SchovavatSipkyProperty)
        End Get
        Set(value As Boolean)
            SetValue(SchovavatSipkyProperty, value)
        End Set
    End Property
   
    ''' <summary>
    ''' definuje zda se nulový text zobrazuje jako '0' nebo ''
    ''' </summary>
    <Category("GarmeNix")> _
    Public Property SchovatNuly As Boolean
        Get
            Return GetValue(SchovatNulyProperty)
        End Get
        Set(value As Boolean)
            SetValue(SchovatNulyProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' maximální délka textu pro zadání
    ''' </summary>
    ''' <value>Maximum lenght</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("GarmeNix")> _
    Public Property MaxLength As Integer
        Get
            Return GetValue(MaxLengthProperty)
        End Get
        Set(value As Integer)
            SetValue(MaxLengthProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' zobrazovat šipky pro nahoru - dolu
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("GarmeNix")> _
    Public Property UpDown As Boolean
        Get
            Return GetValue(UpDownProperty)
        End Get
        Set(value As Boolean)
            SetValue(UpDownProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' aktuální hodnota
    ''' </summary>
    ''' <value>value as decimal</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("GarmeNix")> _
    Public Property Value As Decimal
        Get
            ' Returns the effective value after CoerceValue2, not necessarily the last value
            ' assigned.
            Return CType(GetValue(ValueProperty), Decimal)
        End Get
        Set(ByVal value As Decimal)
            SetValue(ValueProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Minimální hodnota
    ''' </summary>
    ''' <value>value, Decimal</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("GarmeNix")> _
    Public Property Minimum As Decimal
        Get
            Return CType(GetValue(MinimumProperty), Decimal)
        End Get
        Set(ByVal value As Decimal)
            SetValue(MinimumProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Maximální hodnota
    ''' </summary>
    ''' <value>value, Decimal</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("GarmeNix")> _
    Public Property Maximum As Decimal
        Get
            Return CType(GetValue(MaximumProperty), Decimal)
        End Get
        Set(ByVal value As Decimal)
            SetValue(MaximumProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Velikost kroku pro krokování
    ''' </summary>
    ''' <value>Step, Decimal</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("GarmeNix")> _
    Public Property [Step] As Decimal
        Get
            ' Step is not checked here; the step methods add or subtract it exactly as given.
            Return CType(GetValue(StepProperty), Decimal)
        End Get
        Set(ByVal value As Decimal)
            SetValue(StepProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Command pro povýšení
    ''' </summary>
    ''' <value>command</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("GarmeNix")> _
    Public ReadOnly Property UpCommand() As ICommand
        Get
            Return DirectCast(GetValue(UpCommandProperty), ICommand)
        End Get
    End Property
    ''' <summary>
    ''' Command pro snížení
    ''' </summary>
    ''' <value>command</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("GarmeNix")> _
    Public ReadOnly Property DownCommand() As ICommand
        Get
            Return DirectCast(GetValue(DownCommandProperty), ICommand)
        End Get
    End Property
    ''' <summary>
    ''' Formát textu podle .net konvencí
    ''' </summary>
    ''' <value>string</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("GarmeNix")> _
    Public Property StringFormat As String
        Get
            Return GetValue(StringFormatProperty)
        End Get
        Set(ByVal value As String)
            SetValue(StringFormatProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' text, který je zobrazovaný
    ''' </summary>
    ''' <value>String</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("GarmeNix")> _
    Public Property Text As String
        Get
            Return GetValue(TextProperty)
        End Get
        Set(ByVal value As String)
            SetValue(TextProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Zarovnání v textu
    ''' </summary>
    ''' <value>Enumeration</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("GarmeNix")> _
    Public Property TextAlignment As TextAlignment
        Get
            Return CType(GetValue(TextAlignmentProperty), TextAlignment)
        End Get
        Set(ByVal value As TextAlignment)
            SetValue(TextAlignmentProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' značí jestli se má označit celý text vyplněný do textboxu
    ''' </summary>
    ''' <value>boolean</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("GarmeNix")> _
    Public Property SelectAllOnFocus As Boolean
        Get
            Return CBool(GetValue(SelectAllOnFocusProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(SelectAllOnFocusProperty, value)
        End Set
    End Property

#End Region

#Region "Property changed (event) handlers"


    ''' <summary>
    ''' Označí celý obsah v textboxu
    ''' </summary>
    ''' <param name="sender">Textbox</param>
    ''' <param name="e">Event parameters</param>
    <Category("GarmeNix")> _
    Private Sub SelectAllText(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Exceptions from SelectAll are logged and not rethrown, so the focus or double-click
        ' event carries on.
        Try
            If SelectAllOnFocus Then
                mTextBox.SelectAll()
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try

        ' Cleared whether or not the text was selected. From here on, Value changes leave Text
        ' alone until a lost-focus handler sets the flag again.
        mJeLostFocus = False
    End Sub
    ''' <summary>
    ''' Zajišťuje, že je value v určeném intervalu od Minima do Maxima
    ''' </summary>
    ''' <param name="d">Numerický updown</param>
    ''' <param name="value">hodnota</param>
    ''' <returns>přeměněná hodnota</returns>
    ''' <remarks></remarks>
    Private Shared Function CoerceValue2(d As DependencyObject, ByVal value As Object) As Object
        ' Clamps a proposed Value. With Minimum 0 and Maximum 100, 150 becomes 100 and -3 becomes
        ' 0. Comparing the Decimal bounds with the boxed Object is late-bound.
        Dim Num As GarmeNixNumericBox = CType(d, GarmeNixNumericBox)
        If Num.Minimum > value Then
            Return Num.Minimum
        ElseIf Num.Maximum < value Then
            Return Num.Maximum
        Else
            Return value
        End If
    End Function
    ''' <summary>
    ''' zajišťuje, že maximum nesmí být menší než minimum
    ''' </summary>
    ''' <param name="d">Numericky updown</param>
    ''' <param name="value">Hodnota</param>
    ''' <returns>přeměněné maximum</returns>
    ''' <remarks></remarks>
    Private Shared Function coerceMaximum(d As DependencyObject, ByVal value As Object) As Object
        ' With Minimum 10, a requested Maximum of 5 is stored as 10.
        Dim Ser As GarmeNixNumericBox = CType(d, GarmeNixNumericBox)
        If Ser.Minimum > value Then
            Return Ser.Minimum
        Else
            Return value
        End If
    End Function
    ''' <summary>
    ''' Minimum nemůže být větší než maximum
    ''' </summary>
    ''' <param name="d">Numeric updown</param>
    ''' <param name="value">hodnota</param>
    ''' <returns>přeměněné minimum</returns>
    ''' <remarks></remarks>
    Private Shared Function coerceMinimum(d As DependencyObject, ByVal value As Object) As Object
        ' With Maximum 100, a requested Minimum of 150 is stored as 100, and a later rise of
        ' Maximum does not revisit it.
        Dim Ser As GarmeNixNumericBox = CType(d, GarmeNixNumericBox)
        If Ser.Maximum < value Then
            Return Ser.Maximum
        Else
            Return value
        End If
    End Function
    ''' <summary>
    ''' při změně maxima upraví value
    ''' </summary>
    ''' <param name="d">numeric updown</param>
    ''' <param name="e">event properties</param>
    ''' <remarks></remarks>
    Private Shared Sub zmenaMaxima(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim Num As GarmeNixNumericBox = CType(d, GarmeNixNumericBox)
        ' CoerceValue reruns CoerceValue2 from Value's base value. A Value of 80 clamped to 50 by
        ' lowering Maximum returns to 80 when Maximum goes back to 100, unless Value was set again
        ' in between.
        Num.CoerceValue(ValueProperty)
    End Sub
    ''' <summary>
    ''' při změně minima upraví value
    ''' </summary>
    ''' <param name="d">Numeric updown</param>
    ''' <param name="e">vlastnosti eventu</param>
    ''' <remarks></remarks>
    Private Shared Sub zmenaMinima(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim Num As GarmeNixNumericBox = CType(d, GarmeNixNumericBox)
        ' The same re-coercion for Minimum: a Value of 3 becomes 10 when Minimum is set to 10.
        Num.CoerceValue(ValueProperty)
    End Sub


    Private Shared Sub OnTextAlignmentChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim Num As GarmeNixNumericBox = CType(d, GarmeNixNumericBox)
        ' Before the template is applied, the new alignment is only stored; OnApplyTemplate copies
        ' it later.
        If Num.mTextBox IsNot Nothing Then
            Num.mTextBox.TextAlignment = CType(e.NewValue, System.Windows.TextAlignment)
        End If
    End Sub

    Private Shared Sub StringFormat_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim Num As GarmeNixNumericBox = CType(d, GarmeNixNumericBox)
        ' Writes straight into the inner text box rather than into the Text property. With no
        ' template part yet, nothing is reformatted here.
        If Not Num.mTextBox Is Nothing Then
            Num.mTextBox.Text = FormatujText(Num.Value, Num.StringFormat, Num.SchovatNuly)
        End If
    End Sub

    Private Sub OnTextBoxLostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' While the text box reports a validation error, focus is sent back to it. BeginInvoke at
        ' Input priority defers the Focus call until the current focus change has run, and the
        ' Func wrapper fits Focus returning a Boolean.
        If Validation.GetHasError(mTextBox) Then
            Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.Input, _
                New Func(Of Boolean)(Function() _
                 CType(e.OriginalSource, IInputElement).Focus()))
        Else
            ' Set before the writes below, so Value_Changed reformats Text for every Value they
            ' produce.
            mJeLostFocus = True
            ' Empty text means zero. Value becomes 0, and CoerceValue2 then raises it to Minimum
            ' if Minimum is above zero.
            If (String.IsNullOrEmpty(Me.Text) = True) Then
                'Pokud je v textboxu prázdný text
                Value = 0
            Else
                Try
                    ' Spaces are removed before CDec, and the number is reformatted so that the
                    ' text keeps only what StringFormat shows. With the format "0", "1 500"
                    ' becomes "1500".
                    Text = FormatujText(CDec(Text.Replace(" ", String.Empty)), StringFormat, SchovatNuly)
                Catch
                    ' Text that CDec cannot convert is replaced by the formatted Minimum.
                    Text = FormatujText(Minimum, StringFormat, SchovatNuly)
                End Try
                ' Value is read back from the reformatted text, so it keeps only the precision the
                ' format shows. An empty result, which comes from SchovatNuly hiding a zero, gives
                ' 0.
                Value = If(String.IsNullOrEmpty(Text), 0D, CDec(Text.Replace(" ", String.Empty)))
            End If
        End If
    End Sub


    Private Sub mTypeTextBox_PreviewTextInput(ByVal sender As Object, ByVal e As TextCompositionEventArgs)
        Dim result As Decimal
        ' Checks only the typed fragment, not the text that results. Digits parse and pass, a
        ' comma or minus sign is let through, and anything else that does not parse on its own is
        ' blocked by setting Handled. Whether the whole text is valid is decided by the lost-focus
        ' handlers.
        e.Handled = ((Decimal.TryParse(e.Text, result) = False) And (e.Text <> ",") And (e.Text <> "-"))
    End Sub
    ''' <summary>
    ''' ignoruje kliknutí pokud je focusner mimo textbox
    ''' </summary>
    ''' <param name="sender">textbox</param>
    ''' <param name="e">Event parameters</param>
    ''' <remarks></remarks>
    Private Sub SelectivelyIgnoreMouseButton(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' The first click into an unfocused box only focuses it and is marked handled. This keeps
        ' the press from placing the caret and undoing the selection that SelectAllText makes on
        ' GotKeyboardFocus.
        If mTextBox.IsKeyboardFocusWithin = False Then
            mTextBox.Focus()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Change callback for Text that takes no action; edits reach Value through onTextChanged
    ''' instead.
    ''' </summary>
    Private Shared Sub Text_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub
    ''' <summary>
    ''' Při změně hodnoty přeformátuje text, pokud textbox nemá focus
    ''' </summary>
    ''' <param name="d">Numeric updown</param>
    ''' <param name="e">vlastnosti eventu</param>
    ''' <remarks></remarks>
    Private Shared Sub Value_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim Num As GarmeNixNumericBox = CType(d, GarmeNixNumericBox)
        ' Skipped while editing. Without this check, a partly typed number, such as one ending in
        ' a decimal separator, would be replaced by its formatted form under the caret as soon as
        ' onTextChanged updated Value.
        If Num.mJeLostFocus Then
            Num.Text = FormatujText(Num.Value, Num.StringFormat, Num.SchovatNuly)
        End If
    End Sub

    Private Shared Sub SchovatNuly_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim Num As GarmeNixNumericBox = CType(d, GarmeNixNumericBox)
        ' Reformats even during editing, so switching SchovatNuly shows or hides a zero at once.
        Num.Text = FormatujText(Num.Value, Num.StringFormat, Num.SchovatNuly)
    End Sub

    Private Shared Function FormatujText(Value As Decimal, StringFormat As String, SchovatNuly As Boolean) As String
        ' Zero with SchovatNuly gives an empty string; any other value uses Decimal.ToString with
        ' the format. For example, 3.5 with "0.00" gives 3.50 with the current culture's
        ' separator, and the default format "0" rounds to a whole number.
        If Value = 0 AndAlso SchovatNuly Then Return ""
        Return Value.ToString(StringFormat)
    End Function
    ''' <summary>
    ''' Pro správné zobrazení hodnoty při otevření módu
    ''' </summary>
    ''' <param name="sender">Objekt kde zachycujeme event</param>
    ''' <param name="e">Vlastnosti eventu</param>
    ''' <remarks></remarks>
    Private Sub GarmeNixNumericBox_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' Assigning Value to itself sends it through SetValue and CoerceValue2 again, against the
        ' Minimum and Maximum present once initialization has finished.
        Value = Value
    End Sub


    Private Sub onTextChanged(sender As Object, e As TextChangedEventArgs)
        Dim Vysledek As Decimal
        ' Reads the control's Text, not mTextBox.Text, and parses it with the current culture.
        ' Unparseable or partial text such as "-" leaves Value unchanged, and comparing first
        ' avoids a SetValue when the numbers are equal.
        If Decimal.TryParse(Text, Vysledek) Then
            If Vysledek <> Value Then
                Value = Vysledek
            End If
        End If
        If Minimum > Value Then
            Value = Minimum
        ElseIf Maximum < Value Then
            Value = Maximum
        End If
    End Sub

    Private Sub GarmeNixNumericBox_LostFocus(sender As Object, e As RoutedEventArgs) Handles Me.LostFocus
        ' Handles the control's own LostFocus. Because that event bubbles up from the inner text
        ' box, this handler also runs after OnTextBoxLostFocus when the box loses focus.
        mJeLostFocus = True
        Dim Vysledek As Decimal
        ' Valid text that differs from Value becomes the new Value and is reformatted. Unparseable
        ' text, such as "-" or an empty box, is replaced by the formatted current Value, and text
        ' that already equals Value is left as typed.
        If Decimal.TryParse(Text, Vysledek) Then
            If Vysledek <> Value Then
                Value = Vysledek
                Text = FormatujText(Value, StringFormat, SchovatNuly)
            End If
        Else
            Text = FormatujText(Value, StringFormat, SchovatNuly)
        End If
        If Minimum > Value Then
            Value = Minimum
        ElseIf Maximum < Value Then
            Value = Maximum
        End If
    End Sub
#End Region
#Region "Commands implementation"


    Private Sub btnIncreaseValue_Execute()
        ' A step past the bound is clamped rather than refused: with Value 98, Step 5 and Maximum
        ' 100, Value becomes 100.
        If Value + [Step] > Maximum Then
            Value = Maximum
        Else
            Value = Value + [Step]
        End If
    End Sub

    Private Sub btnDecreaseValue_Execute()
        ' With Value 2, Step 5 and Minimum 0, Value becomes 0. The new Value reaches Text through
        ' Value_Changed only while mJeLostFocus is True.
        If Value - [Step] < Minimum Then
            Value = Minimum
        Else
            Value = Value - [Step]
        End If
    End Sub

#End Region
End Class
