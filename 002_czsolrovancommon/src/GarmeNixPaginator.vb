''' <summary>
''' Stránkování FlowDocumentu pro tisk, náhled a PDF: stránka o velikosti PageSize s okraji Margins,
''' nahoře pás záhlaví a dole pás zápatí (kreslí je Header a Footer s číslem stránky od nuly).
''' S RepeatTableHeaders se na stránkách, kde tabulka pokračuje, znovu vykreslí její hlavička
''' (počet řádků hlavičky dává TypZahlavi). PageRange omezí stránky na vybraný rozsah.
''' </summary>
Public Class GarmeNixPaginator
    Inherits DocumentPaginator

    ''' <summary>
    ''' CisloStranky is the zero-based index in the underlying paginator, so with a PageRange
    ''' starting at page 3 the first output page passes 2.
    ''' </summary>
    Public Delegate Sub KresleniPasu(ByVal context As DrawingContext, ByVal bounds As Rect, ByVal CisloStranky As Integer)

    Public Class definition
        ''' <summary>Hodnota je počet řádků hlavičky tabulky, které se opakují.</summary>
        Public Enum TypZahlaviEnum
            JednoRadkove = 1
            ZahlaviVKazdeStrance = 101
            zadne = 0
            jednaAgregace = 201
            dveAgregace = 202
            triAgregace = 203
            ctyriAgregace = 204
        End Enum

        Public Property NazevDokumentu As String = ""
        Public Property PageSize As Size = clsZpracovaniDokumentu.VelikostA4
        Public Property Margins As Thickness = clsZpracovaniDokumentu.OkrajeStranky
        Public Property TypZahlavi As TypZahlaviEnum = TypZahlaviEnum.JednoRadkove
        Public Property RepeatTableHeaders As Boolean
        Public Property Header As KresleniPasu
        Public Property Footer As KresleniPasu
        Public Property HeaderHeight As Double
        Public Property FooterHeight As Double

        ''' <summary>
        ''' Enum value Mod 100: ZahlaviVKazdeStrance (101) gives 1, triAgregace (203) gives 3, and
        ''' zadne gives 0, which turns off header repetition.
        ''' </summary>
        Friend ReadOnly Property RadkuHlavicky As Integer
            Get
                Return CInt(TypZahlavi) Mod 100
            End Get
        End Property

        ''' <summary>
        ''' Example: an 800 x 1100 page with margins of 50 all round, HeaderHeight 40 and
        ''' FooterHeight 30 gives 700 x 930. Each side is clamped to 0.
        ''' </summary>
        Friend ReadOnly Property VelikostObsahu As Size
            Get
                Return New Size(Math.Max(0, PageSize.Width - Margins.Left - Margins.Right), Math.Max(0, PageSize.Height - Margins.Top - Margins.Bottom - HeaderHeight - FooterHeight))
            End Get
        End Property
    End Class

    Private ReadOnly mPaginator As DocumentPaginator
    Private ReadOnly mDokument As FlowDocument
    Private ReadOnly mDefinice As definition
    ''' <summary>
    ''' When True, GetPage returns the wrapped pages untouched, without bands or repeated headers.
    ''' </summary>
    Private ReadOnly mBezUprav As Boolean

    ''' <summary>Rozsah stránek od 1; prázdný rozsah znamená všechny stránky.</summary>
    Public Property PageRange As PageRange

    Public Sub New(ByVal Dokument As FlowDocument, ByVal Definice As definition)
        mDefinice = If(Definice, New definition)
        mDokument = Dokument
        ' Zero padding leaves Margins and the band heights as the only space around the content.
        Dokument.PagePadding = New Thickness(0)
        mPaginator = CType(Dokument, IDocumentPaginatorSource).DocumentPaginator
        NastavVelikostObsahu()
    End Sub

    ''' <summary>Dokument se láme do plochy mezi okraji a pásy, v jednom sloupci.</summary>
    Private Sub NastavVelikostObsahu()
        mPaginator.PageSize = mDefinice.VelikostObsahu
        ' Max(1, ...) keeps the width positive when the content area is 0 wide.
        mDokument.ColumnWidth = Math.Max(1, mDefinice.VelikostObsahu.Width)
    End Sub

    ''' <summary>
    ''' Obalí hotové stránkování (např. FixedDocumentu); s BezUprav se stránky předávají beze změn.
    ''' </summary>
    Public Sub New(ByVal Paginator As DocumentPaginator, ByVal BezUprav As Boolean)
        mPaginator = Paginator
        mBezUprav = BezUprav
        ' Zero margins and zadne leave no bands or header rows, so without BezUprav the pages are
        ' rewrapped in place.
        mDefinice = New definition With {.PageSize = Paginator.PageSize, .Margins = New Thickness(0), .TypZahlavi = definition.TypZahlaviEnum.zadne}
    End Sub

    Private ReadOnly Property Posun As Integer
        Get
            ' PageRange is 1-based: PageFrom 3 gives an offset of 2, and PageFrom 0 (an empty
            ' range) gives none.
            Return If(PageRange.PageFrom > 0, PageRange.PageFrom - 1, 0)
        End Get
    End Property

    Public Overrides Function GetPage(ByVal pageNumber As Integer) As DocumentPage
        Dim Cislo As Integer = pageNumber + Posun
        Dim Stranka As DocumentPage = mPaginator.GetPage(Cislo)
        If mBezUprav OrElse Stranka Is DocumentPage.Missing Then Return Stranka

        Dim m As Thickness = mDefinice.Margins
        Dim Obsah As Size = mDefinice.VelikostObsahu
        Dim Vysledek As New ContainerVisual
        Dim Pasy As New DrawingVisual
        Using dc As DrawingContext = Pasy.RenderOpen()
            If mDefinice.Header IsNot Nothing Then mDefinice.Header.Invoke(dc, New Rect(m.Left, m.Top, Obsah.Width, mDefinice.HeaderHeight), Cislo)
            ' The footer's top is PageSize.Height - Margins.Bottom - FooterHeight, so the footer
            ' sits just above the bottom margin.
            If mDefinice.Footer IsNot Nothing Then mDefinice.Footer.Invoke(dc, New Rect(m.Left, mDefinice.PageSize.Height - m.Bottom - mDefinice.FooterHeight, Obsah.Width, mDefinice.FooterHeight), Cislo)
        End Using
        Vysledek.Children.Add(Pasy)

        ' Content starts below the top margin plus the header band, which matches the area it was
        ' paginated into.
        Dim Telo As New ContainerVisual With {.Transform = New TranslateTransform(m.Left, m.Top + mDefinice.HeaderHeight)}
        ' Only underlying pages after the first get a repeated header. Because Cislo includes the
        ' PageRange offset, the first printed page of a range can get one.
        Dim Hlavicka As Visual = If(mDefinice.RepeatTableHeaders AndAlso Cislo > 0, DejHlavickuTabulky(Stranka.Visual), Nothing)
        If Hlavicka IsNot Nothing Then
            Dim Vyska As Double = VisualTreeHelper.GetDescendantBounds(Hlavicka).Height
            Telo.Children.Add(Hlavicka)
            Dim Posunuto As New ContainerVisual With {.Transform = New TranslateTransform(0, Vyska)}
            ' Cached page visuals may still be children of an earlier wrapper, and a WPF Visual
            ' can have only one parent.
            Posunuto.Children.Add(Odpoj(Stranka.Visual))
            Telo.Children.Add(Posunuto)
        Else
            Telo.Children.Add(Odpoj(Stranka.Visual))
        End If
        Vysledek.Children.Add(Telo)
        ' The content box is the content width by the full height between the top and bottom
        ' margins, with the bands included.
        Return New DocumentPage(Vysledek, mDefinice.PageSize, New Rect(mDefinice.PageSize), New Rect(m.Left, m.Top, Obsah.Width, mDefinice.PageSize.Height - m.Top - m.Bottom))
    End Function

    ''' <summary>Vizuál stránky může být už vložen v dřívějším obalu (stránky se cachují).</summary>
    Private Shared Function Odpoj(ByVal Vizual As Visual) As Visual
        Dim Rodic = TryCast(VisualTreeHelper.GetParent(Vizual), ContainerVisual)
        If Rodic IsNot Nothing Then Rodic.Children.Remove(Vizual)
        Return Vizual
    End Function

    ''' <summary>
    ''' Když stránka začíná řádkem tabulky, který není v její hlavičce, vrátí otisk prvních
    ''' RadkuHlavicky řádků té tabulky z první stránky, na které tabulka začíná.
    ''' </summary>
    Private Function DejHlavickuTabulky(ByVal Vizual As Visual) As Visual
        If mDefinice.RadkuHlavicky = 0 Then Return Nothing
        Dim Prvni As Visual = NajdiRadek(Vizual, Nothing)
        If Prvni Is Nothing Then Return Nothing
        Dim Radek = TryCast(RadekVizualu(Prvni), TableRow)
        If Radek Is Nothing OrElse Radek.Parent Is Nothing Then Return Nothing
        Dim Tabulka = TryCast(CType(Radek.Parent, TableRowGroup).Parent, Table)
        If Tabulka Is Nothing Then Return Nothing
        ' These are the first RadkuHlavicky rows across all row groups in order. With 2 header
        ' rows and a one-row first group, the second group's first row counts too.
        Dim HlavickoveRadky = Tabulka.RowGroups.SelectMany(Function(g) g.Rows).Take(mDefinice.RadkuHlavicky).ToList
        ' A page that starts with a header row already shows the table's own header.
        If HlavickoveRadky.Contains(Radek) Then Return Nothing

        ' The pages are searched from page 0 on every call. The first page holding any header row
        ' provides the snapshot, even if only some of the rows are on it.
        For i As Integer = 0 To mPaginator.PageCount - 1
            Dim StrankaSHlavickou = mPaginator.GetPage(i).Visual
            Dim Otisk As New DrawingVisual
            Dim Nalezeno As Boolean = False
            Using dc As DrawingContext = Otisk.RenderOpen()
                NajdiRadek(StrankaSHlavickou, Sub(v As Visual)
                                                 ' Each header row visual is painted at its bounds in
                                                 ' page coordinates, so several rows keep their
                                                 ' relative positions.
                                                 If HlavickoveRadky.Contains(TryCast(RadekVizualu(v), TableRow)) Then
                                                     Dim Meze As Rect = VisualTreeHelper.GetDescendantBounds(v)
                                                     Dim Umisteni As GeneralTransform = v.TransformToAncestor(StrankaSHlavickou)
                                                     Dim Cil As Rect = Umisteni.TransformBounds(Meze)
                                                     ' The first row found moves the snapshot to y = 0: a
                                                     ' top of 120 gives Offset (0, -120).
                                                     If Not Nalezeno Then Nalezeno = True : Otisk.Offset = New Vector(0, -Cil.Top)
                                                     dc.DrawRectangle(New VisualBrush(v), Nothing, Cil)
                                                 End If
                                             End Sub)
            End Using
            If Nalezeno Then Return Otisk
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Prochází vizuály do hloubky a hledá vizuály řádků tabulky; bez Akce vrátí první z nich.
    ''' </summary>
    Private Shared Function NajdiRadek(ByVal Vizual As Visual, ByVal Akce As Action(Of Visual)) As Visual
        ' Without Akce, the first row visual is returned. With Akce, each row visual is passed to
        ' it and Nothing is returned. Row visuals are not searched inside.
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(Vizual) - 1
            Dim Dite = TryCast(VisualTreeHelper.GetChild(Vizual, i), Visual)
            If Dite Is Nothing Then Continue For
            If Dite.GetType.Name = "RowVisual" Then
                If Akce Is Nothing Then Return Dite
                Akce.Invoke(Dite)
            Else
                Dim Nalez = NajdiRadek(Dite, Akce)
                If Nalez IsNot Nothing Then Return Nalez
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function RadekVizualu(ByVal Vizual As Visual) As Object
        ' A visual type without a Row property, public or not, gives Nothing.
        Dim Vlastnost = Vizual.GetType.GetProperty("Row", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public)
        Return If(Vlastnost Is Nothing, Nothing, Vlastnost.GetValue(Vizual, Nothing))
    End Function

    Public Overrides ReadOnly Property IsPageCountValid As Boolean
        Get
            Return mPaginator.IsPageCountValid
        End Get
    End Property

    Public Overrides ReadOnly Property PageCount As Integer
        Get
            If Not mPaginator.IsPageCountValid Then mPaginator.ComputePageCount()
            If PageRange.PageFrom <= 0 Then Return mPaginator.PageCount
            ' PageFrom 3 with PageTo 5 gives 3 pages over 10 underlying pages and 2 over 4, while
            ' PageFrom 12 over 10 pages gives 0.
            Return Math.Max(0, Math.Min(PageRange.PageTo, mPaginator.PageCount) - PageRange.PageFrom + 1)
        End Get
    End Property

    Public Overrides Property PageSize As Size
        Get
            Return mDefinice.PageSize
        End Get
        Set(value As Size)
            mDefinice.PageSize = value
            ' A document's paginator gets the reduced content size, while a wrapped paginator gets
            ' the full page size.
            If mDokument IsNot Nothing Then NastavVelikostObsahu() Else mPaginator.PageSize = value
        End Set
    End Property

    Public Overrides ReadOnly Property Source As IDocumentPaginatorSource
        Get
            Return mPaginator.Source
        End Get
    End Property
End Class
