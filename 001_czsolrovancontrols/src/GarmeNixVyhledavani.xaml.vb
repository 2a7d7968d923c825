' Implements a WPF lookup box that searches records as the user types and lets them pick one into
' Vyber. OnApplyTemplate takes the PART_Text text box and builds a clsSearchEngine whose Command
' is vybran. Each text change feeds the engine a query through AktualizujVyhledavani, which also
' clears Vyber, and the popup is shown exactly while Vyber is Nothing. Picking a result loads the
' object through a static GetItem on TypKolekce. VyberCallBack then writes the object's display
' text into the box with TextChanged detached, so that write does not clear the choice again.
' mTmpText and mZnakPriZmene carry the previous text and a single typed character between these
' steps.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input

''' <summary>
''' The template must supply a TextBox named PART_Text. GetTemplateChild returns Nothing when the
''' part is absent, and the DirectCast in OnApplyTemplate then yields Nothing rather than throwing.
''' </summary>
<Global.System.Windows.TemplatePartAttribute(Name:="PART_Text", Type:=GetType(System.Windows.Controls.TextBox))>
Public Class GarmeNixVyhledavani
Inherits System.Windows.Controls.UserControl
Implements System.ComponentModel.INotifyPropertyChanged

    Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises change notification for the plain CLR properties that bindings must re-read, such as
    ''' ResultSet and ZobrazitDetailCommand, which are not dependency properties.
    ''' </summary>
    Protected Sub OnNeDPPropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub


    '''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' other subs
    '''''''''''''''''''''''''''''''''''''''''''''''''''''

    Private Function vratZmenu(puvodniText As String, novyText As String) As String
        If novyText.Length = 1 Then Return novyText
        If String.IsNullOrEmpty(puvodniText) Then Return ""
        If novyText.Length = puvodniText.Length + 1 Then
            For index = 0 To novyText.Length - 1
                If index > puvodniText.Length - 1 Then
                    ' Reached when the old text is a prefix, so the extra character was appended
                    ' at the end. The Char is returned as a String.
                    Return novyText(index)
                End If

                If Not novyText(index) = puvodniText(index) Then
                    Return novyText(index)
                End If
            Next
        End If
        Return ""
    End Function

    Private Sub AktualizujVyhledavani()
        AktualizujVyhledavani(False)
    End Sub
    ''' <summary>
    ''' NerusitVyber True refreshes the query and popup without dropping the current selection,
    ''' which the focus timer relies on.
    ''' </summary>
    Private Sub AktualizujVyhledavani(NerusitVyber As Boolean)

        Dim Zmena = vratZmenu(mTmpText, mTextBox.Text)
        ' The character is kept only when a selection exists, because clearing Vyber below makes
        ' VyberCallBack replace the whole box with this character. For example, with "Praha 4"
        ' selected, typing "P" over it leaves just "P" instead of an edited display string.
        mZnakPriZmene = If(Vyber IsNot Nothing AndAlso Zmena.Length = 1, Zmena, "")

        ' Setting Vyber to Nothing runs VyberCallBack, which rewrites the text box and raises
        ' TextChanged again before this method continues.
        If Not NerusitVyber Then Vyber = Nothing

        ' Builds the engine query from the text, a dash-prefixed ParametrHledani and the extra
        ' parameters. For example, "nov" with "ulice" and "aktivni" gives "nov -ulice aktivni";
        ' VB's & treats a Nothing part as "".
        mSE.CoHledat = mTextBox.Text & " -" & ParametrHledani & " " & DalsiParametryHledani

        ' kontroly, jestli se má zobrazíovat .popup a nastavení podle toho
        nastavZobrazeniPopUpu()

        ' Stores the baseline that vratZmenu compares against on the next change.
        mTmpText = mTextBox.Text

    End Sub

    Private Sub mTextBox_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        AktualizujVyhledavani()
    End Sub

    Private Sub nastavZobrazeniPopUpu()
        ZobrazitPopup = Vyber Is Nothing
    End Sub

    ''' <summary>
    ''' Called by the search engine's command with the chosen result's URL object. The old selection
    ''' is unsubscribed first so it no longer pushes text into the box.
    ''' </summary>
    Private Sub vybran(parametr As cz.solrovan.common.clsISKAMURL)
        If Vyber IsNot Nothing Then
            RemoveHandler DirectCast(Vyber, common.clsPropertyChangedBase).PropertyChanged, AddressOf Vyber_PropertyChanged
        End If
        Try
            ' FlattenHierarchy lets a static GetItem declared on a base class of TypKolekce be
            ' found. The ID is first passed as Integer.
            Me.Vyber = DirectCast(TypKolekce.GetMethod("GetItem", System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.FlattenHierarchy).Invoke(Nothing, New Object() {CInt(parametr.GetValue("ID"))}), common.DataRowBasedObject)
        Catch ex As Exception
            ' If the Integer call throws, for instance because GetItem expects a Short, the lookup
            ' is retried with the ID converted to Short.
            Me.Vyber = DirectCast(TypKolekce.GetMethod("GetItem", System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.FlattenHierarchy).Invoke(Nothing, New Object() {CShort(parametr.GetValue("ID"))}), common.DataRowBasedObject)
        End Try
        If Vyber IsNot Nothing Then
            ' VyberCallBack already subscribes when the value changes, so removing before adding
            ' keeps exactly one subscription. The same holds when the same object was chosen again
            ' and the setter skipped the callback.
            RemoveHandler DirectCast(Vyber, common.clsPropertyChangedBase).PropertyChanged, AddressOf Vyber_PropertyChanged
            AddHandler DirectCast(Vyber, common.clsPropertyChangedBase).PropertyChanged, AddressOf Vyber_PropertyChanged
        End If
    End Sub

    Private Sub SelectAllText(sender As Object, e As System.Windows.RoutedEventArgs)
        mTextBox.SelectAll()
    End Sub

    ''' <summary>
    ''' The first click on an unfocused box only focuses it and is marked handled. Otherwise the
    ''' click would place the caret and undo the select-all done on GotKeyboardFocus.
    ''' </summary>
    Private Sub SelectivelyIgnoreMouseButton(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If Not mTextBox.IsKeyboardFocusWithin Then
            mTextBox.Focus()
            e.Handled = True
        End If
    End Sub

    Private mSE As common.clsSearchEngine

    Public Property FontSizeProTextBoxVyhledavani As Double
        Get
            Return GetValue(FontSizeProTextBoxVyhledavaniProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(FontSizeProTextBoxVyhledavaniProperty, value)
        End Set
    End Property
    Public Shared ReadOnly FontSizeProTextBoxVyhledavaniProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register(
            "FontSizeProTextBoxVyhledavani",
            GetType(Double),
            GetType(GarmeNixVyhledavani), New FrameworkPropertyMetadata(0.0)
            )


    <Category("GarmeNix")> _
    Public  Property MyTextBox  As System.Windows.Controls.TextBox
        Get
            Return GetValue(MyTextBoxProperty)
        End Get
        Set(ByVal value As System.Windows.Controls.TextBox)
            SetValue(MyTextBoxProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The result set is fetched from mSE once and cached in mResultSet. It therefore needs
    ''' OnApplyTemplate to have created mSE, and it is not refetched when TypHledanehoObjektu or
    ''' ParametrHledani change later.
    ''' </summary>
    Public ReadOnly Property ResultSet As cz.solrovan.common.clsResultSet
        Get
            If mResultSet Is Nothing Then
                mResultSet = mSE.GetResultSet(Me.TypHledanehoObjektu, Me.ParametrHledani)
            End If
            Return mResultSet
        End Get
    End Property

    <Category("GarmeNix")> _
    Public  Property Novy  As cz.solrovan.common.clsISKAMURL
        Get
            Return GetValue(NovyProperty)
        End Get
        Set(ByVal value As cz.solrovan.common.clsISKAMURL)
            SetValue(NovyProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The base class reports no detail command. Derived classes can override this pair, and
    ''' VyberCallBack re-announces ZobrazitDetailCommand on every selection change.
    ''' </summary>
    Public Overridable ReadOnly Property ZobrazitDetailCommand As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property DetailCommand As System.Windows.Input.ICommand
        Get
            Return New common.clsGenericCommand(Sub()
                                                End Sub)
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing when Novy is unset, so nothing is bound. A new command instance is built on
    ''' every read.
    ''' </summary>
    Public ReadOnly Property NovyCommand As System.Windows.Input.ICommand
        Get
            If Me.Novy Is Nothing Then Return Nothing
            Return New cz.solrovan.common.clsGenericCommand(
                Sub()
                    ' The window is opened from Novy's Copy with the current box text added under
                    ' "Hledano", with True as the second argument.
                    Dim modalOkno = cz.solrovan.sys.clsJadroISKAM.GetJadro.ZobrazOkno(Me.Novy.Copy.AddValue("Hledano", mTextBox.Text), True)
                    Dim dataContext = TryCast(modalOkno.DataContext, cz.solrovan.common.IGarmeNixDialog)

                    ' The created record is selected only when the dialog's DataContext is an
                    ' IGarmeNixDialog and it reports a positive DialogResult.
                    If dataContext IsNot Nothing AndAlso dataContext.ReturnParams IsNot Nothing AndAlso dataContext.ReturnParams.DialogResult Then
                        Me.Vyber = CType(dataContext.ReturnParams.VybranyZaznam, common.DataRowBasedObject)
                    End If
                End Sub)
        End Get
    End Property

    <Category("GarmeNix")> _
    Public  Property TextProNenalezenyZazanam  As String
        Get
            Return GetValue(TextProNenalezenyZazanamProperty)
        End Get
        Set(ByVal value As String)
            SetValue(TextProNenalezenyZazanamProperty, value)
        End Set
    End Property

    <Category("GarmeNix")> _
    Public  Property TypKolekce  As Type
        Get
            Return GetValue(TypKolekceProperty)
        End Get
        Set(ByVal value As Type)
            SetValue(TypKolekceProperty, value)
        End Set
    End Property

    <Category("GarmeNix")> _
    Public  Property TypHledanehoObjektu  As Type
        Get
            Return GetValue(TypHledanehoObjektuProperty)
        End Get
        Set(ByVal value As Type)
            SetValue(TypHledanehoObjektuProperty, value)
        End Set
    End Property

    <Category("GarmeNix")> _
    Public  Property ParametrHledani  As String
        Get
            Return GetValue(ParametrHledaniProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ParametrHledaniProperty, value)
        End Set
    End Property

    <Category("GarmeNix")> _
    Public  Property DalsiParametryHledani  As String
        Get
            Return GetValue(DalsiParametryHledaniProperty)
        End Get
        Set(ByVal value As String)
            SetValue(DalsiParametryHledaniProperty, value)
        End Set
    End Property
    <Category("GarmeNix")> _
    Public  Property Vyber  As common.DataRowBasedObject
        Get
            Return GetValue(VyberProperty)
        End Get
        Set(ByVal value As common.DataRowBasedObject)
            ' Skips SetValue when the same object is assigned, so VyberCallBack does not run for a
            ' repeated selection.
            If value Is GetValue(VyberProperty) Then
                Return
            End If
            SetValue(VyberProperty, value)
        End Set
    End Property
    <Category("GarmeNix")> _
    Public  Property ZobrazitPopup  As Boolean
        Get
            Return GetValue(ZobrazitPopupProperty)
        End Get
        Private Set(ByVal value As Boolean)
            SetValue(ZobrazitPopupProperty, value)
        End Set
    End Property
    Public Property PouzitToStringPvP  As Boolean
        Get
            Return GetValue(PouzitToStringPvPProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(PouzitToStringPvPProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Binds two-way by default and updates its source on every change. VyberCallBack keeps the
    ''' text box and subscriptions in step with the value.
    ''' </summary>
    Public Shared ReadOnly VyberProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register(
            "Vyber",
            GetType(common.DataRowBasedObject),
            GetType(GarmeNixVyhledavani),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf VyberCallBack, Nothing, False, UpdateSourceTrigger.PropertyChanged)
            )

    Public Shared ReadOnly ZobrazitPopupProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register(
            "ZobrazitPopup",
            GetType(Boolean),
            GetType(GarmeNixVyhledavani),
            New FrameworkPropertyMetadata(False)
            )

    Public Shared ReadOnly ParametrHledaniProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register(
            "ParametrHledani",
            GetType(String),
            GetType(GarmeNixVyhledavani),
            New FrameworkPropertyMetadata(Nothing)
            )

    Public Shared ReadOnly DalsiParametryHledaniProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register(
            "DalsiParametryHledani",
            GetType(String),
            GetType(GarmeNixVyhledavani),
            New FrameworkPropertyMetadata(Nothing)
            )

    Public Shared ReadOnly TypHledanehoObjektuProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register(
            "TypHledanehoObjektu",
            GetType(Type),
            GetType(GarmeNixVyhledavani),
            New FrameworkPropertyMetadata(Nothing)
            )

    Public Shared ReadOnly TypKolekceProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register(
            "TypKolekce",
            GetType(Type),
            GetType(GarmeNixVyhledavani),
            New FrameworkPropertyMetadata(Nothing)
            )

    Public Shared ReadOnly NovyProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register(
            "Novy",
            GetType(cz.solrovan.common.clsISKAMURL),
            GetType(GarmeNixVyhledavani),
            New FrameworkPropertyMetadata(Nothing)
            )

    ''' <summary>
    ''' The default not-found text is taken from Roos.GRS when the type is initialised.
    ''' </summary>
    Public Shared ReadOnly TextProNenalezenyZazanamProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register(
            "TextProNenalezenyZazanam",
            GetType(String),
            GetType(GarmeNixVyhledavani),
            New FrameworkPropertyMetadata(cz.solrovan.common.Roos.GRS(3809))
            )

    Public Shared ReadOnly PouzitToStringPvPProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register(
            "PouzitToStringPvP",
            GetType(Boolean),
            GetType(GarmeNixVyhledavani),
            New FrameworkPropertyMetadata(False)
            )

    Public Shared ReadOnly MyTextBoxProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register(
            "MyTextBox",
            GetType(System.Windows.Controls.TextBox),
            GetType(GarmeNixVyhledavani), New FrameworkPropertyMetadata(Nothing)
            )

    '''''''''''''''''''''''''''''''''''''''''''''''''

    Private WithEvents mDelayTimer As New System.Timers.Timer(300) With {.Enabled = False}

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        ' The template can be applied more than once. Handlers are detached from the previous text
        ' box before it is replaced, so none fire twice.
        If mTextBox IsNot Nothing Then
            RemoveHandler mTextBox.PreviewMouseLeftButtonDown, AddressOf SelectivelyIgnoreMouseButton
            RemoveHandler mTextBox.TextChanged, AddressOf mTextBox_TextChanged
            RemoveHandler mTextBox.GotKeyboardFocus, AddressOf SelectAllText
            RemoveHandler mTextBox.MouseDoubleClick, AddressOf SelectAllText

            RemoveHandler mTextBox.GotKeyboardFocus, AddressOf mTextBox_GotKeyboardFocus
        End If

        mTextBox = DirectCast(Me.GetTemplateChild("PART_Text"), System.Windows.Controls.TextBox)
        ' A fresh engine is built on each template application. Its Command routes the user's
        ' choice of a result to vybran.
        mSE = New common.clsSearchEngine()
        mSE.MazatPrazdneResultSety = False
        mSE.Command = New cz.solrovan.common.clsGenericCommand(AddressOf vybran)

        ' Fills the box for a Vyber assigned before the template existed, because VyberCallBack
        ' skips the text box while mTextBox is Nothing. mTmpText is synced so the first keystroke
        ' is diffed against the shown text.
        If Me.Vyber IsNot Nothing Then
            If Not Me.PouzitToStringPvP Then
                mTextBox.Text = Me.Vyber.ToStringP
            Else
                mTextBox.Text = Me.Vyber.ToStringPvP
            End If
            mTmpText = mTextBox.Text
        End If
        If mTextBox IsNot Nothing Then
            AddHandler mTextBox.PreviewMouseLeftButtonDown, AddressOf SelectivelyIgnoreMouseButton
            AddHandler mTextBox.TextChanged, AddressOf mTextBox_TextChanged
            AddHandler mTextBox.GotKeyboardFocus, AddressOf SelectAllText
            AddHandler mTextBox.MouseDoubleClick, AddressOf SelectAllText
            AddHandler mTextBox.GotKeyboardFocus, AddressOf mTextBox_GotKeyboardFocus
        End If
        Me.SetValue(MyTextBoxProperty, mTextBox)
        ' ResultSet needs mSE, which exists only from here on, so the template's bindings read it again.
        OnNeDPPropertyChanged("ResultSet")
    End Sub

    Shared Sub New()
        ' This OverrideMetadata call tells the system that this element wants to provide a style that is different than its base class.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(GarmeNixVyhledavani), New FrameworkPropertyMetadata(GetType(GarmeNixVyhledavani)))
    End Sub
    Private mZnakPriZmene As String
    Protected mTextBox As System.Windows.Controls.TextBox
    ''' <summary>
    ''' Runs after the new value is stored, so GetValue already returns e.NewValue here. This is why
    ''' the nested TextChanged pass through AktualizujVyhledavani finds its Vyber = Nothing a no-op.
    ''' </summary>
    Private Shared Sub VyberCallBack(d As DependencyObject, e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim boxik As GarmeNixVyhledavani = d
        ' Drops the subscription on the replaced object so its later changes do not overwrite the
        ' box.
        If e.OldValue IsNot Nothing Then
            RemoveHandler DirectCast(e.OldValue, common.clsPropertyChangedBase).PropertyChanged, AddressOf boxik.Vyber_PropertyChanged
        End If
        If boxik.mTextBox IsNot Nothing Then
            If e.NewValue Is Nothing Then
                ' On clearing, the box keeps only the character typed over the old display text,
                ' or becomes empty when there was none.
                boxik.mTextBox.Text = boxik.mZnakPriZmene
                boxik.mTextBox.CaretIndex = Integer.MaxValue 'potom možná nerozumně, ale funkčně == do textBox.End
                boxik.mZnakPriZmene = ""
                boxik.mTmpText = boxik.mZnakPriZmene
            Else
                ' TextChanged is detached while the display text is written; otherwise
                ' AktualizujVyhledavani would run and immediately clear the selection just made.
                RemoveHandler boxik.mTextBox.TextChanged, AddressOf boxik.mTextBox_TextChanged
                If Not boxik.PouzitToStringPvP Then
                    boxik.mTextBox.Text = DirectCast(e.NewValue, common.DataRowBasedObject).ToStringP
                Else
                    boxik.mTextBox.Text = DirectCast(e.NewValue, common.DataRowBasedObject).ToStringPvP
                End If

                AddHandler boxik.mTextBox.TextChanged, AddressOf boxik.mTextBox_TextChanged
                AddHandler DirectCast(boxik.Vyber, common.clsPropertyChangedBase).PropertyChanged, AddressOf boxik.Vyber_PropertyChanged
                boxik.mTmpText = boxik.mTextBox.Text
            End If
        End If
        boxik.OnNeDPPropertyChanged("ZobrazitDetailCommand")
        boxik.nastavZobrazeniPopUpu()
        If boxik.Vyber IsNot Nothing Then
            ' After a choice made while the control has focus, focus moves to the next element so
            ' the user can continue past the filled field.
            If boxik.mTextBox IsNot Nothing AndAlso boxik.IsKeyboardFocusWithin Then
                boxik.mTextBox.MoveFocus(New Input.TraversalRequest(FocusNavigationDirection.Next))
            End If
        End If
    End Sub

    Private Sub mTextBox_GotKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs)
        ' Stop then Start restarts the 300 ms countdown, so repeated focus events produce one
        ' refresh.
        mDelayTimer.Stop()
        mDelayTimer.Start()
    End Sub


    Private Sub mDelayTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles mDelayTimer.Elapsed
        ' Stopped here because a System.Timers.Timer keeps firing each interval until stopped.
        mDelayTimer.Stop()
        Me.Dispatcher.BeginInvoke(
            Sub()
                AktualizujVyhledavani(True)
                nastavZobrazeniPopUpu()
            End Sub)
    End Sub

    ''' <summary>
    ''' Refreshes the box when the selected object reports a new ToStringP. The notification name
    ''' checked is ToStringP even when PouzitToStringPvP picks the other text. TextChanged is
    ''' detached for the same reason as in VyberCallBack.
    ''' </summary>
    Private Sub Vyber_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If Vyber IsNot Nothing AndAlso e.PropertyName = "ToStringP" Then
            RemoveHandler mTextBox.TextChanged, AddressOf mTextBox_TextChanged
            If Not PouzitToStringPvP Then
                mTextBox.Text = Vyber.ToStringP
            Else
                mTextBox.Text = Vyber.ToStringPvP
            End If
            AddHandler mTextBox.TextChanged, AddressOf mTextBox_TextChanged
            mTmpText = mTextBox.Text
        End If
    End Sub

    ''' <summary>
    ''' Text as of the last processed change or programmatic write. It is the baseline vratZmenu
    ''' diffs against to find a typed character.
    ''' </summary>
    Private mTmpText As String

    Private Sub mResultSet_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles mResultSet.PropertyChanged
    End Sub

    ''' <summary>
    ''' Cache for ResultSet, filled on first read.
    ''' </summary>
    Private WithEvents mResultSet As common.clsResultSet

    Private Sub GarmeNixVyhledavani_IsKeyboardFocusWithinChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsKeyboardFocusWithinChanged
        ' Closes the popup when keyboard focus leaves the control and all its children.
        If Not CBool(e.NewValue) Then ZobrazitPopup = False
    End Sub

#Region "Commands pro vyhledávání"

    ''' <summary>
    ''' Moves the engine's highlight to the next result. Like the two commands below, it uses mSE
    ''' and so needs OnApplyTemplate to have run first.
    ''' </summary>
    Public ReadOnly Property ComDalsiHighLighted As System.Windows.Input.ICommand
        Get
            Return New cz.solrovan.common.clsGenericCommand(Sub()
                                                                mSE.DalsiHighLightedResult()
                                                            End Sub)
        End Get
    End Property

    Public ReadOnly Property ComPredchoziHighLighted As System.Windows.Input.ICommand
        Get
            Return New cz.solrovan.common.clsGenericCommand(Sub()
                                                                mSE.PredchoziHighLightedResult()
                                                            End Sub)
        End Get
    End Property

    ''' <summary>
    ''' Invokes the engine's command on the highlighted result, and does nothing when no result is
    ''' highlighted.
    ''' </summary>
    Public ReadOnly Property ComZavolejCommandNaHighLighted As System.Windows.Input.ICommand
        Get
            Return New cz.solrovan.common.clsGenericCommand(Sub()
                                                                If mSE.HighLightedResult IsNot Nothing Then
                                                                    mSE.ZavolejCommandNaHighLighted()
                                                                End If
                                                            End Sub)
        End Get
    End Property

#End Region

End Class
