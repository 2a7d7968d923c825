' A WPF time-entry control that shows a DateTime's time of day in a templated TextBox as two-digit
' segments joined by colons, with the hour and second segments optionally hidden. A change to
' Value rebuilds the text through TextZValue, and an edit of the text is parsed back into Value
' through mTextBox_TextChanged. The mNemenitText flag stops that round trip from looping. Key
' presses are handled in PreviewKeyDown, which rewrites one segment at a time. Selection changes
' snap the selection to a whole segment, and handlers are detached while the code itself moves the
' caret or rewrites the text.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.ComponentModel
Imports System.Windows.Input
Imports cz.solrovan.common

''' <summary>
''' The template must supply a TextBox named PART_Time; until it is found, mTextBox is Nothing and
''' TextZValue does nothing.
''' </summary>
<TemplatePart(Name:="PART_Time", Type:=GetType(TextBox))> _
Public Class GarmeNixTime
    Inherits UserControl

    'pri rucni zmene hodnot se nemeni text, ale probiha normalni databinding
    'pri programove zmene hodnoty se misto toho zmeni text a ten zmeni hodnotu
    Private mTextBox As TextBox
    ''' <summary>
    ''' Digit-entry phase within the selected segment: 0 means the next digit starts the segment, 1
    ''' means it completes it. Arrow keys and selection snapping reset it to 0.
    ''' </summary>
    Private mPozice As Integer
    ''' <summary>
    ''' Set only around the write to Value in mTextBox_TextChanged, and cleared by OnValueChanged as
    ''' well.
    ''' </summary>
    Private mNemenitText As Boolean = False
    Public Sub New()
        MyBase.New()
    End Sub
    <Category("GarmeNix")> _
    Public Property Value() As DateTime
        Get
            Return CType(GetValue(GarmeNixTime.ValueProperty), DateTime)
        End Get
        Set(ByVal value As DateTime)
            SetValue(GarmeNixTime.ValueProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The DateTime.Now default is evaluated once, when the shared field is initialised, so every
    ''' instance without a set value starts from that same moment; with PropertyChanged as the
    ''' trigger, each parsed edit is pushed to a bound source at once.
    ''' </summary>
    Public Shared ReadOnly ValueProperty As DependencyProperty = _
        DependencyProperty.Register("Value", GetType(DateTime), GetType(GarmeNixTime), _
        New FrameworkPropertyMetadata( _
            DateTime.Now, _
            FrameworkPropertyMetadataOptions.Journal _
            Or FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, _
            New PropertyChangedCallback(AddressOf OnValueChanged), _
            New CoerceValueCallback(AddressOf OnCoerceValue), _
            False, _
            UpdateSourceTrigger.PropertyChanged _
        ) _
    )
    ''' <summary>
    ''' When False, the text has no hour segment, so minutes start at index 0 and seconds at index
    ''' 3.
    ''' </summary>
    <Category("GarmeNix")> _
    Public Property ZobrazovatHodiny() As Boolean
        Get
            Return CBool(GetValue(GarmeNixTime.ZobrazovatHodinyProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(GarmeNixTime.ZobrazovatHodinyProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ZobrazovatHodinyProperty As DependencyProperty = _
        DependencyProperty.Register("ZobrazovatHodiny", GetType(Boolean), GetType(GarmeNixTime), _
        New FrameworkPropertyMetadata(True))
    <Category("GarmeNix")> _
    Public Property ZobrazovatSekundy() As Boolean
        Get
            Return CBool(GetValue(GarmeNixTime.ZobrazovatSekundyProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(GarmeNixTime.ZobrazovatSekundyProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ZobrazovatSekundyProperty As DependencyProperty = _
        DependencyProperty.Register("ZobrazovatSekundy", GetType(Boolean), GetType(GarmeNixTime), _
        New FrameworkPropertyMetadata(True))

    ''' <summary>
    ''' Rebuilds the text from the new Value unless the change came from parsing the text itself.
    ''' </summary>
    Private Shared Sub OnValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim Con As GarmeNixTime = CType(d, GarmeNixTime)
        If Not Con.mNemenitText Then
            TextZValue(Con)
        End If
        Con.mNemenitText = False
    End Sub
    ''' <summary>
    ''' Builds the text from Value and selects its first segment; for example, 9:05:07 with both
    ''' flags on gives "09:05:07", and with seconds hidden gives "09:05".
    ''' </summary>
    Private Shared Sub TextZValue(ByVal Con As GarmeNixTime)
        If Con Is Nothing OrElse Con.mTextBox Is Nothing Then Exit Sub
        ' Detached so that writing the text does not parse it straight back into Value.
        RemoveHandler Con.mTextBox.TextChanged, AddressOf Con.mTextBox_TextChanged
        Con.mTextBox.Text = _
            IIf(Con.ZobrazovatHodiny, Con.Value.Hour.ToString("00") & ":", "") & _
            Con.Value.Minute.ToString("00") & _
            IIf(Con.ZobrazovatSekundy, ":" & Con.Value.Second.ToString("00"), "")
        Con.mTextBox.Select(0, 2)
        ' Removing before adding leaves exactly one subscription, whether or not it was attached
        ' before.
        RemoveHandler Con.mTextBox.TextChanged, AddressOf Con.mTextBox_TextChanged
        AddHandler Con.mTextBox.TextChanged, AddressOf Con.mTextBox_TextChanged
    End Sub
    Private Sub TextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Detached for the whole handler so that caret moves caused by text rewrites do not snap
        ' the selection or reset mPozice mid-entry.
        RemoveHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
        Dim i As Byte = CByte(mTextBox.SelectionStart)
        ' AndAlso binds tighter than OrElse, so numpad digits count only with NumLock on, while
        ' top-row digits always count.
        If e.KeyboardDevice.IsKeyToggled(Key.NumLock) AndAlso e.Key >= Key.NumPad0 AndAlso e.Key <= Key.NumPad9 _
        OrElse e.Key >= Key.D0 AndAlso e.Key <= Key.D9 Then
            ' Digit value from the key offset; for example, Key.D7 minus Key.D0 gives 7.
            Dim j As Integer = CInt(e.Key) - _
                (IIf(CInt(e.Key) < CInt(Key.NumPad0), CInt(Key.D0), CInt(Key.NumPad0)))
            If ZobrazovatHodiny Then
                ' The first hour digit may only be 0 to 2; on the second keystroke, Chars(1) holds
                ' the digit typed first, so after a 2 only 0 to 3 is accepted, which keeps the
                ' hour at 23 or below.
                If i = 0 AndAlso mPozice Mod 2 = 0 Then
                    If j > 2 Then
                        e.Handled = True : AddHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged : Exit Sub
                    End If
                ElseIf i = 0 AndAlso mPozice Mod 2 = 1 Then
                    If mTextBox.Text.Chars(1) = "2" AndAlso j > 3 Then
                        e.Handled = True : AddHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged : Exit Sub
                    End If
                End If
            End If
            ' With hours hidden, each segment sits three characters earlier; for example, the
            ' minutes check moves from index 3 to index 0.
            Dim vOffset1 As Integer = CInt(IIf(ZobrazovatHodiny, 0, -3))

            ' The first keystroke in the minutes or seconds segment is rejected above 5, unless
            ' the segment already starts with a space.
            If i = 3 + vOffset1 AndAlso mPozice Mod 2 = 0 Then
                If mTextBox.Text.Chars(i) <> " " AndAlso j > 5 Then
                    e.Handled = True : AddHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged : Exit Sub
                End If
            End If
            If ZobrazovatSekundy Then
                If i = 6 + vOffset1 AndAlso mPozice Mod 2 = 0 Then
                    If mTextBox.Text.Chars(i) <> " " AndAlso j > 5 Then
                        e.Handled = True : AddHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged : Exit Sub
                    End If
                End If
            End If
            ' The first keystroke turns the segment into a space followed by the digit; for
            ' example, "45" typed over with 1 becomes " 1".
            If mPozice Mod 2 = 0 Then  'prepsat prvni cislici
                mTextBox.Text = _
                    mTextBox.Text.Substring(0, mTextBox.SelectionStart) _
                    & " " & j.ToString() _
                    & mTextBox.Text.Substring(mTextBox.SelectionStart + 2, mTextBox.Text.Length - (mTextBox.SelectionStart + 2))
            Else
                ' The second keystroke shifts the earlier digit left and appends the new one; for
                ' example, " 1" then 9 gives "19".
                mTextBox.Text = _
                    mTextBox.Text.Substring(0, mTextBox.SelectionStart) _
                    & mTextBox.Text.Substring(mTextBox.SelectionStart + 1, 1) _
                    & j.ToString() _
                    & mTextBox.Text.Substring(mTextBox.SelectionStart + 2, mTextBox.Text.Length - (mTextBox.SelectionStart + 2))
            End If
            mPozice = (mPozice + 1) Mod 2
            ' Assigning Text moves the caret, so the same segment is selected again for the next
            ' digit.
            mTextBox.SelectionStart = i : mTextBox.SelectionLength = 2

        ElseIf e.Key = Key.Up Then
            ' Up wraps the first segment at 24 when it holds hours and at 60 otherwise; for
            ' example, "23" becomes "00".
            If i = 0 AndAlso ZobrazovatHodiny Then
                Dim k As Integer = CInt(mTextBox.Text.Substring(i, 2)) + 1
                k = k Mod 24
                mTextBox.Text = k.ToString("00") & mTextBox.Text.Substring(2, mTextBox.Text.Length - 2)
            ElseIf i = 0 AndAlso Not ZobrazovatHodiny Then
                Dim k As Integer = CInt(mTextBox.Text.Substring(i, 2)) + 1
                k = k Mod 60
                mTextBox.Text = k.ToString("00") + mTextBox.Text.Substring(2)
            Else
                Dim k As Integer = CInt(mTextBox.Text.Substring(i, 2)) + 1
                k = k Mod 60
                ' The middle segment keeps its tail from index 5, while the segment at index 6 is
                ' last and has no tail.
                If i = 3 Then
                    mTextBox.Text = _
                        mTextBox.Text.Substring(0, CInt(i)) _
                        & k.ToString("00") _
                        & mTextBox.Text.Substring(5)
                Else
                    mTextBox.Text = _
                        mTextBox.Text.Substring(0, CInt(i)) _
                        & k.ToString("00")
                End If
            End If
            mTextBox.Select(CInt(i), 2)
            mPozice = 0 'zacina prvni cislici

        ElseIf e.Key = Key.Down Then

            If i = 0 AndAlso ZobrazovatHodiny Then
                Dim k As Integer = CInt(mTextBox.Text.Substring(i, 2))
                ' A zero is treated as 24 (or 60) before subtracting, so "00" goes down to "23"
                ' (or "59") instead of going negative.
                k = (CInt(IIf(k = 0, 24, k)) - 1) Mod 24
                mTextBox.Text = k.ToString("00") & mTextBox.Text.Substring(2, mTextBox.Text.Length - 2)
            ElseIf i = 0 AndAlso Not ZobrazovatHodiny Then
                Dim k As Integer = CInt(mTextBox.Text.Substring(i, 2))
                k = (CInt(IIf(k = 0, 60, k)) - 1) Mod 60
                mTextBox.Text = k.ToString("00") + mTextBox.Text.Substring(2)
            Else
                Dim k As Integer = CInt(mTextBox.Text.Substring(i, 2))
                k = (CInt(IIf(k = 0, 60, k)) - 1) Mod 60
                If i = 3 Then
                    mTextBox.Text = mTextBox.Text.Substring(0, CInt(i)) _
                        & k.ToString("00") _
                        & mTextBox.Text.Substring(5)
                Else
                    mTextBox.Text = mTextBox.Text.Substring(0, CInt(i)) _
                        & k.ToString("00")
                End If
            End If
            mTextBox.Select(CInt(i), 2)
            mPozice = 0 'zacina prvni cislici

        ElseIf e.Key = Key.Left Then
            ' Before moving one segment left, the segment being left is reformatted through CDec
            ' and "00", so a half-typed " 5" becomes "05".
            If i = 6 Then
                '5->3
                mTextBox.Text = mTextBox.Text.Substring(0, 6) & _
                    CDec(mTextBox.Text.Substring(6, 2)).ToString("00")
                mTextBox.Select(3, 2)
                mPozice = 0 'zacina prvni cislici
            ElseIf i = 3 Then
                '2->0
                mTextBox.Text = mTextBox.Text.Substring(0, 3) & _
                    CDec(mTextBox.Text.Substring(3, 2)).ToString("00") & _
                    mTextBox.Text.Substring(5)
                mTextBox.Select(0, 2)
                mPozice = 0 'zacina prvni cislici
            Else
                'nic nedelat
            End If

        ElseIf e.Key = Key.Right Then
            ' Moving right reformats the segment being left in the same way and selects the next
            ' one.
            If i = 0 Then
                '0->3
                mTextBox.Text = CDec(mTextBox.Text.Substring(0, 2)).ToString("00") & _
                    mTextBox.Text.Substring(2)
                mTextBox.Select(3, 2)
                mPozice = 0 'zacina prvni cislici
            ElseIf i = 3 AndAlso ZobrazovatSekundy Then
                '3->5 (3->6)
                mTextBox.Text = mTextBox.Text.Substring(0, 3) _
                    & CDec(mTextBox.Text.Substring(3, 2)).ToString("00") _
                    & mTextBox.Text.Substring(5)
                ' With hours hidden, the segment at 3 is already the last one, so the selection
                ' stays there.
                mTextBox.Select(CInt(IIf(ZobrazovatHodiny, 6, 3)), 2)
                mPozice = 0 'zacina prvni cislici
            Else
                'nic nedelat
            End If
        End If

        ' Every key except Tab and back-tab is marked handled, so the TextBox never inserts or
        ' deletes characters itself; only the rewrites above change the text.
        e.Handled = Not (e.Key = Key.Tab OrElse e.Key = Key.OemBackTab)

        RemoveHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
        AddHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
    End Sub
    Private Sub mTextBox_SelectionChanged(sender As Object, e As RoutedEventArgs)
        RemoveHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
        Dim Pozice As Integer = mTextBox.SelectionStart
        ' Fires on any caret or selection that is not exactly one two-character segment, such as a
        ' mouse click inside a segment or a drag across segments.
        If mTextBox.SelectionLength <> 2 OrElse _
                Not {0, 3, 6}.Contains(mTextBox.SelectionStart) Then
            'mepr kurzor zameril nejakou blbost (slo by pres radek, ne pres segment, oznacit jen necastecne)
            'zaokrouhli to na segmenty hodin, minutu a sekund
            zformatujText()
            ' Snaps to the segment that contains the old caret; for example, a click at index 4
            ' selects (3, 2).
            If Pozice < 3 Then
                mTextBox.Select(0, 2) : mPozice = 0 'zacina prvni cislici
            ElseIf Pozice < 6 Then
                mTextBox.Select(3, 2) : mPozice = 0 'zacina prvni cislici
            Else
                mTextBox.Select(6, 2) : mPozice = 0 'zacina prvni cislici
            End If
        ElseIf mTextBox.SelectionLength <> 2 Then
            mTextBox.Select(0, 2)
        Else
            've vsech ostatnich pripadech nechat vybrat, co vybral uzivatel myskou
        End If
        RemoveHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
        AddHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
    End Sub
    ''' <summary>
    ''' Rewrites each segment as two digits, keeping the selection start; a text of any other length
    ''' is rebuilt from Value instead.
    ''' </summary>
    Private Sub zformatujText()
        Try
            ' A length of 8 occurs only when hours and seconds are both shown, so the flag checks
            ' inside this branch never drop a segment.
            If mTextBox.Text.Length = 8 Then
                RemoveHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged

                Dim Pozice As Integer = mTextBox.SelectionStart

                Dim Hod As Decimal = If(ZobrazovatHodiny, CDec(mTextBox.Text.Substring(0, 2)), 0)
                Dim Min As Decimal = CDec(mTextBox.Text.Substring(3, 2))
                Dim Sek As Decimal = If(ZobrazovatSekundy, CDec(mTextBox.Text.Substring(6, 2)), 0)

                mTextBox.Text = _
                    IIf(ZobrazovatHodiny, Hod.ToString("00") & ":", "") & _
                    Min.ToString("00") & _
                    IIf(ZobrazovatSekundy, ":" & Sek.ToString("00"), "")
                mTextBox.Select(Pozice, 2)

                RemoveHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
                AddHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
            Else
                TextZValue(Me)
            End If
        Catch ex As Exception
            TextZValue(Me)
            clsLogError.LogError(ex)
            Throw
        End Try
    End Sub
    Private Sub mTextBox_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        ' The text is parsed only when it has the full expected length: 8 with both flags on, 5
        ' with one of them on, and 2 with both off.
        If mTextBox.Text.Length = IIf(ZobrazovatHodiny, 1, 0) * 3 + 2 + IIf(ZobrazovatSekundy, 1, 0) * 3 Then
            Dim Hod As Integer = CInt(IIf(ZobrazovatHodiny, CInt(mTextBox.Text.Substring(0, 2)), 0))
            Dim Min As Integer = If(ZobrazovatHodiny, CInt(mTextBox.Text.Substring(3, 2)), CInt(mTextBox.Text.Substring(0, 2)))
            Dim Sek As Integer = If(ZobrazovatSekundy, CInt(mTextBox.Text.Substring(IIf(ZobrazovatHodiny, 6, 3), 2)), 0)
            ' Set before writing Value so OnValueChanged leaves the text alone; otherwise the text
            ' would be rebuilt from Value, dropping the selection and a half-typed segment.
            ' The flag is cleared again after the write.
            mNemenitText = True
            ' Only the time of day is replaced; the year, month and day of the current Value are
            ' kept.
            Value = New Date(Value.Year, Value.Month, Value.Day, Hod, Min, Sek)
            ' Needed even when Value is unchanged, because then no property-changed callback runs
            ' to clear the flag.
            mNemenitText = False
        End If

    End Sub
    ''' <summary>
    ''' Returns the value unchanged, so no coercion is applied.
    ''' </summary>
    Private Shared Function OnCoerceValue(ByVal d As DependencyObject,
          ByVal data As Object) As Object
        Return data
    End Function
    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        ' Unhooks the TextBox from any earlier template so that its handlers stop driving this
        ' control.
        If Not mTextBox Is Nothing Then
            RemoveHandler mTextBox.PreviewKeyDown, AddressOf TextBox_PreviewKeyDown
            RemoveHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
            RemoveHandler mTextBox.TextChanged, AddressOf mTextBox_TextChanged
        End If
        mTextBox = CType(GetTemplateChild("PART_Time"), TextBox)
        If Not mTextBox Is Nothing Then
            RemoveHandler mTextBox.PreviewKeyDown, AddressOf TextBox_PreviewKeyDown
            RemoveHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
            RemoveHandler mTextBox.TextChanged, AddressOf mTextBox_TextChanged
            AddHandler mTextBox.PreviewKeyDown, AddressOf TextBox_PreviewKeyDown
            AddHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
            AddHandler mTextBox.TextChanged, AddressOf mTextBox_TextChanged
            ' Shows the current Value as soon as the TextBox exists.
            TextZValue(Me)
            ' Copy and paste are cancelled, so the text changes only through the key handling and
            ' the formatting in this class.
            DataObject.AddCopyingHandler( _
                mTextBox, _
                (Sub(sender As Object, e As DataObjectEventArgs)
                     e.CancelCommand()
                 End Sub))
            DataObject.AddPastingHandler( _
                mTextBox, _
                (Sub(sender As Object, e As DataObjectEventArgs)
                     e.CancelCommand()
                 End Sub))
        End If
    End Sub
    ''' <summary>
    ''' Points the default style key at this type, so the control's template is looked up by its own
    ''' type.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(GarmeNixTime), _
        New FrameworkPropertyMetadata(GetType(GarmeNixTime)))
    End Sub
End Class
