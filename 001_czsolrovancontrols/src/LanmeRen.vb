' Implements a WPF date entry control whose template text box shows the date as day.month.year and
' is edited only through keys handled here. The Den, Mesic and Rok properties parse and rewrite
' the three dot-separated segments of that text. Every rewrite raises TextChanged, which pushes
' the parsed date into SelectedDate, while outside changes to SelectedDate flow back into the text
' through TextZValue. DisplayDateStart and DisplayDateEnd bound arrow-key stepping, focus loss and
' the range callbacks, and the NastavDataTlacika dates are mirrored into PridavnaTlacitka as date
' and command pairs. OnApplyTemplate must run before any editing, because without the text box the
' segment setters do nothing.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports System.Windows
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Automation.Peers
Imports System.Windows.Markup
Imports cz.solrovan.common
Imports System.Windows.Input
Imports System.Collections.Specialized


''' <summary>
''' Names the template text box that OnApplyTemplate looks up through PART_Date; a template without
''' it leaves the control with no editable text.
''' </summary>
<TemplatePart(Name:=LanmeRen.PART_Date, Type:=GetType(TextBox))>
Public Class LanmeRen
    Inherits UserControl

    ''' <summary>
    ''' Pairs a date from NastavDataTlacika with a command that writes that date into the text;
    ''' nastavCommandyProPridavnaData builds one per date.
    ''' </summary>
    Public Structure PridavnaData
        Public Property Datum As DateTime
        Public Property Command As ICommand
        Public Sub New(ByVal Datum As DateTime, ByVal Command As ICommand)
            Me.Datum = Datum
            Me.Command = Command
        End Sub

    End Structure


    Friend Const PART_Date As String = "PART_Date"
    ''' <summary>
    ''' Defaults to today and binds two-way by default; the callback keeps the text, mPuvodniRok and
    ''' the value in step.
    ''' </summary>
    Public Shared ReadOnly SelectedDateProperty As DependencyProperty = DependencyProperty.Register("SelectedDate", GetType(Date?), GetType(LanmeRen), New FrameworkPropertyMetadata(DateTime.Today, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf SelectedDate_PropertyChanged)))

    Public Shared ReadOnly DisplayDateEndProperty As DependencyProperty = DependencyProperty.Register("DisplayDateEnd", GetType(Date?), GetType(LanmeRen), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf DisplayDateEnd_Changed)))

    Public Shared ReadOnly DisplayDateStartProperty As DependencyProperty = DependencyProperty.Register("DisplayDateStart", GetType(Date?), GetType(LanmeRen), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf DisplayDateStart_Changed)))

    ''' <summary>
    ''' Assigning a new collection rebuilds PridavnaTlacitka and subscribes to its changes; WPF does
    ''' not run the callback for the default value, so nothing is built until a collection is
    ''' assigned.
    ''' </summary>
    Public Shared ReadOnly NastavDataTlacikaProperty As DependencyProperty = DependencyProperty.Register("NastavDataTlacika", GetType(ObservableCollection(Of DateTime)), GetType(LanmeRen), New FrameworkPropertyMetadata(New ObservableCollection(Of DateTime), AddressOf NastavTlacitka_Changed))

    ''' <summary>
    ''' Read-only to callers; only this class replaces the collection, and
    ''' nastavCommandyProPridavnaData refills it in place.
    ''' </summary>
    Private Shared ReadOnly PridavnaTlacitkaPropertyKey As DependencyPropertyKey = DependencyProperty.RegisterReadOnly("PridavnaTlacitka", GetType(ObservableCollection(Of PridavnaData)), GetType(LanmeRen), New FrameworkPropertyMetadata(New ObservableCollection(Of PridavnaData)))
    Public Shared ReadOnly PridavnaTlacitkaProperty As DependencyProperty = PridavnaTlacitkaPropertyKey.DependencyProperty

    ''' <summary>
    ''' Null until OnApplyTemplate finds PART_Date; while it is null the Den, Mesic and Rok getters
    ''' fall back to 1, 1 and 2000 through their Catch blocks.
    ''' </summary>
    Private mTextBox As TextBox
    ''' <summary>
    ''' Year of the last accepted date, used instead of a typed year that is outside the bound years
    ''' or outside 1900–2100 in opravRok.
    ''' </summary>
    Private mPuvodniRok As Integer
    ''' <summary>
    ''' True while mTextBox_TextChanged writes SelectedDate, so SelectedDate_PropertyChanged does
    ''' not rewrite the text being typed.
    ''' </summary>
    Private mNemenitText As Boolean = False
    ''' <summary>
    ''' Digits typed into the current segment since the last navigation or reset; its parity picks
    ''' the first or second digit of day and month, and every fourth year digit starts a new year.
    ''' </summary>
    Private mPozice As Integer

    Public Property PridavnaTlacitka As ObservableCollection(Of PridavnaData)
        Get
            Return GetValue(PridavnaTlacitkaProperty)
        End Get
        Private Set(ByVal value As ObservableCollection(Of PridavnaData))
            SetValue(PridavnaTlacitkaPropertyKey, value)
        End Set
    End Property

    Public Property NastavDataTlacika As ObservableCollection(Of DateTime)
        Get
            Return GetValue(NastavDataTlacikaProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of DateTime))
            SetValue(NastavDataTlacikaProperty, value)
        End Set
    End Property

    Public Property SelectedDate As Date?

        Get
            Return GetValue(SelectedDateProperty)
        End Get
        Set(ByVal value As Date?)
            ' Only the year is compared with the bounds, so a date in a boundary year but outside
            ' the exact start or end is stored unchanged; a null value is stored as it is.
            If (value.HasValue) Then
                ' The stored date is value. Only when its year lies outside the bounds is
                ' mPuvodniRok used as the year instead.
                SetValue(SelectedDateProperty, If((((value.Value.Year >= Me.DejDisplayDateStart.Year) And (value.Value.Year <= Me.DejDisplayDateEnd.Year))), value.Value, New DateTime(mPuvodniRok, value.Value.Month, value.Value.Day)))
            Else
                SetValue(SelectedDateProperty, value)
            End If
        End Set
    End Property

    Public Property DisplayDateStart As Date?

        Get
            Return GetValue(DisplayDateStartProperty)

        End Get
        Set(ByVal value As Date?)
            SetValue(DisplayDateStartProperty, value)

        End Set
    End Property

    Public Property DisplayDateEnd As Date?

        Get
            Return GetValue(DisplayDateEndProperty)
        End Get
        Set(ByVal value As Date?)
            SetValue(DisplayDateEndProperty, value)
        End Set
    End Property

    Shared Sub New()
        ' Makes the control look up its style by its own type, so a default style keyed to
        ' LanmeRen supplies the template holding PART_Date.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(LanmeRen), New FrameworkPropertyMetadata(GetType(LanmeRen)))

    End Sub

    Public Sub New()
        ' Gives each instance its own collection rather than the single instance held as the
        ' metadata default.
        Me.PridavnaTlacitka = New ObservableCollection(Of PridavnaData)
    End Sub

    Public ReadOnly Property NastavDnesCommand As ICommand
        Get
            ' Builds a new command on each read; it writes today through the Datum setter without
            ' checking the display bounds.
            Return New clsGenericCommand(Sub() Me.Datum = Date.Today)
        End Get
    End Property

    Public ReadOnly Property ZobrazitTlacitkoDnes As Visibility
        Get
            ' Visible only when today lies within the effective bounds, fallback dates included;
            ' the value is recomputed on each read.
            If (Date.Compare(Date.Today, Me.DejDisplayDateStart) >= 0) And (Date.Compare(Date.Today, Me.DejDisplayDateEnd) <= 0) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        ' Detaches from a previous text box so that a reapplied template does not leave the old
        ' box wired to this control.
        If (Not mTextBox Is Nothing) Then
            RemoveHandler mTextBox.PreviewKeyDown, AddressOf TextBox_PreviewKeyDown
            RemoveHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
            RemoveHandler mTextBox.TextChanged, AddressOf mTextBox_TextChanged
            RemoveHandler mTextBox.LostFocus, AddressOf mTextBox_LostFocus
        End If
        mTextBox = GetTemplateChild(PART_Date)
        If (Not mTextBox Is Nothing) Then
            AddHandler mTextBox.PreviewKeyDown, AddressOf TextBox_PreviewKeyDown
            AddHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
            AddHandler mTextBox.TextChanged, AddressOf mTextBox_TextChanged
            AddHandler mTextBox.LostFocus, AddressOf mTextBox_LostFocus
            ' Copy and paste are cancelled, so the text changes only through the key handling
            ' below and the segment setters.
            DataObject.AddCopyingHandler(mTextBox, Sub(sender As Object, e As DataObjectEventArgs) e.CancelCommand())
            DataObject.AddPastingHandler(mTextBox, Sub(sender As Object, e As DataObjectEventArgs) e.CancelCommand())
            ' Fills the new text box from SelectedDate, or from today when it is null.
            TextZValue(Me)
        End If
    End Sub

    ''' <summary>
    ''' Returns the index of the XtyVyskyt-th occurrence of Znak, counting from 1, or -1 if there
    ''' are fewer; for "15.3.2024" and the second dot it returns 4.
    ''' </summary>
    Private Function IndexOf(ByVal Retezec As String, ByVal Znak As Char, ByVal XtyVyskyt As Integer) As Integer
        Dim PocitadloVyskytu As Integer = 0
        For I As Integer = 0 To Retezec.Length - 1
            If (Retezec(I) = Znak) Then
                PocitadloVyskytu = PocitadloVyskytu + 1
                If (PocitadloVyskytu = XtyVyskyt) Then Return I
            End If
        Next
        Return -1
    End Function

    Private Sub mTextBox_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)

        ' The flag tells SelectedDate_PropertyChanged that this change came from the text, so it
        ' leaves the text and caret alone.
        mNemenitText = True
        ' Text that is not a valid date, such as 31.2.2024 while the month is being changed,
        ' throws in the Date constructor and is skipped, leaving SelectedDate as it was.
        On Error GoTo Ingorovat
        Me.SelectedDate = New Date(Rok, Mesic, Den)
Ingorovat:
        mNemenitText = False
    End Sub

    Private Property Den As Integer

        Get
            Try
                ' The day is the text before the first dot, converted implicitly to Integer; any
                ' failure yields 1.
                Return Me.mTextBox.Text.Substring(0, mTextBox.Text.IndexOf("."))
            Catch
                Return 1
            End Try

        End Get
        Set(ByVal value As Integer)
            ' Rebuilds the whole text with the other two segments re-read from the current text,
            ' then selects the new segment. SelectionChanged is detached so its segment snapping
            ' does not run during the write, but TextChanged still fires and updates SelectedDate.
            If Not mTextBox Is Nothing Then
                RemoveHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
                Me.mTextBox.Text = value.ToString & "." & Mesic.ToString & "." & Rok.ToString
                Me.mTextBox.Select(0, value.ToString().Length)
                AddHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
            End If
        End Set
    End Property

    Private Property Mesic As Integer
        Get
            Try
                Dim pozice As Integer
                Dim zpozice As Integer
                pozice = IndexOf(mTextBox.Text, "."c, 1)
                zpozice = IndexOf(Me.mTextBox.Text, "."c, 2)
                ' The month is the text between the first and second dot; with fewer than two dots
                ' Substring throws and 1 is returned.
                Return Me.mTextBox.Text.Substring(pozice + 1, zpozice - pozice - 1)
            Catch
                Return 1
            End Try

        End Get
        Set(ByVal value As Integer)
            If (Not Me.mTextBox Is Nothing) Then
                RemoveHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
                Me.mTextBox.Text = Den.ToString & "." & value.ToString & "." & Rok.ToString
                ' The day is clamped to the new month's length, so 31.1.2024 set to month 2
                ' becomes 31.2.2024 and then 29.2.2024.
                If (Den > maxDay(Rok, value)) Then Den = maxDay(Rok, value)
                Me.mTextBox.Select(Me.mTextBox.Text.IndexOf(".") + 1, value.ToString().Length)
                AddHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
            End If
        End Set
    End Property

    Private Property Rok As Integer
        Get
            Try
                ' The year is everything after the second dot; a failure yields 2000.
                Return Me.mTextBox.Text.Substring(IndexOf(Me.mTextBox.Text, "."c, 2) + 1)
            Catch ex As Exception
                Return 2000
            End Try

        End Get
        Set(ByVal value As Integer)
            If (Not Me.mTextBox Is Nothing) Then
                RemoveHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
                Me.mTextBox.Text = Den.ToString & "." & Mesic.ToString & "." & value.ToString
                ' The clamp runs only for a year above the start bound's year, so a partial year
                ' that is still below it while being typed leaves the day unchanged.
                If (value > Me.DejDisplayDateStart.Year) AndAlso (Den > maxDay(value, Mesic)) Then Den = maxDay(value, Mesic)
                Me.mTextBox.Select(IndexOf(Me.mTextBox.Text, "."c, 2) + 1, value.ToString().Length)
                AddHandler mTextBox.SelectionChanged, AddressOf mTextBox_SelectionChanged
            End If
        End Set
    End Property

    ''' <summary>
    ''' Moves the selection through day, month, year and back to day, starting from the segment that
    ''' holds the caret, then completes a partially typed year.
    ''' </summary>
    Private Sub posunNaDalsiPozici()
        Dim prvniPozice = IndexOf(Me.mTextBox.Text, "."c, 1)
        Dim druhaPozice = IndexOf(Me.mTextBox.Text, "."c, 2)

        If (mTextBox.SelectionStart < prvniPozice) Then
            mTextBox.Select(prvniPozice + 1, Me.Mesic.ToString().Length)

        ElseIf (mTextBox.SelectionStart < druhaPozice) Then
            mTextBox.Select(druhaPozice + 1, Me.Rok.ToString().Length)
        Else
            mTextBox.Select(0, prvniPozice)
        End If
        Me.opravRok()
    End Sub

    ''' <summary>
    ''' Runs the same cycle backwards: day goes to year, month to day, and year to month.
    ''' </summary>
    Private Sub posunNaPredchoziPozici()
        Dim prvniPozice = IndexOf(Me.mTextBox.Text, "."c, 1)
        Dim druhaPozice = IndexOf(Me.mTextBox.Text, "."c, 2)

        If (Me.mTextBox.SelectionStart < prvniPozice) Then
            mTextBox.Select(druhaPozice + 1, Me.Rok.ToString().Length)
        ElseIf (Me.mTextBox.SelectionStart < druhaPozice) Then
            mTextBox.Select(0, prvniPozice)
        Else
            mTextBox.Select(prvniPozice + 1, Me.Mesic.ToString().Length)
        End If

        Me.opravRok()
    End Sub

    Private Sub TextBox_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        ' SelectionStart picks the segment the key acts on: before the first dot is the day,
        ' before the second dot the month, and after it the year.
        Dim pozice As Byte = Me.mTextBox.SelectionStart
        Dim zpozice As Integer
        ' Number-pad digits count only with Num Lock on; the digit's value is the key's offset
        ' from D0 or NumPad0.
        If (e.KeyboardDevice.IsKeyToggled(Key.NumLock) AndAlso (e.Key >= Key.NumPad0 AndAlso e.Key <= Key.NumPad9)) OrElse (e.Key >= Key.D0 AndAlso e.Key <= Key.D9) Then
            zpozice = e.Key - IIf(e.Key < Key.NumPad0, Key.D0, Key.NumPad0)
            If (pozice < Me.mTextBox.Text.IndexOf(".")) Then
                ' A second day digit is refused when it would exceed the month's length, for
                ' example 3 then 2 in February; a 0 after a typed 0 is refused because the day
                ' would be below 1.
                If ((mPozice Mod 2 = 1) AndAlso (Me.Den * 10 + zpozice > Me.maxDay(Me.Rok, Mesic))) OrElse (Me.Den * 10 + zpozice < 1) Then
                    e.Handled = True
                    Exit Sub
                End If

                If mPozice Mod 2 = 0 Then
                    Den = zpozice

                Else
                    ' The second digit is appended to the single digit already in the text, so "3"
                    ' and 1 give 31.
                    Den = Me.mTextBox.Text(0) & zpozice
                End If
                e.Handled = True
                mPozice += 1
                Exit Sub
            ElseIf (pozice < IndexOf(Me.mTextBox.Text, "."c, 2)) Then
                ' A second month digit is accepted only after a first digit of 1, giving 10, 11 or
                ' 12; other cases fall through and are swallowed at the end of the handler without
                ' advancing mPozice.
                If (mPozice Mod 2 = 1) Then
                    If (zpozice > 2) AndAlso (Me.Mesic = 1) Then
                        e.Handled = True
                        Exit Sub
                    End If
                    If ((Me.Mesic = 1) AndAlso (zpozice <= 2)) And (zpozice >= 0) Then
                        e.Handled = True
                        Mesic = Mesic * 10 + zpozice
                        mPozice += 1
                        Exit Sub
                    End If
                Else
                    ' A first month digit of 0 is not applied; it falls through and is swallowed
                    ' below.
                    If (zpozice <> 0) Then
                        Mesic = zpozice
                        e.Handled = True
                        mPozice += 1
                        Exit Sub
                    End If

                End If
            Else
                ' Every fourth digit starts a new year and saves the current one in mPuvodniRok so
                ' that opravRok can restore it; typing 2, 0, 2, 5 gives 2, 20, 202, 2025.
                If mPozice Mod 4 = 0 Then
                    mPuvodniRok = Me.Rok
                    Me.Rok = zpozice
                    mPozice += 1
                Else
                    Me.Rok = Rok * 10 + zpozice
                    mPozice += 1
                End If
                e.Handled = True
                Exit Sub
            End If
        End If


        ' Up steps the caret's segment forward only if the result stays at or before the end
        ' bound. The day wraps from the month's last day to 1, the month wraps from 12 to 1 in the
        ' same year, and the year step caps the day to the target month's length.
        If e.Key = Key.Up Then

            If pozice < Me.mTextBox.Text.IndexOf(".") Then
                Dim DenPlusJeden As Integer = Den
                DenPlusJeden += 1
                If (Date.Compare(New Date(Rok, Mesic, IIf(maxDay(Rok, Mesic) < DenPlusJeden, 1, DenPlusJeden)), Me.DejDisplayDateEnd) <= 0) Then Den = IIf(maxDay(Rok, Mesic) < DenPlusJeden, 1, DenPlusJeden)
            ElseIf pozice < IndexOf(Me.mTextBox.Text, "."c, 2) Then
                If (Date.Compare(New Date(Rok, IIf(Mesic = 12, 1, Mesic + 1), Math.Min(Den, maxDay(Rok, IIf(Mesic = 12, 1, Mesic + 1)))), Me.DejDisplayDateEnd) <= 0) Then Mesic = IIf(Mesic = 12, 1, Mesic + 1)
            Else
                If (Date.Compare(New Date(Rok + 1, Mesic, Math.Min(Den, maxDay(Rok + 1, Mesic))), Me.DejDisplayDateEnd) <= 0) Then Rok = Rok + 1
            End If
            e.Handled = True
            mPozice = 0
            opravRok()
            Exit Sub
        End If

        ' Down mirrors Up against the start bound; day 1 wraps to the month's last day.
        If e.Key = Key.Down Then
            If pozice < Me.mTextBox.Text.IndexOf(".") Then
                Dim denMinusJeden As Integer = Den
                If (Date.Compare(New Date(Rok, Mesic, IIf(denMinusJeden = 1, maxDay(Rok, Mesic), denMinusJeden - 1)), Me.DejDisplayDateStart) >= 0) Then Den = IIf(denMinusJeden = 1, maxDay(Rok, Mesic), denMinusJeden - 1)
            ElseIf pozice < IndexOf(Me.mTextBox.Text, "."c, 2) Then
                If (Date.Compare(New Date(Rok, IIf(Mesic = 1, 12, Mesic - 1), Math.Min(Den, maxDay(Rok, IIf(Mesic = 1, 12, Mesic - 1)))), Me.DejDisplayDateStart) >= 0) Then Mesic = IIf(Mesic = 1, 12, Mesic - 1)

            Else
                If (Date.Compare(New Date(Rok - 1, Mesic, Math.Min(Den, maxDay(Rok - 1, Mesic))), Me.DejDisplayDateStart) >= 0) Then Rok = Rok - 1
            End If
            mPozice = 0
            e.Handled = True
            opravRok()
            Exit Sub
        End If

        If e.Key = Key.Left Then
            posunNaPredchoziPozici()
            mPozice = 0
        ElseIf (e.Key = Key.Right Or e.Key = Key.OemPeriod Or e.Key = Key.OemComma) Then
            posunNaDalsiPozici()
            mPozice = 0
        End If
        ' All other keys, including Backspace, Delete and letters, are swallowed; only Tab and
        ' OemBackTab pass so that focus can leave the control.
        e.Handled = If(e.Key = Key.Tab OrElse e.Key = Key.OemBackTab, False, True)
    End Sub


    ''' <summary>
    ''' Month length, taken as the day before the first of the next month: for 2024 and 2 that is
    ''' 29. A month outside 1–12 makes the DateTime constructor throw.
    ''' </summary>
    Private Function maxDay(ByVal Rok As Integer, ByVal Mesic As Integer) As Integer
        Dim datum As Date = New DateTime(Rok, Mesic, 1)
        Return datum.AddMonths(1).AddDays(-1).Day
    End Function

    ''' <summary>
    ''' Keeps the selection on a whole segment, selecting the day, month or year that contains the
    ''' caret. The handler detaches itself first because its own Select calls would raise
    ''' SelectionChanged again.
    ''' </summary>
    Private Sub mTextBox_SelectionChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        RemoveHandler mTextBox.SelectionChanged, AddressOf Me.mTextBox_SelectionChanged
        Dim PresneOdkud As Integer
        Dim PrvniPozice As Integer
        Dim DruhaPozice As Integer
        PresneOdkud = Me.mTextBox.SelectionStart
        PrvniPozice = IndexOf(Me.mTextBox.Text, "."c, 1)
        DruhaPozice = IndexOf(Me.mTextBox.Text, "."c, 2)

        ' When a bare caret moves from the year into the day or month, a partial year is completed
        ' first and the caret is then put back.
        If (Me.Rok.ToString().Length < 4) AndAlso (PresneOdkud <= DruhaPozice) AndAlso (Me.mTextBox.SelectionLength = 0) Then
            Me.opravRok()
            Me.mTextBox.SelectionStart = PresneOdkud
        End If
        If PresneOdkud < PrvniPozice Then
            Me.mTextBox.Select(0, Me.Den.ToString().Length)
        ElseIf PresneOdkud < DruhaPozice Then
            Me.mTextBox.Select(PrvniPozice + 1, Me.Mesic.ToString().Length)
        Else
            Me.mTextBox.Select(DruhaPozice + 1, Me.Rok.ToString().Length)
        End If
        RemoveHandler mTextBox.SelectionChanged, AddressOf Me.mTextBox_SelectionChanged
        AddHandler mTextBox.SelectionChanged, AddressOf Me.mTextBox_SelectionChanged

    End Sub

    ''' <summary>
    ''' Completes a partial year: below the limit it becomes 20xx, below 100 it becomes 19xx, and
    ''' any other year outside 1900–2100 reverts to mPuvodniRok.
    ''' </summary>
    Private Sub opravRok()
        ' Static, so the limit is computed once per instance: the first year of the current decade
        ' plus 19, minus 2000. For example, it is 39 when the decade starts at 2020, which turns
        ' 24 into 2024 and 85 into 1985.
        Static hraniceRoku As Object = DateTime.Today.Year \ 10 * 10 + 19 - 2000
        If Me.Rok < hraniceRoku Then
            Me.Rok = Me.Rok + 2000
        ElseIf Me.Rok < 100 Then
            Me.Rok = Me.Rok + 1900
        ElseIf (Me.Rok < 1900 Or Me.Rok > 2100) Then
            Me.Rok = mPuvodniRok
        End If
        mPozice = 0
    End Sub


    ''' <summary>
    ''' Rewrites the text from the parsed segments, completes the year and reselects the segment
    ''' that held the caret; on any exception the text is rebuilt from SelectedDate instead.
    ''' </summary>
    Private Sub zformatujText()

        Try
            RemoveHandler mTextBox.SelectionChanged, AddressOf Me.mTextBox_SelectionChanged
            Dim pozice As Integer
            pozice = Me.mTextBox.SelectionStart
            Dim spozice As Byte = IIf(pozice < Me.mTextBox.Text.IndexOf("."), 0, IIf(pozice < IndexOf(Me.mTextBox.Text, "."c, 2), 1, 2))
            Me.mTextBox.Text = CStr(Me.Den) & "." & CStr(Me.Mesic) & "." & CStr(Me.Rok)
            opravRok()

            Select Case spozice
                Case 0
                    Me.mTextBox.Select(0, Me.Den.ToString().Length)
                Case 1
                    Me.mTextBox.Select(Me.mTextBox.Text.IndexOf(".") + 1, Me.Mesic.ToString().Length)
                Case 2
                    Me.mTextBox.Select(IndexOf(Me.mTextBox.Text, "."c, 2), Me.Rok.ToString().Length)
            End Select

            Exit Sub
        Catch ex As Exception
            TextZValue(Me)
        Finally
            RemoveHandler mTextBox.SelectionChanged, AddressOf Me.mTextBox_SelectionChanged
            AddHandler mTextBox.SelectionChanged, AddressOf Me.mTextBox_SelectionChanged
        End Try

    End Sub


    ''' <summary>
    ''' Writes SelectedDate, or today when it is null, into the text and selects the day.
    ''' TextChanged is detached meanwhile so the write does not feed back into SelectedDate, and
    ''' removing before adding keeps a single subscription.
    ''' </summary>
    Private Shared Sub TextZValue(ByVal Con As LanmeRen)

        If (Not Con Is Nothing) AndAlso (Not Con.mTextBox Is Nothing) Then
            RemoveHandler Con.mTextBox.TextChanged, AddressOf Con.mTextBox_TextChanged
            Con.mPozice = 0

            If (Con.SelectedDate.HasValue) Then
                Con.mTextBox.Text = CStr(Con.SelectedDate.Value.Day) & "." & CStr(Con.SelectedDate.Value.Month) & "." & CStr(Con.SelectedDate.Value.Year)
            Else
                Con.mTextBox.Text = Today.Day & "." & Today.Month & "." & Today.Year
            End If
            Con.mTextBox.Select(0, Con.Den.ToString().Length)
            RemoveHandler Con.mTextBox.TextChanged, AddressOf Con.mTextBox_TextChanged
            AddHandler Con.mTextBox.TextChanged, AddressOf Con.mTextBox_TextChanged
        End If

    End Sub

    ''' <summary>
    ''' Rewrites the text only for changes that did not come from typing, and records the new year
    ''' as the fallback. A null SelectedDate makes the comparison below Nothing, which If treats as
    ''' false, so a cleared date stays null while the text shows today.
    ''' </summary>
    Private Shared Sub SelectedDate_PropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim Con As LanmeRen = d
        If (Not Con.mNemenitText) Then TextZValue(Con)
        Con.mPuvodniRok = If(Con.SelectedDate.HasValue, Con.SelectedDate.Value.Year, Con.Rok)
        Con.mNemenitText = False
        ' Without the template there is no text to read Datum from, so the value stays as bound.
        If Con.mTextBox IsNot Nothing AndAlso Con.SelectedDate <> Con.Datum Then
            Con.SelectedDate = Con.Datum
        End If
    End Sub

    ''' <summary>
    ''' On leaving the box, a partial year is completed, a year outside the bound years is replaced
    ''' by mPuvodniRok, and a day of 0 becomes 1. The date is then clamped into the bounds and
    ''' written back through Datum.
    ''' </summary>
    Private Sub mTextBox_LostFocus(sender As Object, e As RoutedEventArgs)
        Me.opravRok()
        Dim drok As Integer = IIf(Me.Rok < Me.DejDisplayDateStart.Year Or Me.Rok > Me.DejDisplayDateEnd.Year, Me.mPuvodniRok, Me.Rok)
        Dim datum As Date = New DateTime(drok, Me.Mesic, Math.Max(Me.Den, 1))
        If datum > Me.DejDisplayDateEnd Then
            Me.Datum = Me.DejDisplayDateEnd
        ElseIf datum < Me.DejDisplayDateStart Then
            Me.Datum = Me.DejDisplayDateStart
        Else
            Me.Datum = datum
        End If

    End Sub

    Private Function DejDisplayDateStart() As Date
        ' Effective start bound: DisplayDateStart, or a fixed fallback date when it is null.
        Return If((Not Me.DisplayDateStart Is Nothing) AndAlso (Not Me.DisplayDateStart Is Nothing), Me.DisplayDateStart.Value, New DateTime(599266080000000000))


    End Function
    Private Function DejDisplayDateEnd() As Date
        ' Effective end bound: DisplayDateEnd, or a fixed fallback date when it is null.
        Return If((Not Me.DisplayDateEnd Is Nothing) AndAlso (Not Me.DisplayDateEnd Is Nothing), Me.DisplayDateEnd.Value, New DateTime(662380416000000000))
    End Function

    ''' <summary>
    ''' Keeps the end at or after the start by raising it to the start, which re-enters this
    ''' callback once. A later SelectedDate is then pulled down to the end through the text; a null
    ''' one compares as Nothing and is left alone.
    ''' </summary>
    Private Shared Sub DisplayDateEnd_Changed(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim Con As LanmeRen = d
        If Con.DejDisplayDateEnd < Con.DejDisplayDateStart Then
            Con.DisplayDateEnd = Con.DejDisplayDateStart
        End If
        If Con.SelectedDate > Con.DejDisplayDateEnd Then Con.Datum = Con.DejDisplayDateEnd
    End Sub

    ''' <summary>
    ''' Mirror of the end callback: a start after the end is lowered to it, and an earlier
    ''' SelectedDate is raised to the start.
    ''' </summary>
    Private Shared Sub DisplayDateStart_Changed(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim Con As LanmeRen = d
        If Con.DejDisplayDateEnd < Con.DejDisplayDateStart Then
            Con.DisplayDateStart = Con.DejDisplayDateEnd
        End If
        If Con.SelectedDate < Con.DejDisplayDateStart Then Con.Datum = Con.DejDisplayDateStart


    End Sub

    ''' <summary>
    ''' Date formed from the three text segments. The setter writes year, month and then day, so the
    ''' day is applied last and overrides any clamp made on the way: going from 31.1.2024 to
    ''' 15.2.2024 passes through 31.2.2024 and 29.2.2024, and each step raises TextChanged.
    ''' </summary>
    Private Property Datum As Date

        Get
            Return New Date(Me.Rok, Me.Mesic, Me.Den)
        End Get
        Set(ByVal value As Date)
            Me.Rok = value.Year
            Me.Mesic = value.Month
            Me.Den = value.Day
        End Set
    End Property

    ''' <summary>
    ''' Moves the CollectionChanged subscription from the old collection to the new one and rebuilds
    ''' the entries; a null new value leaves the old entries in PridavnaTlacitka.
    ''' </summary>
    Private Shared Sub NastavTlacitka_Changed(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim Con As LanmeRen = d
        Dim StaraKolekce As ObservableCollection(Of DateTime) = e.OldValue
        If Not StaraKolekce Is Nothing Then RemoveHandler StaraKolekce.CollectionChanged, AddressOf Con.kolekce_changed
        If Not e.NewValue Is Nothing Then
            Con.nastavCommandyProPridavnaData()
            Dim Kolekce As ObservableCollection(Of DateTime) = e.NewValue
            RemoveHandler Kolekce.CollectionChanged, AddressOf Con.kolekce_changed
            AddHandler Kolekce.CollectionChanged, AddressOf Con.kolekce_changed
        End If
    End Sub

    Private Sub kolekce_changed(sender As Object, e As NotifyCollectionChangedEventArgs)
        Me.nastavCommandyProPridavnaData()
    End Sub

    ''' <summary>
    ''' Rebuilds PridavnaTlacitka in place with one entry per date, in order and including
    ''' duplicates. Each command captures its own loop value and writes it through Datum without
    ''' checking the bounds.
    ''' </summary>
    Private Sub nastavCommandyProPridavnaData()
        PridavnaTlacitka.Clear()
        If NastavDataTlacika Is Nothing Then Exit Sub
        For Each cas In NastavDataTlacika

            PridavnaTlacitka.Add(New PridavnaData(cas, New clsGenericCommand(Sub() Me.Datum = cas)))
        Next cas
    End Sub

End Class
