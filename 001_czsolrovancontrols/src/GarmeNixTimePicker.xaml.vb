' Implements a WPF time-entry control: its templated TextBox shows the time part of a DateTime
' Value as two-digit fields separated by colons, and the hours or seconds can be left out.
' TextZValue renders Value into the text, and the TextChanged handler parses full-length text back
' into Value; mNemenitText stops that write-back from re-rendering the text mid-entry.
' PreviewKeyDown takes over the keyboard: digits overwrite the selected field one at a time
' (tracked by mPozice), arrow keys step the value or move between fields, and every other key
' except Tab is swallowed. The SelectionChanged handler keeps the selection snapped to a whole
' field, and each handler detaches it while editing so its own changes do not re-enter it. The up
' and down commands run the same stepping logic as the arrow keys.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports cz.solrovan.common

''' <summary>
''' The control template must supply a TextBox named PART_TimePicker; without it OnApplyTemplate
''' leaves mTextBox as Nothing and attaches no handlers.
''' </summary>
<TemplatePart(Name:="PART_TimePicker", Type:=GetType(TextBox))>
Public Class GarmeNixTimePicker
    Inherits UserControl


    ''' <summary>
    ''' Binds two-way by default and pushes to the source on every change, so a bound source sees
    ''' each keystroke that completes a parse. The default DateTime.Now is computed once at type
    ''' initialization, so every instance that is never set starts from that same moment. Only hour,
    ''' minute and second are shown and edited; the date part is carried over unchanged by the
    ''' TextChanged handler.
    ''' </summary>
    Public Shared ReadOnly ValueProperty As DependencyProperty = _
        DependencyProperty.Register("Value", GetType(DateTime), GetType(GarmeNixTimePicker), _
                                    New FrameworkPropertyMetadata(DateTime.Now, _
                                                                  FrameworkPropertyMetadataOptions.BindsTwoWayByDefault Or FrameworkPropertyMetadataOptions.Journal, _
                                                                  AddressOf OnValueChanged, AddressOf OnCoerceValue, _
                                                                  False, UpdateSourceTrigger.PropertyChanged))

    <Category("GarmeNix")>
    Public Property Value As DateTime
        Get
            Return CType(GetValue(ValueProperty), DateTime)
        End Get
        Set(ByVal value As DateTime)
            SetValue(ValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Controls whether the trailing seconds field is shown; it has no change callback, so the text
    ''' picks up a new setting only on the next render from Value.
    ''' </summary>
    Public Shared ReadOnly ZobrazovatSekundyProperty As DependencyProperty = _
        DependencyProperty.Register("ZobrazovatSekundy", GetType(Boolean), GetType(GarmeNixTimePicker), _
                                    New FrameworkPropertyMetadata(True))
    <Category("GarmeNix")>
    Public Property ZobrazovatHodiny As Boolean
        Get
            Return CBool(GetValue(ZobrazovatHodinyProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(ZobrazovatHodinyProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Controls whether the leading hour field is shown; when False the minutes move to offset 0
    ''' and the seconds to offset 3, and the hour written back to Value is 0.
    ''' </summary>
    Public Shared ReadOnly ZobrazovatHodinyProperty As DependencyProperty = _
        DependencyProperty.Register("ZobrazovatHodiny", GetType(Boolean), GetType(GarmeNixTimePicker), _
                                    New FrameworkPropertyMetadata(True))
    <Category("GarmeNix")>
    Public Property ZobrazovatSekundy As Boolean
        Get
            Return CBool(GetValue(ZobrazovatSekundyProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(ZobrazovatSekundyProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Registered read-only so only the control can assign the command, which the constructor does;
    ''' everyone else reads it through UpCommandProperty.
    ''' </summary>
    Private Shared ReadOnly UpCommandPropertyKey As DependencyPropertyKey = _
        DependencyProperty.RegisterReadOnly("UpCommand", GetType(ICommand), GetType(GarmeNixTimePicker), _
                                            New FrameworkPropertyMetadata(Nothing))

    Public Shared ReadOnly UpCommandProperty As DependencyProperty = _
        UpCommandPropertyKey.DependencyProperty

    <Category("GarmeNix")>
    Public ReadOnly Property UpCommand As ICommand
        Get
            Return CType(GetValue(UpCommandProperty), ICommand)
        End Get
    End Property

    ''' <summary>
    ''' Same arrangement as UpCommand, wired to the decrement.
    ''' </summary>
    Private Shared ReadOnly DownCommandPropertyKey As DependencyPropertyKey = _
        DependencyProperty.RegisterReadOnly("DownCommand", GetType(ICommand), GetType(GarmeNixTimePicker), _
                                            New FrameworkPropertyMetadata(Nothing))

    Public Shared ReadOnly DownCommandProperty As DependencyProperty = _
        DownCommandPropertyKey.DependencyProperty

    <Category("GarmeNix")>
    Public ReadOnly Property DownCommand As ICommand
        Get
            Return CType(GetValue(DownCommandProperty), ICommand)
        End Get
    End Property

    Public Shared ReadOnly SchovavatSipkyProperty As DependencyProperty = _
        DependencyProperty.Register("SchovavatSipky", GetType(Boolean), GetType(GarmeNixTimePicker), _
                                    New FrameworkPropertyMetadata(False))

    <Category("GarmeNix")>
    Public Property SchovavatSipky As Boolean
        Get
            Return CBool(GetValue(SchovavatSipkyProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(SchovavatSipkyProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The templated TextBox; Nothing until OnApplyTemplate finds PART_TimePicker.
    ''' </summary>
    Private mTextBox As TextBox
    ''' <summary>
    ''' Which digit of the selected two-digit field the next typed digit fills: 0 for the first, 1
    ''' for the second. It toggles on each accepted digit and is reset to 0 whenever the selection
    ''' moves to another field or the value is stepped.
    ''' </summary>
    Private mPozice As System.Int32
    ''' <summary>
    ''' Set while the TextChanged handler writes Value, so OnValueChanged leaves the partly typed
    ''' text alone instead of re-rendering it.
    ''' </summary>
    Private mNemenitText As Boolean

    Public Overrides Sub OnApplyTemplate()
        Call MyBase.OnApplyTemplate()

        ' Detaches from the previous template's TextBox so a re-templated control stops reacting
        ' to the old one.
        If Not mTextBox Is Nothing Then
            RemoveHandler mTextBox.PreviewKeyDown, AddressOf TextBox_PreviewKeyDown
            RemoveHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
            RemoveHandler mTextBox.TextChanged, AddressOf mTextBox_TextChanged
        End If

        mTextBox = CType(GetTemplateChild("PART_TimePicker"), TextBox)

        If Not mTextBox Is Nothing Then
            ' Removing before adding keeps exactly one subscription of each handler if the same
            ' TextBox instance comes back.
            RemoveHandler mTextBox.PreviewKeyDown, AddressOf TextBox_PreviewKeyDown
            RemoveHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
            RemoveHandler mTextBox.TextChanged, AddressOf mTextBox_TextChanged

            AddHandler mTextBox.PreviewKeyDown, AddressOf TextBox_PreviewKeyDown
            AddHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
            AddHandler mTextBox.TextChanged, AddressOf mTextBox_TextChanged

            ' Renders the current Value now, since Value may have been set before the template
            ' existed.
            Call TextZValue(Me)

            ' Cancelling copy and paste keeps clipboard text from breaking the fixed field layout
            ' the key handlers index into.
            DataObject.AddCopyingHandler(mTextBox, AddressOf OnCopy)
            DataObject.AddPastingHandler(mTextBox, AddressOf OnPaste)
        End If
    End Sub


    ''' <summary>
    ''' Points the default style key at this type so WPF looks up the theme style, and with it the
    ''' template holding PART_TimePicker, under this class.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(GarmeNixTimePicker), New FrameworkPropertyMetadata(GetType(GarmeNixTimePicker)))
    End Sub

    Public Sub New()
        Me.mNemenitText = False
        ' Each command wraps one private handler; both funnel into SipkaPressed with a step of +1
        ' or -1.
        Call SetValue(UpCommandPropertyKey, New clsGenericCommand(AddressOf SipkaNahoruPressed))
        Call SetValue(DownCommandPropertyKey, New clsGenericCommand(AddressOf SipkaDolePressed))
    End Sub

    ''' <summary>
    ''' Re-renders the text for every Value change not caused by typing; the flag is cleared
    ''' afterwards in either case so the next external change is rendered again.
    ''' </summary>
    Private Shared Sub OnValueChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim Con As GarmeNixTimePicker = CType(d, GarmeNixTimePicker)

        If Not Con.mNemenitText Then
            Call TextZValue(Con)
        End If
        Con.mNemenitText = False
    End Sub

    ''' <summary>
    ''' Builds the text from Value with two-digit fields: 9:05:07 gives 09:05:07 with both optional
    ''' fields, 05:07 without hours and 09:05 without seconds. TextChanged is detached during the
    ''' assignment so rendering does not parse the text straight back into Value, and the first
    ''' field is selected afterwards.
    ''' </summary>
    Private Shared Sub TextZValue(ByVal Con As GarmeNixTimePicker)
        If Con IsNot Nothing AndAlso Not Con.mTextBox Is Nothing Then
            RemoveHandler Con.mTextBox.TextChanged, AddressOf Con.mTextBox_TextChanged
            Con.mTextBox.Text = IIf(Con.ZobrazovatHodiny, New System.Decimal((Con.Value.Hour)).ToString("00") & ":", "") & New System.Decimal((Con.Value.Minute)).ToString("00") & IIf(Con.ZobrazovatSekundy, ":" & New System.Decimal((Con.Value.Second)).ToString("00"), "")
            Con.mTextBox.[Select](0, 2)
            RemoveHandler Con.mTextBox.TextChanged, AddressOf Con.mTextBox_TextChanged
            AddHandler Con.mTextBox.TextChanged, AddressOf Con.mTextBox_TextChanged
        End If
    End Sub

    ''' <summary>
    ''' Replaces the TextBox's own key handling and works on the field starting at the selection
    ''' start (0, 3 or 6), so it relies on mTextBox_SelectionChanged having snapped the selection to
    ''' a field.
    ''' </summary>
    Private Sub TextBox_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Dim iStart As Byte
        Dim iHodnota1 As Int32
        Dim iHodnota2 As Int32
        Dim iKoryguji As Int32

        ' Detached for the whole key so the text and selection edits below are not reformatted and
        ' reselected midway; every exit path attaches it again.
        Call Me.mTextBox.RemoveHandler(TextBox.SelectionChangedEvent, New RoutedEventHandler(AddressOf mTextBox_SelectionChanged))

        iStart = CByte(Me.mTextBox.SelectionStart)

        ' Numeric keypad digits are accepted only while NumLock is toggled on.
        If e.KeyboardDevice.IsKeyToggled(Key.NumLock) AndAlso e.Key >= Key.NumPad0 AndAlso e.Key <= Key.NumPad9 Then
            'Pokud je zapnutý Numlock a je stisknuta klávesa z numerické klávesnice
            'Zpracovávám pouze čísla
            iKoryguji = 1
        ElseIf e.Key >= Key.D0 AndAlso e.Key <= Key.D9 Then
            'A klávesy pod F1-F12 - výchozí
            iKoryguji = 1
        Else
            ' Any other key goes to the arrow handling below or is just swallowed.
            iKoryguji = 0
        End If

        ' The digit value is the key minus the first key of its row; NumPad0 lies above D9 in the
        ' Key enumeration, so keys below NumPad0 belong to the top row.
        If iKoryguji <> 0 Then
            'Číslo stisknuto
            iHodnota1 = e.Key - IIf(e.Key < Key.NumPad0, Key.D0, Key.NumPad0)

            If Me.ZobrazovatHodiny Then
                ' The first hour digit may only be 0 to 2.
                If iStart = 0 AndAlso mPozice Mod 2 = 0 Then
                    'Převod hodin
                    If iHodnota1 > 2 Then
                        ' A rejected digit is swallowed, leaving text and mPozice unchanged; the
                        ' selection handler has to be reattached before the early exit.
                        e.Handled = True
                        Call Me.mTextBox.AddHandler(TextBox.SelectionChangedEvent, New RoutedEventHandler(AddressOf mTextBox_SelectionChanged))
                        Exit Sub
                    End If
                ElseIf iStart = 0 AndAlso mPozice Mod 2 = 1 Then
                    ' After the first digit the field reads as a space followed by that digit (see
                    ' the replacement below), so Chars(1) holds the first hour digit; a leading 2
                    ' limits the second digit to 0 to 3, keeping hours at most 23.
                    If Me.mTextBox.Text.Chars(1) = "2" AndAlso iHodnota1 > 3 Then
                        e.Handled = True
                        Call Me.mTextBox.AddHandler(TextBox.SelectionChangedEvent, New RoutedEventHandler(AddressOf mTextBox_SelectionChanged))
                        Exit Sub
                    End If
                End If
            End If

            ' Offset correction: without the hour field the minutes start at 0 instead of 3 and
            ' the seconds at 3 instead of 6.
            iHodnota2 = IIf(Me.ZobrazovatHodiny, 0, -3)

            ' The first minute digit is limited to 0 to 5 so minutes stay under 60; a space at the
            ' field start skips the check.
            If iStart = 3 + iHodnota2 AndAlso mPozice Mod 2 = 0 Then
                'Převod minut
                If Me.mTextBox.Text.Chars(iStart) <> " " AndAlso iHodnota1 > 5 Then
                    e.Handled = True
                    Call Me.mTextBox.AddHandler(TextBox.SelectionChangedEvent, New RoutedEventHandler(AddressOf mTextBox_SelectionChanged))
                    Exit Sub
                End If
            End If

            ' Same limit for the first seconds digit, applied only when seconds are shown.
            If Me.ZobrazovatSekundy AndAlso iStart = 6 + iHodnota2 AndAlso mPozice Mod 2 = 0 Then
                If Me.mTextBox.Text.Chars(iStart) <> " " AndAlso iHodnota1 > 5 Then
                    e.Handled = True
                    Call Me.mTextBox.AddHandler(TextBox.SelectionChangedEvent, New RoutedEventHandler(AddressOf mTextBox_SelectionChanged))
                    Exit Sub
                End If
            End If

            ' On the first digit the field becomes a space plus the digit, so hours 14 and key 2
            ' give " 2"; on the second the held digit shifts left and the new one follows, so " 2"
            ' and key 1 give "21". The text keeps its length, so the TextChanged handler updates
            ' Value after each digit.
            If mPozice Mod 2 = 0 Then
                'S příští pozicí bude text vpravo
                Me.mTextBox.Text = Me.mTextBox.Text.Substring(0, Me.mTextBox.SelectionStart) & " " & iHodnota1 & Me.mTextBox.Text.Substring(Me.mTextBox.SelectionStart + 2, Me.mTextBox.Text.Length - (Me.mTextBox.SelectionStart + 2))
            Else
                'S příští pozicí bude text vlevo
                Me.mTextBox.Text = Me.mTextBox.Text.Substring(0, Me.mTextBox.SelectionStart) & Me.mTextBox.Text.Substring(Me.mTextBox.SelectionStart + 1, 1) & iHodnota1 & Me.mTextBox.Text.Substring(Me.mTextBox.SelectionStart + 2, Me.mTextBox.Text.Length - (Me.mTextBox.SelectionStart + 2))
            End If


            ' The selection goes back over the same field, so a third digit starts that field over
            ' rather than moving to the next one.
            mPozice = (mPozice + 1) Mod 2
            Me.mTextBox.SelectionStart = iStart
            Me.mTextBox.SelectionLength = 2
        Else
            ' Up arrow steps the selected field by +1 with wrap-around, for example hours 23
            ' become 00 and minutes 59 become 00.
            If e.Key = Key.Up Then
                'Šipka nahoru
                If iStart = 0 AndAlso Me.ZobrazovatHodiny Then
                    ' A half-typed field such as " 7" still converts, because the leading space is
                    ' ignored when converting the string to Int32.
                    iHodnota1 = CType(Me.mTextBox.Text.Substring(iStart, 2), System.Int32)
                    iHodnota1 = ((iHodnota1 + 1) Mod 24)
                    Me.mTextBox.Text = iHodnota1.ToString("00") & Me.mTextBox.Text.Substring(2, Me.mTextBox.Text.Length - 2)
                ElseIf iStart = 0 AndAlso Not Me.ZobrazovatHodiny Then
                    iHodnota1 = CType(Me.mTextBox.Text.Substring(iStart, 2), System.Int32)
                    iHodnota1 = ((iHodnota1 + 1) Mod 60)
                    Me.mTextBox.Text = New System.Decimal(iHodnota1).ToString("00") & Me.mTextBox.Text.Substring(2)
                Else
                    'ZobrazovatSekundy nebudu testovat, protože zvýraznit je možné jen jednu z nich
                    iHodnota1 = CType(Me.mTextBox.Text.Substring(iStart, 2), System.Int32)
                    iHodnota1 = ((iHodnota1 + 1) Mod 60)

                    ' Offset 3 is an inner field, so the text after it is kept; otherwise the
                    ' field is at offset 6 and is the last one.
                    If iStart = 3 Then
                        Me.mTextBox.Text = Me.mTextBox.Text.Substring(0, iStart) & New System.Decimal(iHodnota1).ToString("00") & Me.mTextBox.Text.Substring(5)
                    Else
                        Me.mTextBox.Text = Me.mTextBox.Text.Substring(0, iStart) & New System.Decimal(iHodnota1).ToString("00")
                    End If
                End If
                'Vysvícení je ztraceno
                Me.mTextBox.[Select](iStart, 2)
                ' Rewriting Text drops the selection, so the field is reselected and digit entry
                ' restarts at its first digit.
                mPozice = 0
            ElseIf e.Key = Key.Down Then
                ' Down arrow takes 0 as 24 (or 60) before subtracting, so 00 wraps to 23 for hours
                ' and to 59 for minutes and seconds.
                If iStart = 0 AndAlso Me.ZobrazovatHodiny Then
                    'Zmena hodiny
                    iHodnota1 = CType(Me.mTextBox.Text.Substring(iStart, 2), System.Int32)
                    iHodnota1 = (((IIf(iHodnota1 = 0, 24, iHodnota1)) - 1) Mod 24)
                    Me.mTextBox.Text = iHodnota1.ToString("00") & Me.mTextBox.Text.Substring(2, Me.mTextBox.Text.Length - 2)
                ElseIf iStart = 0 AndAlso Not Me.ZobrazovatHodiny Then
                    'Zmena minuty
                    iHodnota1 = CType(Me.mTextBox.Text.Substring(iStart, 2), System.Int32)
                    iHodnota1 = (((IIf(iHodnota1 = 0, 60, iHodnota1)) - 1) Mod 60)
                    Me.mTextBox.Text = New System.Decimal(iHodnota1).ToString("00") & Me.mTextBox.Text.Substring(2)
                Else
                    'ZobrazovatSekundy nebudu testovat, protože zvýraznit je možné jen jednu z nich
                    'Zmena minuty nebo sekundy
                    iHodnota1 = CType(Me.mTextBox.Text.Substring(iStart, 2), System.Int32)
                    iHodnota1 = (((IIf(iHodnota1 = 0, 60, iHodnota1)) - 1) Mod 60)

                    If iStart = 3 Then
                        Me.mTextBox.Text = Me.mTextBox.Text.Substring(0, iStart) & New System.Decimal(iHodnota1).ToString("00") & Me.mTextBox.Text.Substring(5)
                    Else
                        Me.mTextBox.Text = Me.mTextBox.Text.Substring(0, iStart) & New System.Decimal(iHodnota1).ToString("00")
                    End If
                End If
                'Vysvícení je ztraceno
                Me.mTextBox.[Select](iStart, 2)
                mPozice = 0
            ElseIf e.Key = Key.Left Then
                'Šipka vlevo
                'Pohyb kurzoru
                If iStart = 6 Then
                    'Převádím nuly v textu na skutečné hodnoty
                    Me.mTextBox.Text = Me.mTextBox.Text.Substring(0, 6) & CType(Me.mTextBox.Text.Substring(6, 2), System.Decimal).ToString("00")
                    'Vybírám text na poloze
                    Me.mTextBox.[Select](3, 2)
                    ' Left arrow first rewrites the field being left through Decimal formatting,
                    ' turning a half-typed " 7" into "07", then selects the field three characters
                    ' to the left; at offset 0 nothing moves.
                    mPozice = 0
                ElseIf iStart = 3 Then
                    'Převádím nuly v textu na skutečné hodnoty
                    Me.mTextBox.Text = Me.mTextBox.Text.Substring(0, 3) & CType(Me.mTextBox.Text.Substring(3, 2), System.Decimal).ToString("00") & Me.mTextBox.Text.Substring(5)
                    'Vybírám text na poloze
                    Me.mTextBox.[Select](0, 2)
                    mPozice = 0
                End If
            ElseIf e.Key = Key.Right Then
                'Šipka vpravo
                'Pohyb kurzoru
                If iStart = 0 Then
                    'Převádím nuly v textu na skutečné hodnoty
                    Me.mTextBox.Text = CType(Me.mTextBox.Text.Substring(0, 2), System.Decimal).ToString("00") & Me.mTextBox.Text.Substring(2)
                    'Vybírám text na poloze
                    Me.mTextBox.[Select](3, 2)
                    ' Right arrow normalizes the same way and moves one field right; from offset 3
                    ' it moves only when seconds are shown, and without the hour field the seconds
                    ' already sit at 3, so the selection stays there.
                    mPozice = 0
                ElseIf iStart = 3 AndAlso Me.ZobrazovatSekundy Then
                    'Převádím nuly v textu na skutečné hodnoty
                    Me.mTextBox.Text = Me.mTextBox.Text.Substring(0, 3) & CType(Me.mTextBox.Text.Substring(3, 2), System.Decimal).ToString("00") & Me.mTextBox.Text.Substring(5)
                    'Vybírám text na poloze
                    Me.mTextBox.[Select](IIf(Me.ZobrazovatHodiny, 6, 3), 2)
                    mPozice = 0
                End If
            End If
        End If

        ' Every key except Tab and back tab is marked handled, so the TextBox never applies typed
        ' characters, Backspace or Delete itself, while Tab still moves focus.
        e.Handled = Not (e.Key = Key.Tab OrElse e.Key = Key.OemBackTab)

        ' Remove then add leaves exactly one subscription whether or not the handler was attached
        ' before.
        Call Me.mTextBox.RemoveHandler(TextBox.SelectionChangedEvent, New RoutedEventHandler(AddressOf mTextBox_SelectionChanged))
        Call Me.mTextBox.AddHandler(TextBox.SelectionChangedEvent, New RoutedEventHandler(AddressOf mTextBox_SelectionChanged))
    End Sub


    ''' <summary>
    ''' Keeps the selection on a whole two-digit field. A length-2 selection starting at 0, 3 or 6
    ''' is left as it is; anything else, such as a click or a drag, normalizes the text and snaps to
    ''' the field holding the selection start, so a caret at 4 selects the minutes at 3 and 4.
    ''' </summary>
    Private Sub mTextBox_SelectionChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim iPosition As Integer
        ' Detached so the Select calls below do not re-enter this handler.
        Call Me.mTextBox.RemoveHandler(TextBox.SelectionChangedEvent, New RoutedEventHandler(AddressOf mTextBox_SelectionChanged))

        iPosition = Me.mTextBox.SelectionStart

        If Me.mTextBox.SelectionLength = 2 AndAlso
            New Integer() {0, 3, 6}.Contains(Me.mTextBox.SelectionStart) Then
            'OK
            If Not Me.mTextBox.SelectionLength = 2 Then
                Me.mTextBox.[Select](0, 2)
            End If
        Else
            ' Normalizing first turns a half-typed field into two digits before the selection
            ' leaves it.
            Call zformatujText()

            If iPosition < 3 Then
                'Výběr hodin
                Me.mTextBox.[Select](0, 2)
                mPozice = 0
            ElseIf iPosition < 6 Then
                'Výběr minut
                Me.mTextBox.[Select](3, 2)
                mPozice = 0
            Else
                'Výběr sekund
                Me.mTextBox.[Select](6, 2)
                mPozice = 0
            End If
        End If

        Call Me.mTextBox.RemoveHandler(TextBox.SelectionChangedEvent, New RoutedEventHandler(AddressOf mTextBox_SelectionChanged))
        Call Me.mTextBox.AddHandler(TextBox.SelectionChangedEvent, New RoutedEventHandler(AddressOf mTextBox_SelectionChanged))
    End Sub

    ''' <summary>
    ''' Steps the field at the selection start by oKolik (+1 or -1) with wrap-around. A 0 stepped
    ''' down is first taken as 24 or 60, so (24 - 1) Mod 24 gives 23, while 23 stepped up gives 24
    ''' Mod 24 = 0. The substring is converted to Int32 implicitly.
    ''' </summary>
    Private Sub SipkaPressed(ByVal oKolik As Int16)
        Dim iStart As Byte
        Dim iHodnota1 As Int32
        Dim iHodnota2 As Int32
        Dim iHodnota3 As Int32

        ' Detached so the text rewrite and reselect do not snap or reformat midway.
        Call Me.mTextBox.RemoveHandler(TextBox.SelectionChangedEvent, New RoutedEventHandler(AddressOf mTextBox_SelectionChanged))
        iStart = CByte(Me.mTextBox.SelectionStart)

        If iStart = 0 AndAlso Me.ZobrazovatHodiny Then
            iHodnota1 = Me.mTextBox.Text.Substring(iStart, 2)
            iHodnota1 = ((IIf(iHodnota1 = 0 AndAlso oKolik = -1, 24, iHodnota1) + oKolik) Mod 24)
            Me.mTextBox.Text = iHodnota1.ToString("00") & Me.mTextBox.Text.Substring(2, Me.mTextBox.Text.Length - 2)
        ElseIf iStart = 0 AndAlso Not Me.ZobrazovatHodiny Then
            'ZobrazovatHodiny = False
            iHodnota2 = Me.mTextBox.Text.Substring(iStart, 2)
            iHodnota2 = ((IIf(iHodnota2 = 0 AndAlso oKolik = -1, 60, iHodnota2) + oKolik) Mod 60)
            Me.mTextBox.Text = New System.Decimal(iHodnota2).ToString("00") & Me.mTextBox.Text.Substring(2)
        Else
            'ZobrazovatSekundy nebudu testovat, protože zvýraznit je možné jen jednu z nich
            iHodnota3 = Me.mTextBox.Text.Substring(iStart, 2)
            iHodnota3 = ((IIf(iHodnota3 = 0 AndAlso oKolik = -1, 60, iHodnota3) + oKolik) Mod 60)

            If iStart = 3 Then
                Me.mTextBox.Text = Me.mTextBox.Text.Substring(0, iStart) & New System.Decimal(iHodnota3).ToString("00") & Me.mTextBox.Text.Substring(5)
            Else
                Me.mTextBox.Text = Me.mTextBox.Text.Substring(0, iStart) & New System.Decimal(iHodnota3).ToString("00")
            End If
        End If

        ' Reselects the stepped field and restarts digit entry at its first digit.
        Me.mTextBox.[Select](iStart, 2)
        mPozice = 0
        Call Me.mTextBox.RemoveHandler(TextBox.SelectionChangedEvent, New RoutedEventHandler(AddressOf mTextBox_SelectionChanged))
        Call Me.mTextBox.AddHandler(TextBox.SelectionChangedEvent, New RoutedEventHandler(AddressOf mTextBox_SelectionChanged))
    End Sub

    ''' <summary>
    ''' Rewrites the text with every field as two digits while keeping the selection start. Only the
    ''' full eight-character form is parsed field by field, and text rendered by this control has
    ''' that length only when hours and seconds are both shown. Shorter text is rebuilt from Value
    ''' instead, which also moves the selection to the first field.
    ''' </summary>
    Private Sub zformatujText()
        Dim rHour As Decimal
        Dim rMinute As Decimal
        Dim rSecond As Decimal
        Dim iSelection As Integer

        Try
            If Me.mTextBox.Text.Length = 8 Then
                Call mTextBox.RemoveHandler(TextBox.SelectionChangedEvent, New RoutedEventHandler(AddressOf mTextBox_SelectionChanged))

                iSelection = Me.mTextBox.SelectionStart

                If Me.ZobrazovatHodiny Then
                    'Zobrazuji hodiny
                    rHour = CType(Me.mTextBox.Text.Substring(0, 2), System.Decimal)
                Else
                    'Nezobrazuji hodiny
                    rHour = 0
                End If

                rMinute = CType(Me.mTextBox.Text.Substring(3, 2), System.Decimal)

                If Me.ZobrazovatSekundy Then
                    rSecond = CType(Me.mTextBox.Text.Substring(6, 2), System.Decimal)
                Else
                    rSecond = 0
                End If

                Me.mTextBox.Text = IIf(Me.ZobrazovatHodiny, rHour.ToString("00") & ":", "") & rMinute.ToString("00") & IIf(Me.ZobrazovatSekundy, ":" & rSecond.ToString("00"), "")

                mTextBox.[Select](iSelection, 2)
                Call mTextBox.RemoveHandler(TextBox.SelectionChangedEvent, New RoutedEventHandler(AddressOf mTextBox_SelectionChanged))
                Call mTextBox.AddHandler(TextBox.SelectionChangedEvent, New RoutedEventHandler(AddressOf mTextBox_SelectionChanged))
            Else
                Call TextZValue(Me)
            End If
        Catch ex As Exception
            ' On a parse failure the text is restored from Value and the error logged, then the
            ' exception is rethrown to the caller.
            Call TextZValue(Me)
            Call clsLogError.LogError(ex)
            Throw
        End Try
    End Sub

    '''<summary>
    ''' Po změně textu kontorluji, jestli už není čas zadán - pokud ano, tak 
    ''' počítám a mění se hodnota
    '''</summary>
    Private Sub mTextBox_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        ' The expected length relies on True converting to -1: 2 + 3 + 3 = 8 for hours, minutes
        ' and seconds, 5 with one optional field, 2 for minutes alone. Only text of that length is
        ' parsed, and the key handler keeps the length, so each accepted digit or step updates
        ' Value.
        If Me.mTextBox.Text.Length = 2 - CType(Me.ZobrazovatHodiny, System.Int16) * 3 - CType(Me.ZobrazovatSekundy, System.Int16) * 3 Then
            'Mohu si vzít Hodnotu
            Dim iHour As Integer = CInt(IIf(Me.ZobrazovatHodiny, Me.mTextBox.Text.Substring(0, 2), 0))
            Dim iMinute As Integer = CInt(If(Me.ZobrazovatHodiny, Me.mTextBox.Text.Substring(3, 2), Me.mTextBox.Text.Substring(0, 2)))
            ' Seconds sit at offset 6 or 3 depending on the hour field; without seconds they are
            ' 0.
            Dim iSecond As Integer = CInt(If(Me.ZobrazovatSekundy, Me.mTextBox.Text.Substring(IIf(Me.ZobrazovatHodiny, 6, 3), 2), "0"))

            ' Suppresses the re-render in OnValueChanged so the partly typed field and its
            ' selection survive; the date part of Value is kept.
            mNemenitText = True

            Me.Value = New DateTime(Me.Value.Year, Me.Value.Month, Me.Value.Day, iHour, iMinute, iSecond)
            ' Cleared here as well because assigning an equal Value raises no change callback to
            ' clear it.
            mNemenitText = False
        End If
    End Sub

    ''' <summary>
    ''' Passes every value through unchanged, so a full date and time set from outside are kept as
    ''' given.
    ''' </summary>
    Private Shared Function OnCoerceValue(ByVal d As DependencyObject, ByVal data As Object) As Object
        Return data
    End Function

    ''' <summary>
    ''' Cancelling stops the clipboard operation on the TextBox entirely.
    ''' </summary>
    Private Shared Sub OnCopy(ByVal sender As Object, ByVal e As DataObjectEventArgs)
        e.CancelCommand()
    End Sub

    Private Shared Sub OnPaste(ByVal sender As Object, ByVal e As DataObjectEventArgs)
        e.CancelCommand()
    End Sub

    ''' <summary>
    ''' The command parameter is ignored; the field stepped is whichever one the TextBox has
    ''' selected.
    ''' </summary>
    Private Sub SipkaNahoruPressed(ByVal a0 As Object)
        Call SipkaPressed(1)
    End Sub

    Private Sub SipkaDolePressed(ByVal a0 As Object)
        Call SipkaPressed(-1)
    End Sub

End Class
