' Turns the result grid of an overview into printable and exportable output, and defines the
' per-column filter settings that the grid uses. Printing builds a WPF FlowDocument: an optional
' leading section, then a table whose column widths are computed from measured text and fitted to
' the printable width of the chosen page orientation. Text measuring is shared by the table
' builders, and a separate routine draws a footer line with page number, terminal name and date.
' Excel export is handed to clsExportDoExcelu, and only when the control is a DataGrid. Filter
' settings are nested classes that call back into the owning result to refresh filtering whenever
' their text changes.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Controls
Imports System.Windows.Media
Imports cz.solrovan.sys.clsPrehledVysledek.NastaveniFiltruSloupceText
Imports cz.solrovan.sys.clsPrehledVysledek.NastaveniFiltruSloupceCombo
Imports cz.solrovan.sys.clsPrehledVysledek.NastaveniFiltruSloupceCombo2
Imports cz.solrovan.common
Imports System.ComponentModel
Imports System.Collections.Specialized

Partial Public Class clsPrehledVysledek
    Inherits cz.solrovan.common.clsViewModelBase

    ''' <summary>
    ''' A column counts as printable when the element it generates for the first item is a TextBlock
    ''' or CheckBox. Items(0) requires at least one row, which DataGridToTable checks before calling
    ''' this.
    ''' </summary>
    Private Shared Function UmimVytisknoutSloupec(ByVal DataGrid As DataGrid, ByVal Sloupec As DataGridColumn) As Boolean
        Dim el As FrameworkElement = Sloupec.GetCellContent(DataGrid.Items(0))
        If TypeOf (el) Is TextBlock Then Return True
        If TypeOf (el) Is CheckBox Then Return True
        Return False
    End Function

    ''' Vrátím tabulku z Datagridu
    ''' <param name="DG">Odkaz na DataGrid, jehož obsah chci převést do tabulky. Použije se přitom aktuální nastavení filtrů a pořadí a skledbna sloupců</param>
    ''' <param name="SirkaTisknutelneOblasti">Vrátí se tabulka tak široká, aby se DG vešel</param>
    <Obsolete("Pozor, toto nefunguje kvůli virtualizaci, řádky mimo view nemají načteny svoje controly a tak z toho nic nedostanu...")> _
    Private Shared Function DataGridToTable(ByVal DG As DataGrid, ByVal SirkaTisknutelneOblasti As Double) As Table
        'Nevím, jestli na to neexistuje nějaký hotový způsob, ale už jsem to řešil, tak jsem to udělal takhle.
        If DG.Items.Count = 0 Then Return New Table

        ' The table is populated between BeginInit and the EndInit at the end, so column and row
        ' changes are batched into one initialization.
        Dim t As New Table
        t.BeginInit()
        t.CellSpacing = 0
        Dim tr As TableRowGroup

        ' This group collects the data rows, while the header row goes into its own group tg,
        ' which is added to the table first so the header precedes the data.
        tr = New TableRowGroup
        tr.Rows.Capacity = DG.Items.Count
        'Nechám si k dispozici pouze nějaký výčet sloupců, i jejich seznam, abych je nemusel pro každý řádek znovu dohledávat
        'Navíc slouží jako filtr - důležité je, jestli mají řádky nějaký Content, pokud ne, není to prvek zobrazující text a nemá 
        Dim Sloupce As IEnumerable(Of DataGridColumn) = (From sc As DataGridColumn In DG.Columns() Where clsPrehledVysledek.UmimVytisknoutSloupec(DG, sc)).ToList
        Dim p As Integer = Sloupce.Count
        'Tady budu držet pro každý sloupec maximální šířku jeho obsahu ( pro aktuální font )
        Dim Sirky As New Dictionary(Of TableColumn, Double)
        Dim tg As TableRowGroup = New TableRowGroup()
        Dim tr_head As TableRow = New TableRow
        tr_head.Cells.Capacity = p
        Dim Odsazeni As New Thickness(2, 0, 2, 0)
        For i As Integer = 0 To p - 1
            Dim sc As DataGridColumn = Sloupce(i)

            Dim toc As New TableColumn
            t.Columns.Add(toc)
            'Takto by šla získat šířka sloupce - aby se něco objevilo, musí být datagridcolumn vložen do nějakého gridu
            toc.Width = clsPrehledVysledek.DataGridLength2GridLength(sc.Width)

            Dim r As New Run(CStr(sc.Header))
            r.BaselineAlignment = BaselineAlignment.Center
            Dim paraH As New Paragraph(r)
            paraH.Margin = Odsazeni
            Dim tc As New TableCell(paraH)
            ' Only the first header cell gets a left border; later cells draw top, right and
            ' bottom only, so neighbouring borders are one line thick.
            If tr_head.Cells.Count = 0 Then
                tc.BorderThickness = New Thickness(1)
            Else
                tc.BorderThickness = New Thickness(0, 1, 1, 1)
            End If
            tc.Background = clsPrehledVysledek.mTiskBarvaHlavicky
            tc.BorderBrush = Brushes.Black
            tc.FontWeight = FontWeights.Bold
            tr_head.Cells.Add(tc)
            ' Header text is measured as well, so an auto-width column ends up at least as wide as
            ' its bold header.
            ZpracujSirkuSloupce(Sirky, t.Columns(i), tc)
        Next
        tg.Rows.Add(tr_head)
        t.RowGroups.Add(tg)

        For Each item As Object In DG.Items
            Dim tr_data As New TableRow
            tr_data.Cells.Capacity = p
            For i As Integer = 0 To p - 1
                Dim sc As DataGridColumn = Sloupce(i)
                Dim el As FrameworkElement = sc.GetCellContent(item)

                Dim tb As TextBlock = TryCast(el, TextBlock)
                Dim cb As CheckBox = TryCast(el, CheckBox)
                Dim por As Paragraph = Nothing
                If tb IsNot Nothing Then
                    por = New Paragraph(New Run(tb.Text))
                    por.Margin = Odsazeni

                    ' The element's horizontal alignment becomes the paragraph alignment; Stretch
                    ' and Left both print left-aligned.
                    Select Case tb.HorizontalAlignment
                        Case System.Windows.HorizontalAlignment.Center
                            por.TextAlignment = TextAlignment.Center
                        Case System.Windows.HorizontalAlignment.Right
                            por.TextAlignment = TextAlignment.Right
                        Case System.Windows.HorizontalAlignment.Stretch
                            por.TextAlignment = TextAlignment.Left
                        Case System.Windows.HorizontalAlignment.Left
                            por.TextAlignment = TextAlignment.Left
                    End Select
                ElseIf cb IsNot Nothing Then
                    ' Check boxes print as text from StringDoPrehledu of their IsChecked value,
                    ' centered, and keep the default paragraph margin.
                    por = New Paragraph(New Run(clsGlobalTools.StringDoPrehledu(cb.IsChecked)))
                    por.TextAlignment = TextAlignment.Center
                End If
                ' When the element is neither a TextBlock nor a CheckBox, no cell is appended for
                ' this column in this row.
                If por IsNot Nothing Then
                    Dim tc As New TableCell(por)
                    tr_data.Cells.Add(tc)
                    ' Count is 1 right after the first Add, so only the row's first cell gets a
                    ' left border; the top edge is omitted because the row above already draws it.
                    If tr_data.Cells.Count = 1 Then
                        tc.BorderThickness = New Thickness(1, 0, 1, 1)
                    Else
                        tc.BorderThickness = New Thickness(0, 0, 1, 1)
                    End If
                    tc.BorderBrush = Brushes.Black
                    ZpracujSirkuSloupce(Sirky, t.Columns(i), tc)
                End If
            Next
            tr.Rows.Add(tr_data)
        Next
        t.RowGroups.Add(tr)

        'Pokud je nastaveno, že sloupec má automatickou šířku, dám ho takovou, která se do sloupce vejde
        '- na obrazovce se používá automatická šířka. Mohla by pak být i větší než šířka tiskárny
        ', ale pro vizuálně příjemnější tisk musimzajistit, aby se velikosti buněk rovnaly velikosti obsahu
        For Each sc In Sirky.Keys
            ' Auto columns get the widest measured content plus 10 units of padding, e.g. a widest
            ' text of 85.3 gives a fixed width of 95.3.
            If sc.Width.IsAuto Then
                sc.Width = New System.Windows.GridLength(Sirky(sc) + 10)
            End If
        Next

        'nejdříve najdu nejširší sloupec
        Dim CelkovaSirkaSloupcu As Double = 0
        ' Starts from column 0 and keeps the index of the largest Width.Value found while summing
        ' widths.
        Dim IndexNejsirsihoSloupce As Integer = 0
        For i As Integer = 0 To t.Columns.Count - 1
            ' CelkovaSirkaSloupcu collects the total width of all columns.
            If t.Columns(IndexNejsirsihoSloupce).Width.Value < t.Columns(i).Width.Value Then
                IndexNejsirsihoSloupce = i
            End If
            CelkovaSirkaSloupcu += t.Columns(i).Width.Value
        Next
        ' Only the widest column absorbs any overflow, clamped at zero. Example: widths 100, 250
        ' and 80 total 430 against an area of 400, so the 250 column becomes 220.
        If CelkovaSirkaSloupcu > SirkaTisknutelneOblasti Then t.Columns(IndexNejsirsihoSloupce).Width = New GridLength(Math.Max(0, t.Columns(IndexNejsirsihoSloupce).Width.Value - (CelkovaSirkaSloupcu - SirkaTisknutelneOblasti)))

        ' Runs after the overflow trim, so the reduced width is included in the fixed total.
        Dim PevnychSloupcuCelkem = Sirky.Keys.Where(Function(f) f.Width.IsAbsolute).Sum(Function(f) f.Width.Value)
        Dim ProcetSirkaProporcionalnich = SirkaTisknutelneOblasti - PevnychSloupcuCelkem
        Dim CelkemProcentSiroke = Sirky.Keys.Where(Function(f) f.Width.IsStar).Sum(Function(f) f.Width.Value)
        ' Space left after fixed columns is split among star columns by their star weight and
        ' truncated to whole units, turning them into absolute widths. Example: area 600, fixed
        ' 400, columns 1* and 3* become 50 and 150. If nothing is left, star widths stay
        ' unchanged.
        If ProcetSirkaProporcionalnich > 0 Then
            For Each inc In Sirky.Keys.Where(Function(f) f.Width.IsStar)
                inc.Width = New GridLength(Math.Truncate(inc.Width.Value / CelkemProcentSiroke * ProcetSirkaProporcionalnich))
            Next
        End If
        t.EndInit()
        Return t
    End Function

#Region "Nastaveni vzhledu..."
#Region "Tisk..."
    ''' <summary>
    ''' Vrací dokument připravený k tisku - dokument je založen na instance Control, pokud není vytvořen, vyhodí to vyjímku
    ''' </summary>
    Public ReadOnly Property Dokument() As FlowDocument
        Get
            ' SQL aggregation overviews build their document elsewhere and do not depend on
            ' Control.
            If mPrehled.TypPrehledu = clsPrehled.TypyPrehledu.AgregaceSQL Then
                Return documentZAgregaci()
            End If
            Dim dg = TryCast(Control, DataGrid)
            ' Only a DataGrid control can be printed; any other control raises an
            ' ArgumentException.
            If dg Is Nothing Then Throw New ArgumentException("Tisk není podporován")
            Dim d As FlowDocument = clsZpracovaniDokumentu.DejFlowDocument(Me.VelikostPisma)
            Dim t As Table = TabulkaProTisk

            If Me.ZacatekDokumentu IsNot Nothing Then
                ' A WPF block can belong to only one parent, so the section is detached from any
                ' earlier document before being added here; adding it while still attached would
                ' throw.
                If Me.ZacatekDokumentu.SiblingBlocks IsNot Nothing Then Me.ZacatekDokumentu.SiblingBlocks.Remove(Me.ZacatekDokumentu)
                d.Blocks.Add(Me.ZacatekDokumentu)
            End If

            ' Page size is set to A4 with the shared margins, and the table follows the optional
            ' leading section.
            d.PagePadding = clsZpracovaniDokumentu.OkrajeStranky
            d.PageWidth = clsZpracovaniDokumentu.VelikostA4.Width
            d.PageHeight = clsZpracovaniDokumentu.VelikostA4.Height
            d.Blocks.Add(t)
            Return d
        End Get
    End Property

    Private Function NazevPar() As Paragraph
        Dim p As New Paragraph(New Run(Me.Prehled.Nazev))
        p.TextAlignment = TextAlignment.Center
        ' The title is 1.4 times the font size derived from the chosen text size, e.g. 10 becomes
        ' 14.
        p.FontSize = clsZpracovaniDokumentu.DejFontSize(Me.VelikostPisma) * 1.4
        p.FontWeight = FontWeights.Bold
        Return p
    End Function

    ''' <summary>
    ''' Vrací velikost prostoru pro mtisk ve zvolené orientaci 
    ''' </summary>
    Public ReadOnly Property VelikostTisknutelneOblasti() As Size
        Get
            ' A new PrintDialog is used only to read the printable area of the default print
            ' queue.
            Dim pr As New PrintDialog
            If mOrientaceStranky = clsZpracovaniDokumentu.OrientaceStranky.NaVysku Then
                ' Portrait subtracts left/right margins from the width and top/bottom margins from
                ' the height; landscape swaps the printable width and height before subtracting,
                ' e.g. 816 wide with 50-unit side margins gives 716.
                Return New Size(pr.PrintableAreaWidth - clsZpracovaniDokumentu.OkrajeStranky.Left - clsZpracovaniDokumentu.OkrajeStranky.Right, pr.PrintableAreaHeight - clsZpracovaniDokumentu.OkrajeStranky.Top - clsZpracovaniDokumentu.OkrajeStranky.Bottom)
            Else
                Return New Size(pr.PrintableAreaHeight - clsZpracovaniDokumentu.OkrajeStranky.Left - clsZpracovaniDokumentu.OkrajeStranky.Right, pr.PrintableAreaWidth - clsZpracovaniDokumentu.OkrajeStranky.Top - clsZpracovaniDokumentu.OkrajeStranky.Bottom)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Measures the cell's plain text with the cell's own font settings and keeps, per column, the
    ''' largest width seen so far in the dictionary passed in.
    ''' </summary>
    Private Shared Sub ZpracujSirkuSloupce(ByVal Sirky As Dictionary(Of TableColumn, Double), ByVal Sloupec As TableColumn, ByVal Cell As TableCell)
        Dim tr As New TextRange(Cell.ContentStart, Cell.ContentEnd)
        Dim s As String = tr.Text
        Dim w As Double = MeasureTextSize(s, Cell.FontFamily, Cell.FontStyle, Cell.FontWeight, Cell.FontStretch, Cell.FontSize).Width
        If Not Sirky.ContainsKey(Sloupec) Then
            Sirky.Add(Sloupec, w)
        ElseIf Sirky(Sloupec) < w Then
            Sirky(Sloupec) = w
        End If
    End Sub
    ''' <summary>
    ''' Same keep-the-maximum rule, but it records a width the caller has already measured into the
    ''' mSirkySloupcu field instead of a dictionary passed as an argument.
    ''' </summary>
    Private Sub ZpracujSirkuSloupce(ByVal Column As TableColumn, ByVal Sirka As Double)
        If Not mSirkySloupcu.ContainsKey(Column) Then
            mSirkySloupcu.Add(Column, Sirka)
        ElseIf mSirkySloupcu(Column) < Sirka Then
            mSirkySloupcu(Column) = Sirka
        End If
    End Sub

    Public Shared Function MeasureTextSize(ByVal text As String, ByVal fontFamily As FontFamily, ByVal fontStyle As FontStyle, ByVal fontWeight As FontWeight, ByVal fontStretch As FontStretch, ByVal fontSize As Double) As Size
        ' Any exception while formatting yields a 0×0 size, so a failed measurement never raises a
        ' column's stored maximum.
        Try
            Dim ft As FormattedText = New FormattedText(text, Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(fontFamily, fontStyle, fontWeight, fontStretch), fontSize, Brushes.Black)
            Return New Size(ft.Width, ft.Height)
        Catch
            Return New Size(0, 0)
        End Try
    End Function

    ''' <summary>
    ''' Width is the sum of per-glyph advance widths scaled by the font size, and height is the
    ''' largest advance height. Example: three glyphs with advance 0.5 at size 12 give width 18.
    ''' Without a glyph typeface it falls back to FormattedText.
    ''' </summary>
    Public Shared Function MeasureText(ByVal text As String, ByVal fontFamily As FontFamily, ByVal fontStyle As FontStyle, ByVal fontWeight As FontWeight, ByVal fontStretch As FontStretch, ByVal fontSize As Double) As Size
        Dim typeface As New Typeface(fontFamily, fontStyle, fontWeight, fontStretch)

        Dim gt As GlyphTypeface = Nothing
        If Not typeface.TryGetGlyphTypeface(gt) Then
            Return MeasureTextSize(text, fontFamily, fontStyle, fontWeight, fontStretch, fontSize)
        End If

        Dim totalWidth As Double = 0
        Dim totalHeight As Double = 0

        For n As Integer = 0 To text.Length - 1
            Dim glyphIndex As UShort = gt.CharacterToGlyphMap(AscW(text.Chars(n)))

            Dim width As Double = gt.AdvanceWidths(glyphIndex) * fontSize
            Dim height As Double = gt.AdvanceHeights(glyphIndex) * fontSize

            If height > totalHeight Then totalHeight = height
            totalWidth += width
        Next

        Return New Size(totalWidth, totalHeight)
    End Function

    ''' <summary>
    ''' The section placed before the table in Dokument; Dokument moves it into each new document.
    ''' </summary>
    Public Property ZacatekDokumentu() As Section
        Get
            Return Me.mZacatekDokumentu
        End Get
        Set(ByVal value As Section)
            Me.mZacatekDokumentu = value
        End Set
    End Property

    ''' <summary>
    ''' Draws nothing; page headers are left empty.
    ''' </summary>
    Private Sub tiskHlavicky(ByVal context As DrawingContext, ByVal bounds As Rect, ByVal CisloStranky As Integer)
    End Sub

    ''' <summary>
    ''' All three footer texts share bounds.Top: the terminal name is at the left edge, the page
    ''' number is centered and the date is aligned to the right edge. Because + binds tighter than
    ''' &amp;, a zero-based CisloStranky of 0 prints as 1.
    ''' </summary>
    Private Sub tiskPaticky(ByVal context As DrawingContext, ByVal bounds As Rect, ByVal CisloStranky As Integer)
        Dim pom As New FormattedText(Roos.GRS(3755, ": ") & CisloStranky + 1, Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface("Times New Roman"), 12, Brushes.Black)
        context.DrawText(pom, New Point((bounds.Width - pom.Width) / 2 + bounds.Left, bounds.Top))
        context.DrawText(New FormattedText(Roos.GRS(72, ": ") & clsJadroISKAM.GetJadro.Terminal.Nazev, Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface("Times New Roman"), 12, Brushes.Black), New Point(bounds.Left, bounds.Top))
        pom = New FormattedText(Roos.GRS(165, ": ") & Date.Now.ToShortDateString, Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface("Times New Roman"), 12, Brushes.Black)
        context.DrawText(pom, New Point(bounds.Right - pom.Width, bounds.Top))
    End Sub

#End Region
#End Region

#Region "Ostatní..."
#Region "Excel..."
    Public Sub ExportDoExcelu()
        ' For any control other than a DataGrid, the export does nothing.
        If TypeOf (Control) Is DataGrid Then
            ExportDoExceluDataGrid()
        End If
    End Sub
#End Region
#Region "DataGrid..."
    Private Sub ExportDoExceluDataGrid()
        ' The exporter works from the grid itself and uses the overview name as its title.
        Dim ex As New clsExportDoExcelu(DirectCast(Me.Control, DataGrid))
        ex.Nazev = Prehled.Nazev
        ex.Generuj()
    End Sub

#End Region
#End Region

    Private Sub mPrehled_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles mPrehled.PropertyChanged
        Select Case e.PropertyName
            ' A changed control definition discards the cached control, and the Control
            ' notification lets bindings read it again.
            Case "DefiniceControlu"
                mControl = Nothing
                Me.OnPropertyChanged("Control")
        End Select
    End Sub

    ''' <summary>
    ''' Any change in the view's collection can change whether results exist and how many are shown,
    ''' so both notifications are raised.
    ''' </summary>
    Private Sub View_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Me.OnPropertyChanged("JsouVysledky")
        Me.OnPropertyChanged("PocetZobrazenychZaznamu")
    End Sub

#Region "Ostatní funkce"
    Private Function NN(ByVal Value As Object) As String
        ' Or evaluates both sides, which is harmless here because IsDBNull returns False for
        ' Nothing. Both Nothing and DBNull become an empty string.
        If Value Is Nothing Or IsDBNull(Value) Then Return ""
        Return CStr(Value)
    End Function
#End Region

    ''' <summary>
    ''' Base for one column's filter: it keeps the owning result and the grid column, and subclasses
    ''' decide per item in Filtruj and may supply a row filter expression.
    ''' </summary>
    Public MustInherit Class NastaveniFiltruSloupce
        Inherits cz.solrovan.common.clsViewModelBase

        Protected mFiltr As String = ""
        Private mVysledek As clsPrehledVysledek
        Private mSloupec As DataGridColumn

        Public MustOverride Function Filtruj(ByVal Item As Object) As Boolean
        Friend Sub New(ByVal Vysledek As clsPrehledVysledek, ByVal Sloupec As DataGridColumn)
            mVysledek = Vysledek
            mSloupec = Sloupec
        End Sub
        Public Property Filtr As String
            Get
                Return mFiltr
            End Get
            Set(ByVal value As String)
                ' Equal values are ignored; a real change notifies bindings and then makes the
                ' owner reapply all filters through ObnovFiltr.
                If value <> mFiltr Then
                    mFiltr = value
                    OnPropertyChanged("Filtr")
                    mVysledek.ObnovFiltr()
                End If
            End Set
        End Property
        ''' <summary>
        ''' Resets the text and notifies bindings but does not call ObnovFiltr, so the caller must
        ''' refresh filtering after clearing.
        ''' </summary>
        Friend Overridable Sub SmazFiltr()
            mFiltr = ""
            OnPropertyChanged("Filtr")
        End Sub

        Public ReadOnly Property Sloupec As DataGridColumn
            Get
                Return mSloupec
            End Get
        End Property
        Public Property CoBindovat As String

        Public ReadOnly Property CoBindovatSeZavorkami As String
            Get
                ' Wraps the bound field name in square brackets, e.g. Cena becomes [Cena], as
                ' column names are written in row filter expressions.
                Return "[" & CoBindovat & "]"
            End Get
        End Property
        ''' <summary>
        ''' The item value is resolved by the owner's shared helper from the CoBindovat field name.
        ''' </summary>
        Protected Overridable Function DejHodnotuProFiltr(ByVal Item As Object) As Object
            Return clsPrehledVysledek.DejHodnotuProFiltr(Item, CoBindovat)
        End Function

        Public Overridable Function DejRowFiltr() As String
            ' An always-true condition, so a column without its own row filter adds no restriction
            ' when the conditions are combined.
            Return "1=1"
        End Function
    End Class

    Partial Public Class NastaveniFiltruSloupceText
        Inherits NastaveniFiltruSloupce

        ''' <summary>
        ''' Text filters start as "*" instead of an empty string, and clearing restores "*".
        ''' </summary>
        Friend Sub New(ByVal Vysledek As clsPrehledVysledek, ByVal Sloupec As DataGridColumn)
            MyBase.New(Vysledek, Sloupec)
            mFiltr = "*"
        End Sub
        Friend Overrides Sub SmazFiltr()
            ' The field is set directly, so, like the base version, clearing does not trigger
            ' ObnovFiltr.
            mFiltr = "*"
            OnPropertyChanged("Filtr")
        End Sub
    End Class
End Class
