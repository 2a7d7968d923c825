' Wraps a RichTextBox that the control template supplies as PART_RTB, and adds formatting
' commands, insertion of «...» markers and selection snapping around those markers.
' OnApplyTemplate finds the part and routes the font size, bold, italic and underline editing
' commands to handlers here. It then hooks SelectionChanged and runs any actions queued while no
' part existed. Setting Text deserializes it into the read-only Document property once the part
' exists; before that, a change only queues a request that raises FlagProReloadObjektu. Save and
' print commands are passed through as properties, and whether each is assigned shows in the
' read-only IsUlozCommand and IsTiskCommand flags.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

''' <summary>
''' Declares the one template part the control looks up. A template without a RichTextBox named
''' PART_RTB leaves mRTB Nothing, so no formatting bindings or selection handling are attached.
''' </summary>
<TemplatePart(Name:="PART_RTB", Type:=GetType(Microsoft.Windows.Controls.RichTextBox))>
Public Class SelveTor
    Inherits UserControl

    ''' <summary>
    ''' Signature of actions that are deferred until the template is applied; in this class only
    ''' NactiZnovuText is queued this way.
    ''' </summary>
    Public Delegate Sub OdlozeneAkceDlg()

    ''' <summary>
    ''' Editor taken from the template. It is Nothing until OnApplyTemplate finds PART_RTB and is
    ''' replaced each time the template is applied again.
    ''' </summary>
    Private mRTB As Microsoft.Windows.Controls.RichTextBox

    ''' <summary>
    ''' Wraps one deferred action so it can sit in mListOdlozenychAkci until the editor exists.
    ''' </summary>
    Private Class OdlozenaAkce
        Private mAkce As OdlozeneAkceDlg
        Public Sub New(ByVal Akce As OdlozeneAkceDlg)
            mAkce = Akce
        End Sub

        Public ReadOnly Property Akce() As OdlozeneAkceDlg
            Get
                Return mAkce
            End Get
        End Property

        ''' <summary>
        ''' An entry whose delegate is Nothing does nothing when it is run.
        ''' </summary>
        Public Sub Spust()
            If mAkce IsNot Nothing Then
                mAkce.Invoke()
            End If
        End Sub
    End Class

    ''' <summary>
    ''' First-in, first-out queue that Text_Changed fills while mRTB is Nothing and that the end of
    ''' OnApplyTemplate drains.
    ''' </summary>
    Private mListOdlozenychAkci As New List(Of OdlozenaAkce)

    Public Sub New()
        MyBase.New()
        ' The insert command is created once per instance and exposed through a property with a
        ' private setter, so bindings can run vlozitText but cannot replace the command.
        Me.VlozTextCommand = New common.clsGenericCommand(AddressOf vlozitText)
    End Sub

    Shared Sub New()
        ' Points the default style key at this type, so the theme style for SelveTor provides the
        ' template that must contain PART_RTB.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(SelveTor), New FrameworkPropertyMetadata(GetType(SelveTor)))
    End Sub

    ''' <summary>
    ''' Document that Text_Changed builds from Text. It is separate from Dokument, which returns the
    ''' editor's live document.
    ''' </summary>
    Public Shadows Property Document() As FlowDocument
        Get
            Return DirectCast(GetValue(DocumentProperty), FlowDocument)
        End Get
        Private Set(value As FlowDocument)
            SetValue(DocumentPropertyKey, value)
        End Set
    End Property
    ''' <summary>
    ''' Registered read-only, so only code holding the private key, meaning this class, can set
    ''' Document.
    ''' </summary>
    Private Shared ReadOnly DocumentPropertyKey As DependencyPropertyKey =
        DependencyProperty.RegisterReadOnly("Document",
                                            GetType(FlowDocument),
                                            GetType(SelveTor),
                                            New FrameworkPropertyMetadata(Nothing))
    Public Shared ReadOnly DocumentProperty As DependencyProperty = DocumentPropertyKey.DependencyProperty

    ''' <summary>
    ''' Ozv.existence.které mají odpovídat Dokument.Text. pokud jsou rozdílné, pak se Document vytvoří podle Text.
    ''' </summary>
    Public Shared ReadOnly TextProperty As DependencyProperty =
        DependencyProperty.Register("Text",
                                    GetType(String),
                                    GetType(SelveTor),
                                    New PropertyMetadata("", AddressOf Text_Changed))
    ''' <summary>
    ''' Text holds a serialized document. Each change goes through Text_Changed, where it is turned
    ''' into Document.
    ''' </summary>
    Public Shadows Property Text() As String
        Get
            Return GetValue(TextProperty)
        End Get
        Set(ByVal value As String)
            SetValue(TextProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Nastavení vnitřního editoru (PART_RTB), jak je zadává usrEditorSablon.xaml.
    ''' </summary>
    Public Shared ReadOnly VerticalScrollBarVisibilityProperty As DependencyProperty =
        ScrollViewer.VerticalScrollBarVisibilityProperty.AddOwner(GetType(SelveTor))
    Public Property VerticalScrollBarVisibility() As ScrollBarVisibility
        Get
            Return GetValue(VerticalScrollBarVisibilityProperty)
        End Get
        Set(ByVal value As ScrollBarVisibility)
            SetValue(VerticalScrollBarVisibilityProperty, value)
        End Set
    End Property

    Public Shared ReadOnly AcceptsTabProperty As DependencyProperty =
        Primitives.TextBoxBase.AcceptsTabProperty.AddOwner(GetType(SelveTor))
    Public Property AcceptsTab() As Boolean
        Get
            Return GetValue(AcceptsTabProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(AcceptsTabProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Adds this control as an owner with its own default of True for AcceptsReturn.
    ''' </summary>
    Public Shared ReadOnly AcceptsReturnProperty As DependencyProperty =
        KeyboardNavigation.AcceptsReturnProperty.AddOwner(GetType(SelveTor), New FrameworkPropertyMetadata(True))
    Public Property AcceptsReturn() As Boolean
        Get
            Return GetValue(AcceptsReturnProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(AcceptsReturnProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Returns the editor's own document, or Nothing before the template has been applied.
    ''' </summary>
    ReadOnly Property Dokument As FlowDocument
        Get
            If mRTB IsNot Nothing Then
                Return mRTB.Document
            Else
                Return Nothing
            End If
        End Get
    End Property


    Public Shared ReadOnly ObjektProperty As DependencyProperty =
        DependencyProperty.Register("Objekty",
                                    GetType(Object()),
                                    GetType(SelveTor),
                                    New FrameworkPropertyMetadata(Nothing))
    Public Property Objekty() As Object()
        Get
            Return GetValue(ObjektProperty)
        End Get
        Set(ByVal value As Object())
            SetValue(ObjektProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Set to True by NactiZnovuText when Text changed before the template was applied.
    ''' </summary>
    Public Shared ReadOnly FlagProReloadObjektuProperty As DependencyProperty =
        DependencyProperty.Register("FlagProReloadObjektu",
                                    GetType(Boolean),
                                    GetType(SelveTor),
                                    New FrameworkPropertyMetadata(False))
    Public Property FlagProReloadObjektu() As Boolean
        Get
            Return GetValue(FlagProReloadObjektuProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(FlagProReloadObjektuProperty, value)
        End Set
    End Property

    Public Shared ReadOnly CestaProperty As DependencyProperty =
        DependencyProperty.Register("Cesta",
                                    GetType(String),
                                    GetType(SelveTor),
                                    New FrameworkPropertyMetadata(Nothing))
    ''' <summary>
    ''' Text that vlozitText wraps in « and » and writes over the current selection.
    ''' </summary>
    Public Property Cesta() As String
        Get
            Return CType(GetValue(CestaProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(CestaProperty, value)
        End Set
    End Property

    Private Shared ReadOnly VlozTextCommandPropertyKey As DependencyPropertyKey =
        DependencyProperty.RegisterReadOnly("VlozTextCommand",
                                            GetType(System.Windows.Input.ICommand),
                                            GetType(SelveTor),
                                            New FrameworkPropertyMetadata(Nothing))
    Public Shared ReadOnly VlozTextCommandProperty As DependencyProperty = VlozTextCommandPropertyKey.DependencyProperty
    Public Property VlozTextCommand() As System.Windows.Input.ICommand
        Get
            Return CType(GetValue(VlozTextCommandProperty), Windows.Input.ICommand)
        End Get
        Private Set(value As Windows.Input.ICommand)
            SetValue(VlozTextCommandPropertyKey, value)
        End Set
    End Property

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        ' Detaches the previous editor first by clearing all of its command bindings and removing
        ' the selection handler, so a re-applied template leaves no handlers running on an old
        ' part.
        If mRTB IsNot Nothing Then
            mRTB.CommandBindings.Clear()
            RemoveHandler mRTB.SelectionChanged, AddressOf mRTB_SelectionChanged
        End If
        ' CType returns Nothing when the template has no child with that name, and throws if
        ' PART_RTB is of another type.
        mRTB = CType(Me.GetTemplateChild("PART_RTB"), Microsoft.Windows.Controls.RichTextBox)

        If mRTB IsNot Nothing Then
            ' Each editing command is routed to a handler below and is enabled only while the
            ' editor is enabled, through OnCanExecute.
            mRTB.CommandBindings.Add(New System.Windows.Input.CommandBinding(Documents.EditingCommands.IncreaseFontSize, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf OnIncreaseFontSize), New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf OnCanExecute)))
            mRTB.CommandBindings.Add(New System.Windows.Input.CommandBinding(Documents.EditingCommands.DecreaseFontSize, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf OnDecreaseFontSize), New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf OnCanExecute)))
            mRTB.CommandBindings.Add(New System.Windows.Input.CommandBinding(Documents.EditingCommands.ToggleBold, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf OnToggleBold), New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf OnCanExecute)))
            mRTB.CommandBindings.Add(New System.Windows.Input.CommandBinding(Documents.EditingCommands.ToggleItalic, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf OnToggleItalic), New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf OnCanExecute)))
            mRTB.CommandBindings.Add(New System.Windows.Input.CommandBinding(Documents.EditingCommands.ToggleUnderline, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf OnToggleUnderline), New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf OnCanExecute)))
            AddHandler mRTB.SelectionChanged, AddressOf mRTB_SelectionChanged
        End If

        ' Deferred actions run in queue order once the editor exists. Each one is removed only
        ' after it has run, and actions queued during a run are also executed before the loop
        ' ends.
        While mListOdlozenychAkci.Count > 0
            mListOdlozenychAkci(0).Spust()
            mListOdlozenychAkci.RemoveAt(0)
        End While
    End Sub

#Region "Změna textu"
    ''' <summary>
    ''' Walks the document from start to end and replaces each Run that begins with « and sits
    ''' directly in a Paragraph. The replacement is an InlineUIContainer holding a TextBlock with
    ''' the same text, so the marker becomes one embedded element.
    ''' </summary>
    Private Sub nastavParametry()
        Dim Tp As TextPointer = mRTB.Document.ContentStart
        While Tp IsNot Nothing AndAlso Tp.CompareTo(mRTB.Document.ContentEnd) <= 0
            ' A Backward context of ElementStart means the pointer sits just inside an element's
            ' opening tag, so Tp.Parent is that element.
            Dim c = Tp.GetPointerContext(LogicalDirection.Backward)
            If c = TextPointerContext.ElementStart AndAlso Tp.Parent.GetType Is GetType(Run) Then
                Dim pomRun = CType(Tp.Parent, Run)
                If pomRun.Text.StartsWith("«") AndAlso pomRun.Parent.GetType Is GetType(Paragraph) Then
                    Dim para As Paragraph = CType(pomRun.Parent, Paragraph)
                    Dim pomITextBlock As TextBlock = New TextBlock()
                    pomITextBlock.Text = pomRun.Text
                    Dim pomInlineContainer As InlineUIContainer = New InlineUIContainer(pomITextBlock)
                    para.Inlines.InsertBefore(pomRun, pomInlineContainer)
                    para.Inlines.Remove(pomRun)
                    ' Resumes the walk from the inserted container, which has taken the place of
                    ' the removed Run.
                    Tp = pomInlineContainer.ContentStart
                End If
            End If
            ' GetNextContextPosition returns Nothing past the last position, which ends the loop.
            Tp = Tp.GetNextContextPosition(LogicalDirection.Forward)
        End While
    End Sub

    ''' <summary>
    ''' If the selection text contains the whole text of the paragraph where the selection starts,
    ''' the size goes on that Paragraph and on each following paragraph whose trimmed text the
    ''' selection also contains. Otherwise the size is applied to the selected range only. For
    ''' example, selecting two whole paragraphs sets FontSize on both Paragraph elements.
    ''' </summary>
    Private Sub SetFontSize(ByVal TS As TextSelection, ByVal NovaVelikost As Double)
        If TS.Text.Contains(New TextRange(TS.Start.Paragraph.ElementStart, TS.Start.Paragraph.ElementEnd).Text) Then
            Dim Paragraph As Paragraph = TS.Start.Paragraph
            While Paragraph IsNot Nothing
                Paragraph.FontSize = NovaVelikost
                For Each Inline As Inline In Paragraph.Inlines
                    ' Clearing the inline values lets every inline inherit the paragraph size
                    ' instead of keeping its own.
                    Inline.SetValue(Control.FontSizeProperty, DependencyProperty.UnsetValue)
                Next
                Paragraph = TryCast(Paragraph.NextBlock, Paragraph)
                ' The loop stops at the first following block that is not a Paragraph (TryCast
                ' gives Nothing) or whose text is not in the selection.
                If Paragraph IsNot Nothing AndAlso Not TS.Text.Contains(New TextRange(Paragraph.ElementStart, Paragraph.ElementEnd).Text.Trim) Then
                    Paragraph = Nothing
                End If
            End While
        Else
            TS.ApplyPropertyValue(Control.FontSizeProperty, NovaVelikost)
        End If
    End Sub

    ''' <summary>
    ''' A selection with mixed sizes reports a non-numeric value, so the step starts from 12. A
    ''' selection mixing 10 and 20 therefore becomes 14 throughout.
    ''' </summary>
    Private Sub OnIncreaseFontSize(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim P As Object = mRTB.Selection.GetPropertyValue(Control.FontSizeProperty)
        Dim FS As Double
        If IsNumeric(P) Then FS = CType(P, Double) Else FS = 12

        SetFontSize(mRTB.Selection, DejVelikostPismaZvetseni(FS))
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Uses the same fallback of 12 as OnIncreaseFontSize, so a selection with mixed sizes shrinks
    ''' to 11.
    ''' </summary>
    Private Sub OnDecreaseFontSize(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim P As Object = mRTB.Selection.GetPropertyValue(Control.FontSizeProperty)
        Dim FS As Double
        If IsNumeric(P) Then FS = CType(P, Double) Else FS = 12

        SetFontSize(mRTB.Selection, DejVelikostPismaZmenseni(FS))
        e.Handled = True
    End Sub

    ''' <summary>
    ''' A mixed-weight selection counts as bold, so the toggle makes it all Normal. A uniform Bold
    ''' becomes Normal, and any other uniform weight, such as SemiBold, becomes Bold.
    ''' </summary>
    Private Sub OnToggleBold(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim P As Object = mRTB.Selection.GetPropertyValue(Control.FontWeightProperty)
        Dim W As FontWeight
        If P Is DependencyProperty.UnsetValue Then W = FontWeights.Bold Else W = CType(P, FontWeight)

        If W = FontWeights.Bold Then
            W = FontWeights.Normal
            mRTB.Selection.ApplyPropertyValue(Control.FontWeightProperty, W)
        Else
            W = FontWeights.Bold
            mRTB.Selection.ApplyPropertyValue(Control.FontWeightProperty, W)
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' A mixed-style selection counts as italic and is set to Normal. A uniform Normal becomes
    ''' Italic, and any other style, including Oblique, becomes Normal.
    ''' </summary>
    Private Sub OnToggleItalic(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim P As Object = mRTB.Selection.GetPropertyValue(Control.FontStyleProperty)
        Dim S As FontStyle
        If P Is DependencyProperty.UnsetValue Then
            S = FontStyles.Italic
        Else
            S = CType(P, FontStyle)
        End If

        If S = FontStyles.Normal Then
            S = FontStyles.Italic
        Else
            S = FontStyles.Normal
        End If
        mRTB.Selection.ApplyPropertyValue(Control.FontStyleProperty, S)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The first Paragraph, Run or InlineUIContainer start met inside the selection decides the
    ''' direction. If that element has no underline, every such element in the selection gets one;
    ''' otherwise every such element has all its decorations cleared.
    ''' </summary>
    Private Sub OnToggleUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        If e Is Nothing Then Exit Sub
        Dim p As Object = mRTB.Selection.GetPropertyValue(TextElement.FontSizeProperty)
        Dim puvodniVelikost As Double = 12
        Try
            If p Is DependencyProperty.UnsetValue Then
                puvodniVelikost = 12
            Else
                puvodniVelikost = CDbl(p)
            End If
            ' The size is raised by one for the walk and put back in Finally, even when an
            ' exception occurs. A uniform 16 goes to 17 and back to 16, while a selection with
            ' mixed sizes ends at 12 throughout.
            mRTB.Selection.ApplyPropertyValue(Control.FontSizeProperty, puvodniVelikost + 1)

            ' Stays Nothing until the first element is reached, then fixes whether to add or clear
            ' for the rest of the walk.
            Dim PrvniKliknuti As Boolean? = Nothing
            Dim pozice As TextPointer = mRTB.Selection.Start
            While pozice.CompareTo(mRTB.Selection.End) <= 0
                Dim c = pozice.GetPointerContext(LogicalDirection.Backward)
                If c = TextPointerContext.ElementStart Then
                    If pozice.Parent.GetType = GetType(Paragraph) Then
                        Dim pomPara As Paragraph = CType(pozice.Parent, Paragraph)
                        ' True when the element has no decorations at all or lacks the standard
                        ' underline.
                        If Not PrvniKliknuti.HasValue Then PrvniKliknuti = (pomPara.TextDecorations.Count = 0 OrElse Not pomPara.TextDecorations.Contains(TextDecorations.Underline(0)))
                        If PrvniKliknuti.Value Then
                            pomPara.TextDecorations.Add(TextDecorations.Underline.AsEnumerable)
                        Else
                            ' Setting an empty collection drops every decoration on the element, not only
                            ' the underline.
                            pomPara.TextDecorations = New TextDecorationCollection()
                        End If
                    ElseIf pozice.Parent.GetType = GetType(Run) Then
                        Dim pomRun As Run = CType(pozice.Parent, Run)
                        If Not PrvniKliknuti.HasValue Then PrvniKliknuti = (pomRun.TextDecorations.Count = 0 OrElse Not pomRun.TextDecorations.Contains(TextDecorations.Underline(0)))
                        If PrvniKliknuti.Value Then
                            pomRun.TextDecorations.Add(TextDecorations.Underline.AsEnumerable())
                        Else
                            pomRun.TextDecorations = New TextDecorationCollection()
                        End If
                    ElseIf pozice.Parent.GetType = GetType(InlineUIContainer) Then
                        Dim pomInline As InlineUIContainer = CType(pozice.Parent, InlineUIContainer)
                        If Not PrvniKliknuti.HasValue Then PrvniKliknuti = (pomInline.TextDecorations.Count = 0 OrElse Not pomInline.TextDecorations.Contains(TextDecorations.Underline(0)))
                        If PrvniKliknuti.Value Then
                            pomInline.TextDecorations.Add(TextDecorations.Underline.AsEnumerable())
                        Else
                            pomInline.TextDecorations = New TextDecorationCollection()
                        End If
                    End If
                End If
                ' Steps to the next element boundary or run of text; the loop ends once the
                ' position passes Selection.End.
                pozice = pozice.GetNextContextPosition(LogicalDirection.Forward)
            End While

            e.Handled = True
        Finally
            mRTB.Selection.ApplyPropertyValue(Control.FontSizeProperty, puvodniVelikost)
        End Try
    End Sub

    ''' <summary>
    ''' Every bound editing command follows the editor's IsEnabled, so formatting is unavailable
    ''' while the editor is disabled.
    ''' </summary>
    Private Sub OnCanExecute(ByVal target As Object, ByVal args As System.Windows.Input.CanExecuteRoutedEventArgs)
        args.CanExecute = mRTB.IsEnabled
    End Sub

    ''' <summary>
    ''' Below 12 the size grows by 1, from 12 up to 28 it steps to the next even number, then it
    ''' uses the fixed stops 36, 48, 72 and 80, and after that the next multiple of ten. Traced:
    ''' 9→10, 12→14, 13→14, 27→28, 28→36, 40→48, 72→80. Math.Round rounds halves to even, so 12.5
    ''' becomes 12 before stepping.
    ''' </summary>
    Private Shared Function DejVelikostPismaZvetseni(ByVal Velikost As Double) As Double
        Velikost = Math.Round(Velikost)
        If Velikost < 12 Then Return Velikost + 1
        ' Even sizes grow by 2 and odd sizes by 1, so an odd size lands on the next even number.
        If Velikost < 28 Then Return CDbl(IIf(CInt(Math.Round(Velikost)) Mod 2 = 0, Velikost + 2, Velikost + 1))
        If Velikost < 36 Then Return 36
        If Velikost < 48 Then Return 48
        If Velikost < 72 Then Return 72
        If Velikost < 80 Then Return 80
        ' Drops the units digit and adds ten: 80 becomes 90, and 85 becomes 80 + 10 = 90.
        Return Velikost - (Velikost Mod 10) + 10
    End Function

    ''' <summary>
    ''' Mirrors the increase steps. Traced: 95→90, 90→80, 75→72, 60→48, 40→36, 30→28, 28→26, 13→12,
    ''' 12→11, 2→1. A size of 1 or less, including 0.4 after rounding to 0, jumps to 12.
    ''' </summary>
    Private Shared Function DejVelikostPismaZmenseni(ByVal Velikost As Double) As Double
        Velikost = Math.Round(Velikost, 0)
        ' A multiple of ten drops by ten; any other size falls to the multiple of ten below it.
        If Velikost > 80 Then Return CDbl(IIf(CInt(Math.Round(Velikost)) Mod 10 = 0, Velikost - 10, Velikost - (Velikost Mod 10)))
        If Velikost > 72 Then Return 72
        If Velikost > 48 Then Return 48
        If Velikost > 36 Then Return 36
        If Velikost > 28 Then Return 28
        ' Even sizes shrink by 2 and odd sizes by 1, so an odd size lands on the even number
        ' below.
        If Velikost > 12 Then Return CDbl(IIf(CInt(Math.Round(Velikost)) Mod 2 = 0, Velikost - 2, Velikost - 1))
        If Velikost > 1 Then Return Velikost - 1
        Return 12
    End Function

    Public Shared ReadOnly UlozCommandProperty As DependencyProperty =
       DependencyProperty.Register("UlozCommand",
                                   GetType(Input.ICommand),
                                   GetType(SelveTor),
                                   New FrameworkPropertyMetadata(Nothing, AddressOf UlozCommand_Changed))

    Public Property UlozCommand() As System.Windows.Input.ICommand
        Get
            Return CType(GetValue(UlozCommandProperty), Windows.Input.ICommand)

        End Get
        Set(ByVal Command As Windows.Input.ICommand)
            SetValue(UlozCommandProperty, Command)
        End Set
    End Property

    Public Shared ReadOnly TiskCommandProperty As DependencyProperty =
        DependencyProperty.Register("TiskCommand",
                                    GetType(Input.ICommand),
                                    GetType(SelveTor),
                                    New FrameworkPropertyMetadata(Nothing, AddressOf TiskCommand_Changed))
    Public Property TiskCommand() As System.Windows.Input.ICommand
        Get
            Return CType(GetValue(TiskCommandProperty), Windows.Input.ICommand)

        End Get
        Set(ByVal Command As Windows.Input.ICommand)
            SetValue(TiskCommandProperty, Command)
        End Set
    End Property


    Private Shared ReadOnly IsTiskCommandPropertyKey As DependencyPropertyKey = _
        DependencyProperty.RegisterReadOnly("IsTiskCommand", _
        GetType(Boolean), GetType(SelveTor), _
        New PropertyMetadata(False))
    Public Shared ReadOnly IsTiskCommandProperty As DependencyProperty = IsTiskCommandPropertyKey.DependencyProperty
    Public Property IsTiskCommand() As Boolean
        Get
            Return CBool(GetValue(IsTiskCommandProperty))
        End Get
        Private Set(ByVal value As Boolean)
            SetValue(IsTiskCommandPropertyKey, value)
        End Set
    End Property

    Private Shared ReadOnly IsUlozCommandPropertyKey As DependencyPropertyKey = _
DependencyProperty.RegisterReadOnly("IsUlozCommand", GetType(Boolean), GetType(SelveTor), _
                                New PropertyMetadata(False))
    Public Shared ReadOnly IsUlozCommandProperty As DependencyProperty = IsUlozCommandPropertyKey.DependencyProperty
    Public Property IsUlozCommand As Boolean
        Get
            Return CBool(GetValue(IsUlozCommandProperty))
        End Get
        Private Set(value As Boolean)
            SetValue(IsUlozCommandPropertyKey, value)
        End Set
    End Property

    ''' <summary>
    ''' The read-only flag follows whether a command is assigned: any command sets it True, and
    ''' Nothing sets it False.
    ''' </summary>
    Private Shared Sub TiskCommand_Changed(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim obj As SelveTor = DirectCast(d, SelveTor)
        obj.IsTiskCommand = (e.NewValue IsNot Nothing)
    End Sub
    ''' <summary>
    ''' Same rule for the save command and IsUlozCommand.
    ''' </summary>
    Private Shared Sub UlozCommand_Changed(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim obj As SelveTor = DirectCast(d, SelveTor)
        obj.IsUlozCommand = (e.NewValue IsNot Nothing)
    End Sub

    ''' <summary>
    ''' vloží text zadaný do vlastnosti Cesta na pozici kurzoru
    ''' </summary>
    Private Sub vlozitText()
        Dim Rng As New TextRange(mRTB.Selection.Start, mRTB.Selection.End)
        ' Replaces the selected text, or inserts at the caret when nothing is selected. If Cesta
        ' is "A.B", the editor gets «A.B»; if Cesta is Nothing, VB concatenation gives «».
        Rng.Text = "«" & Me.Cesta & "»"
    End Sub

    Private Shared Sub Text_Changed(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim obj As SelveTor = DirectCast(d, SelveTor)
        If obj.mRTB IsNot Nothing Then
            ' If the new text equals the old, Document is left untouched.
            If e.NewValue = e.OldValue Then Exit Sub
            Dim newText As String = CStr(e.NewValue)
            ' The deserialized document goes to this control's Document property, not into the
            ' editor's own document.
            obj.Document = common.clsZpracovaniDokumentu.deserializujDokument(newText)
        Else
            'ulozit akci na provedeni
            Dim A As New OdlozeneAkceDlg(AddressOf obj.NactiZnovuText)
            obj.mListOdlozenychAkci.Add(New OdlozenaAkce(A))
        End If
    End Sub

    ''' <summary>
    ''' Je volána v případě, kdy je potřeba, aby RTB požádalo o znovu načtení svého obsahu.
    ''' </summary>
    Private Sub NactiZnovuText()
        ' Raising this flag is the whole reload request.
        Me.FlagProReloadObjektu = True
    End Sub

    ''' <summary>
    ''' Snaps the selection to whole «...» markers: a selection end that falls between « and » is
    ''' pushed outward to include the delimiter.
    ''' </summary>
    Private Sub mRTB_SelectionChanged(sender As Object, e As RoutedEventArgs)
        ' The handler is detached while it changes the selection, because Select and setting
        ' CaretPosition raise SelectionChanged again and would re-enter it.
        RemoveHandler mRTB.SelectionChanged, AddressOf mRTB_SelectionChanged
        Try
            Dim PocatekSlo = common.clsZpracovaniDokumentu.najdiPosledniVyskyt(mRTB.Document.ContentStart, mRTB.Selection.Start, "«")
            Dim KonecSlo = common.clsZpracovaniDokumentu.najdiPosledniVyskyt(mRTB.Document.ContentStart, mRTB.Selection.Start, "»")

            ' A « with no » after it, found before the selection start, means the start is inside
            ' a marker. In a«xy»b with the caret between x and y, the start moves back to the «.
            If PocatekSlo IsNot Nothing AndAlso (KonecSlo Is Nothing OrElse PocatekSlo.CompareTo(KonecSlo) > 0) Then
                KonecSlo = mRTB.Selection.End
                ' The order of the two positions depends on whether the caret sat at the start of
                ' the selection.
                If mRTB.CaretPosition.CompareTo(mRTB.Selection.Start) = 0 Then
                    mRTB.Selection.Select(KonecSlo, PocatekSlo)
                Else
                    mRTB.Selection.Select(PocatekSlo, KonecSlo)
                End If
            End If

            ' Same check forward: a » reached before any « after the selection end means the end
            ' is inside a marker.
            KonecSlo = common.clsZpracovaniDokumentu.najdiPrvniVyskyt(mRTB.Selection.End, mRTB.Document.ContentEnd, "»")
            PocatekSlo = common.clsZpracovaniDokumentu.najdiPrvniVyskyt(mRTB.Selection.End, mRTB.Document.ContentEnd, "«")

            If KonecSlo IsNot Nothing AndAlso (PocatekSlo Is Nothing OrElse PocatekSlo.CompareTo(KonecSlo) > 0) Then
                PocatekSlo = mRTB.Selection.Start
                If mRTB.CaretPosition.CompareTo(mRTB.Selection.End) = 0 Then
                    ' GetPositionAtOffset(1) steps one symbol past the », so the closing delimiter
                    ' is included. In a«xy»b with the end after x, the selection then ends just
                    ' before b.
                    mRTB.CaretPosition = KonecSlo.GetPositionAtOffset(1)
                End If
                mRTB.Selection.Select(PocatekSlo, KonecSlo.GetPositionAtOffset(1))
            End If
        Finally
            ' Removing before adding keeps a single subscription, since removing a handler that is
            ' not attached does nothing.
            RemoveHandler mRTB.SelectionChanged, AddressOf mRTB_SelectionChanged
            AddHandler mRTB.SelectionChanged, AddressOf mRTB_SelectionChanged
        End Try
    End Sub

#End Region

End Class
