' Builds a printable order attachment as a WPF FlowDocument and shows it in a print preview.
' Tiskni in the abstract base resets the per-print state (new document, order and date range). It
' then adds a centred title taken from Nazev and a block of order details, and calls the
' subclass's TiskniTelo to append the body. Finally it paginates the result to A4 with a footer on
' every page and hands it to the preview. The concrete subclass fills the body with a three-column
' table of counts per product type, read from a DataTable.
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Documents

''' <summary>
''' definice scenaru, ktere typy tisku budou objednavany
''' </summary>
''' <remarks></remarks>
Public Class clsPoctyOdberuDleTypuProduktu
    Inherits clsPrilohyObjednavekBase

    ''' <summary>
    ''' Title that DejBlokSNadpisem prints centred in bold at the top of the attachment, taken from
    ''' the GRS resource lookup.
    ''' </summary>
    Public Overrides ReadOnly Property Nazev As String
        Get
            Return GRS(2211)
        End Get


    End Property

    ''' <summary>
    ''' Tiskni assigns this value to the paginator's RepeatTableHeaders, which asks for the bold
    ''' header row from VytvorVzorTabulky on each page.
    ''' </summary>
    Public Overrides ReadOnly Property OpakovatHlavickuTabulky As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub TiskniTelo(ByVal DatumOd As Date, ByVal DatumDo As Date, ByVal Objednavka As clsObjednavka, ByRef mDokument As System.Windows.Documents.FlowDocument)
        ' The loop below reads the columns Zdroj, Popis and Pocet by name, so the query result
        ' must contain them.
        Dim mData As DataTable = StravovaniDB.DejPrehledPoctuOdberuDleTypuProduktu(DatumOd, DatumDo, Objednavka)
        Dim mTable As Table = VytvorVzorTabulky()
        ' The total row count lets the loop recognise the last record. With zero rows the loop
        ' does not run and the table keeps only its header row.
        Dim mPocetRadek As Integer = mData.Rows.Count

        Dim mAktualniZaznam As Integer = 0

        For Each mRow In mData.Rows
            Dim mTablerow As New TableRow()
            mAktualniZaznam += 1
            Dim mBunka As TableCell

            ' Every record except the last gets only a bottom line (Thickness 0,0,0,1). The last
            ' one also gets a top line (0,1,0,1). Example: with 3 rows, records 1 and 2 take this
            ' branch, and record 3 takes Else because mAktualniZaznam equals mPocetRadek.
            If mAktualniZaznam < mPocetRadek Then
                'zaznam neni posledni, dava akorat tecky , tzn horni documnet
                mBunka = New TableCell(New Paragraph(New Run(mRow.Item("Zdroj"))))
                mBunka.TextAlignment = TextAlignment.Left
                mBunka.BorderBrush = Brushes.Black
                mBunka.BorderThickness = New Thickness(0, 0, 0, 1)
                mTablerow.Cells.Add(mBunka)

                mBunka = New TableCell(New Paragraph(New Run(mRow.Item("Popis"))))
                mBunka.TextAlignment = TextAlignment.Left
                mBunka.BorderBrush = Brushes.Black
                mBunka.BorderThickness = New Thickness(0, 0, 0, 1)
                mTablerow.Cells.Add(mBunka)

                mBunka = New TableCell(New Paragraph(New Run(mRow.Item("Pocet"))))
                mBunka.TextAlignment = TextAlignment.Center
                mBunka.BorderBrush = Brushes.Black
                mBunka.BorderThickness = New Thickness(0, 0, 0, 1)
                mTablerow.Cells.Add(mBunka)
            Else
                'tady poslednim zaznamem bude data a pod nim akorat cara
                mBunka = New TableCell(New Paragraph(New Run(mRow.Item("Zdroj"))))
                mBunka.TextAlignment = TextAlignment.Left
                mBunka.BorderBrush = Brushes.Black
                mBunka.BorderThickness = New Thickness(0, 1, 0, 1)
                mTablerow.Cells.Add(mBunka)

                mBunka = New TableCell(New Paragraph(New Run(mRow.Item("Popis"))))
                mBunka.TextAlignment = TextAlignment.Left
                mBunka.BorderBrush = Brushes.Black
                mBunka.BorderThickness = New Thickness(0, 1, 0, 1)
                mTablerow.Cells.Add(mBunka)

                mBunka = New TableCell(New Paragraph(New Run(mRow.Item("Pocet"))))
                mBunka.TextAlignment = TextAlignment.Center
                mBunka.BorderBrush = Brushes.Black
                mBunka.BorderThickness = New Thickness(0, 1, 0, 1)
                mTablerow.Cells.Add(mBunka)

            End If

            ' Data rows go into the same row group as the header, so the header stays at row 0 and
            ' records follow in DataTable order.
            mTable.RowGroups(0).Rows.Add(mTablerow)
        Next
        ' The table is appended after the title and order details because Tiskni adds those blocks
        ' before it calls TiskniTelo.
        mDokument.Blocks.Add(mTable)
    End Sub

    Public Overrides ReadOnly Property Zkratka As String
        Get
            ' Fixed short code identifying this attachment type.
            Return "SODTP"
        End Get
    End Property
    ''' <summary>
    ''' Returns a table that holds only the header row. The Star widths split the available width
    ''' 1:2:1, so the middle column gets half.
    ''' </summary>
    Private Function VytvorVzorTabulky() As Table

        Dim mTable As New Table
        mTable.CellSpacing = 0
        mTable.Columns.Add(New TableColumn With {.Width = New GridLength(1, GridUnitType.Star)}) 'druh produktu
        mTable.Columns.Add(New TableColumn With {.Width = New GridLength(2, GridUnitType.Star)}) 'doc polozky
        mTable.Columns.Add(New TableColumn With {.Width = New GridLength(1, GridUnitType.Star)}) 'pocet

        mTable.RowGroups.Add(New TableRowGroup)

        mTable.RowGroups(0).Rows.Add(New TableRow)

        Dim mBunka As TableCell
        mBunka = New TableCell(New Paragraph(New Run(GRS(778)))) 'Druh produktu
        mBunka.FontWeight = FontWeights.Bold
        mBunka.TextAlignment = TextAlignment.Left
        mBunka.BorderBrush = Brushes.Black
        ' The bottom border of 3 makes the line under the header heavier than the 1-unit lines
        ' under the data rows.
        mBunka.BorderThickness = New Thickness(0, 0, 0, 3)
        mTable.RowGroups(0).Rows(0).Cells.Add(mBunka)

        mBunka = New TableCell(New Paragraph(New Run(GRS(516)))) 'zdroj
        mBunka.FontWeight = FontWeights.Bold
        mBunka.TextAlignment = TextAlignment.Left
        mBunka.BorderBrush = Brushes.Black
        mBunka.BorderThickness = New Thickness(0, 0, 0, 3)
        mTable.RowGroups(0).Rows(0).Cells.Add(mBunka)

        mBunka = New TableCell(New Paragraph(New Run(GRS(531)))) 'pocet
        mBunka.FontWeight = FontWeights.Bold
        mBunka.TextAlignment = TextAlignment.Center
        mBunka.BorderBrush = Brushes.Black
        mBunka.BorderThickness = New Thickness(0, 0, 0, 3)
        mTable.RowGroups(0).Rows(0).Cells.Add(mBunka)

        Return mTable

    End Function

End Class

''' <summary>
'''  definice scenaru, ktere typy tisku budou objednavany
''' </summary>
''' <remarks></remarks>
Public MustInherit Class clsPrilohyObjednavekBase
    Inherits clsPropertyChangedBase

    ''' <summary>
    ''' Each Tiskni call replaces this document, so an instance holds only the content of its latest
    ''' print.
    ''' </summary>
    Private mDokument As FlowDocument

    Private mObjednavka As clsObjednavka

    Private mDatumOd As Date
    Private mDatumDo As Date

    Public MustOverride ReadOnly Property Zkratka As String

    Public MustOverride ReadOnly Property Nazev As String

    Public MustOverride ReadOnly Property OpakovatHlavickuTabulky As Boolean

    ''' <summary>
    ''' tisk tela prilohy
    ''' </summary>
    ''' <remarks></remarks>
    Public MustOverride Sub TiskniTelo(ByVal DatumOd As Date, ByVal DatumDo As Date, ByVal Objednavka As clsObjednavka, ByRef Dokument As FlowDocument)

    ''' <summary>
    ''' Passed to the paginator as the Header delegate. Its empty body leaves the 20-unit header
    ''' band blank.
    ''' </summary>
    Protected Friend Sub tiskHlavicky(context As System.Windows.Media.DrawingContext, bounds As Rect, CisloStranky As Integer)
        'nevyuziva se
    End Sub

    ''' <summary>
    ''' Footer delegate for each page. It draws the terminal name at the left, the page number in
    ''' the centre and today's date at the right, all on the top edge of the band. It prints
    ''' CisloStranky + 1, so index 0 appears as page 1.
    ''' </summary>
    Protected Friend Sub tiskPaticky(context As System.Windows.Media.DrawingContext, bounds As Rect, CisloStranky As Integer)
        Dim text As New FormattedText(GRS(3755, ": ") & CisloStranky + 1,
                    System.Globalization.CultureInfo.CurrentCulture,
                    FlowDirection.LeftToRight,
                    New Typeface("Times New Roman"),
                    12,
                    Brushes.Black)
        ' Centres the text as (width - text width) / 2 + left. Example: Left 50, Width 700 and
        ' text width 100 give x = 350.
        context.DrawText(text, New Point((bounds.Width - text.Width) / 2 + bounds.Left, bounds.Top))

        context.DrawText(New FormattedText(GRS(72, ": ") & clsJadroISKAM.GetJadro.Terminal.Nazev,
                    System.Globalization.CultureInfo.CurrentCulture,
                    FlowDirection.LeftToRight,
                    New Typeface("Times New Roman"),
                    12,
                    Brushes.Black), New Point(bounds.Left, bounds.Top))

        text = New FormattedText(GRS(165, ": ") & Date.Now.ToShortDateString,
                   System.Globalization.CultureInfo.CurrentCulture,
                   FlowDirection.LeftToRight,
                   New Typeface("Times New Roman"),
                   12,
                   Brushes.Black)

        ' Right-aligns the date by subtracting its measured width from the right edge.
        context.DrawText(text, New Point(bounds.Right - text.Width, bounds.Top))

    End Sub

    ''' <summary>
    ''' tisk prilohy
    ''' </summary>
    ''' <param name="DatumOD"></param>
    ''' <param name="DatumDo"></param>
    ''' <param name="Objednavka"></param>
    ''' <remarks></remarks>
    Public Sub Tiskni(ByVal DatumOD As Date, ByVal DatumDo As Date, ByVal Objednavka As clsObjednavka)

        ' A fresh document on each call keeps repeated prints from piling up blocks. The order and
        ' dates must be stored before the helper methods below, which read them.
        mDokument = New FlowDocument
        mDokument.FontSize = 13
        mObjednavka = Objednavka
        mDatumOd = DatumOD
        mDatumDo = DatumDo

        ' The calls run in a fixed order, which is also the order of the blocks in the document:
        ' title, order details, then the subclass body.
        DejBlokSNadpisem()

        dejInfoOObjednavke()

        TiskniTelo(DatumOD, DatumDo, Objednavka, mDokument)

        ' paginace dokumentu jako samostatne komponenty a ne jako soucast komplexniho tisku

        Dim mZdrojovyDokument As FlowDocument = DokumentProTisk()
        ' Pagination settings: A4 page size from clsZpracovaniDokumentu, 20-unit header and footer
        ' bands, and the header mode set for every page.
        Dim mDefinice As New cz.solrovan.common.GarmeNixPaginator.definition
        mDefinice.PageSize = New Size(clsZpracovaniDokumentu.VelikostA4.Width, clsZpracovaniDokumentu.VelikostA4.Height)
        mDefinice.RepeatTableHeaders = OpakovatHlavickuTabulky ' zaruci jen jeden radek nechani nezlomeny, pak je na poslednim radku
        mDefinice.Header = AddressOf tiskHlavicky
        mDefinice.HeaderHeight = 20
        mDefinice.FooterHeight = 20
        mDefinice.Footer = AddressOf tiskPaticky
        mDefinice.TypZahlavi = cz.solrovan.common.GarmeNixPaginator.definition.TypZahlaviEnum.ZahlaviVKazdeStrance
        Dim mPaginator As New cz.solrovan.common.GarmeNixPaginator(mZdrojovyDokument, mDefinice)
        Dim mMS As New System.IO.MemoryStream

        Dim mFXdoc As FixedDocument

        ' DokumentProTisk returns the same mDokument that the paginator was built on, so both
        ' arguments refer to one document.
        mFXdoc = clsZpracovaniDokumentu.Nahled(DokumentProTisk, mPaginator, mMS)
        ' Shows the finished FixedDocument in the print preview, with a title from GRS(4301).
        clsJadroISKAM.GetJadro.NahledPredTiskem(mFXdoc, GRS(4301))


    End Sub

    Private Function DokumentProTisk() As FlowDocument
        Return mDokument
    End Function

    Protected Friend Sub DejBlokSNadpisem()

        mDokument.Blocks.Add(New Paragraph(New Run(Nazev)) With {.TextAlignment = TextAlignment.Center, .FontSize = 20, .FontWeight = FontWeights.Bold})
    End Sub



    Protected Friend Sub dejInfoOObjednavke()

        ' Relies on mObjednavka set by Tiskni; member access on Nothing would throw. The empty
        ' paragraph adds a blank spacer between the orderer and the description.
        mDokument.Blocks.Add(New Paragraph(New Run(mObjednavka.Objednatel)))
        mDokument.Blocks.Add(New Paragraph(New Run("")))
        mDokument.Blocks.Add(New Paragraph(New Run(mObjednavka.Popis)))
        ' The date-range line formats both dates with the current culture's short date format,
        ' between the GRS labels.
        mDokument.Blocks.Add(New Paragraph(New Run(GRS(3351) & " " & mDatumOd.ToShortDateString & " " & GRS(115) & " " & mDatumDo.ToShortDateString)))


    End Sub



End Class
