' Prints per-card totals of the CastkaHotove and CastkaFaktura amounts over a date range for an
' order into a WPF FlowDocument, one card per section. TiskniTelo reads rows from StravovaniDB and
' walks them in order, grouping consecutive rows by IDKarty. At each change of card it closes the
' previous card's table with a subtotal row, wraps that table in a Section and starts a fresh
' table from VytvorVzorTabluky. Two running sums are kept per card and reset at each card change.
Imports System.Windows.Documents
Imports cz.solrovan.common

Public Class clsSouctyOdberuNaKartachPoDnech
    Inherits clsPrilohyObjednavekBase

    Public Sub New()
        MyBase.New()
        mFirstPage = True
    End Sub

    Public Overrides ReadOnly Property Zkratka As String
        Get
            Return "SONKPD"
        End Get
    End Property

    Public Overrides ReadOnly Property Nazev As String
        Get
            Return Roos.GRS(2152)
        End Get
    End Property

    Private mFirstPage As Boolean
    ''' <summary>
    ''' Returns False; each table built by VytvorVzorTabluky already carries its own card and column
    ''' heading rows.
    ''' </summary>
    Public Overrides ReadOnly Property OpakovatHlavickuTabulky As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Rows must arrive with all rows of one card adjacent, because a card split into two runs
    ''' yields two sections with separate subtotals. Example: cards A, A, B give A's two rows and
    ''' subtotal in a section without a page break, then B's row and subtotal in a section with
    ''' BreakPageBefore.
    ''' </summary>
    Public Overrides Sub TiskniTelo(ByVal DatumOd As Date, ByVal DatumDo As Date, ByVal Objednavka As cz.solrovan.sys.clsObjednavka, ByRef mDokument As System.Windows.Documents.FlowDocument)
        ''Nactu data do DataTable
        Dim DTPrilohy As DataTable = StravovaniDB.DejSouctyOdberuNaKartachPoDnes(DatumOd, DatumDo, Objednavka)
        ' Running per-card sums of cash and invoiced amounts, printed in each card's subtotal row
        ' and zeroed after it.
        Dim souhrnareRealJidlo, souhrnareFaktJidlo As Decimal
        souhrnareRealJidlo = 0
        souhrnareFaktJidlo = 0
        Me.mFirstPage = True

        ' Stays Nothing until the first row is read; it both detects a card change and tells
        ' whether a previous card's table is open and must be closed.
        Dim IdKartyPredchozi As Integer? = Nothing
        Dim mSection As New Section() With {.BreakPageBefore = False}
        Dim mTable As New Table()
        For Each row As Object In DTPrilohy.Rows
            ' Columns are read by name through implicit conversions, so a missing column or a
            ' DBNull in any of these fields throws and aborts the whole body.
            Dim IdKarty As Integer = row("IDKarty")
            Dim CisloKarty As String = row("Cislokarty")
            Dim Jmeno As String = row("Jmeno")
            Dim Provoz As String = row("Provoz")
            Dim Terminal As String = row("Terminal")
            Dim Duzp As Date = row("DUZP")
            Dim CastkaRealJidlo_ As Decimal = row("CastkaHotove")
            Dim CastkaFaktJidlo_ As Decimal = row("CastkaFaktura")
            Dim Vydejna As String = row("Login")

            ' True on the first row and whenever IDKarty differs from the previous row's card.
            If (Not IdKartyPredchozi.HasValue OrElse IdKartyPredchozi <> IdKarty) Then
                If (IdKartyPredchozi.HasValue) Then 'Vypisu souhrn/subtotal za kartu
                    Dim row2 As New TableRow()
                    row2.Cells.Add(New TableCell(New Paragraph()))
                    ' Six cells without spans fill the six columns: blank, label, cash sum, blank,
                    ' label, invoiced sum; the sums get two decimals and a Kč suffix.
                    row2.Cells.Add(New TableCell(New Paragraph(New Run(Roos.GRS(987) & ":"))) With {.TextAlignment = System.Windows.TextAlignment.Right})
                    row2.Cells.Add(New TableCell(New Paragraph(New Run(souhrnareRealJidlo.ToString("0.00 Kč")))) With {.TextAlignment = System.Windows.TextAlignment.Right})
                    row2.Cells.Add(New TableCell(New Paragraph()))
                    row2.Cells.Add(New TableCell(New Paragraph(New Run(Roos.GRS(2146) & ":"))) With {.TextAlignment = System.Windows.TextAlignment.Right})
                    row2.Cells.Add(New TableCell(New Paragraph(New Run(souhrnareFaktJidlo.ToString("0.00 Kč")))) With {.TextAlignment = System.Windows.TextAlignment.Right})

                    ' RowGroups(1) is the body group made by VytvorVzorTabluky; group 0 holds the
                    ' card heading.
                    mTable.RowGroups(1).Rows.Add(row2)

                    Dim row3 As New TableRow()
                    ' Empty 6-point spacer row spanning all six columns.
                    row3.Cells.Add(New TableCell(New Paragraph(New Run(""))) With {.ColumnSpan = 6, .FontSize = 6})
                    mTable.RowGroups(1).Rows.Add(row3)

                    ' Without this reset the next card's subtotal would include the previous
                    ' cards' amounts.
                    souhrnareFaktJidlo = 0
                    souhrnareRealJidlo = 0
                End If

                ' Closes the previous card's table into its section and appends it; every later
                ' section is created with BreakPageBefore, so each further card starts a new page.
                If (IdKartyPredchozi.HasValue) Then
                    mSection.Blocks.Add(mTable)
                    'Konec strnky
                    Me.mFirstPage = False
                    mDokument.Blocks.Add(mSection)

                    mSection = New Section() With {.BreakPageBefore = True}
                End If

                IdKartyPredchozi = IdKarty
                mTable = VytvorVzorTabluky(CisloKarty, Jmeno)
            End If


            ''Vypisna radek
            Dim row1 As New TableRow() With {.FontSize = 12}
            row1.Cells.Add(New TableCell(New Paragraph(New Run(Provoz))))
            row1.Cells.Add(New TableCell(New Paragraph(New Run(Terminal))))
            ' The Date becomes text through VB's implicit Date-to-String conversion, so its format
            ' follows the current culture.
            row1.Cells.Add(New TableCell(New Paragraph(New Run(Duzp))))
            ' Data rows show two decimals with no currency suffix; only the subtotal rows append
            ' Kč.
            row1.Cells.Add(New TableCell(New Paragraph(New Run(CastkaRealJidlo_.ToString("0.00")))) With {.TextAlignment = System.Windows.TextAlignment.Right})
            row1.Cells.Add(New TableCell(New Paragraph(New Run(CastkaFaktJidlo_.ToString("0.00")))) With {.TextAlignment = System.Windows.TextAlignment.Right})
            row1.Cells.Add(New TableCell(New Paragraph(New Run(Vydejna))) With {.TextAlignment = System.Windows.TextAlignment.Center})

            mTable.RowGroups(1).Rows.Add(row1)

            ' Added after the row is printed, so the subtotal written at the next card change
            ' covers exactly this card's rows.
            souhrnareRealJidlo += CastkaRealJidlo_
            souhrnareFaktJidlo += CastkaFaktJidlo_
        Next

        ' With no rows at all, nothing is added to the document. A last card whose cash and
        ' invoiced totals are both zero is still added with its subtotal.
        If (Not IdKartyPredchozi.HasValue) Then Exit Sub
        'Vypisu souhrn za jednotlive stravnky         
        Dim row4 As New TableRow()
        ' Same subtotal layout as inside the loop, written once for the last card, which the loop
        ' never closes.
        row4.Cells.Add(New TableCell(New Paragraph()))
        row4.Cells.Add(New TableCell(New Paragraph(New Run(Roos.GRS(987) & ":"))) With {.TextAlignment = System.Windows.TextAlignment.Right})
        row4.Cells.Add(New TableCell(New Paragraph(New Run(souhrnareRealJidlo.ToString("0.00 Kč")))) With {.TextAlignment = System.Windows.TextAlignment.Right})
        row4.Cells.Add(New TableCell(New Paragraph()))
        row4.Cells.Add(New TableCell(New Paragraph(New Run(Roos.GRS(2146) & ":"))) With {.TextAlignment = System.Windows.TextAlignment.Right})
        row4.Cells.Add(New TableCell(New Paragraph(New Run(souhrnareFaktJidlo.ToString("0.00 Kč")))) With {.TextAlignment = System.Windows.TextAlignment.Right})

        mTable.RowGroups(1).Rows.Add(row4)

        Dim row5 As New TableRow()
        row5.Cells.Add(New TableCell(New Paragraph(New Run(""))) With {.ColumnSpan = 6, .FontSize = 6})
        mTable.RowGroups(1).Rows.Add(row5)

        souhrnareFaktJidlo = 0
        souhrnareRealJidlo = 0


        ' Appends the last card's section; it breaks the page before it unless this card was the
        ' only one.
        mSection.Blocks.Add(mTable)
        mDokument.Blocks.Add(mSection)
    End Sub

    ''' <summary>
    ''' Builds an empty card table: group 0 holds the card number and name plus a spacer, group 1
    ''' starts with the gray column-heading row and then receives the data rows.
    ''' </summary>
    Private Function VytvorVzorTabluky(ByVal CisloKarty As String, ByVal Jmeno As String) As Table
        Dim Table1 As New Table
        Table1.BorderBrush = System.Windows.Media.Brushes.Black
        Table1.BorderThickness = New System.Windows.Thickness(0, 2, 0, 0)
        ' Star widths 2:2:1:1:1:1 out of 8 give the first two columns 25% each and the other four
        ' 12.5% each.
        Table1.Columns.Add(New System.Windows.Documents.TableColumn With {.Width = New System.Windows.GridLength(2, System.Windows.GridUnitType.Star)})
        Table1.Columns.Add(New System.Windows.Documents.TableColumn With {.Width = New System.Windows.GridLength(2, System.Windows.GridUnitType.Star)})
        Table1.Columns.Add(New System.Windows.Documents.TableColumn With {.Width = New System.Windows.GridLength(1, System.Windows.GridUnitType.Star)})
        Table1.Columns.Add(New System.Windows.Documents.TableColumn With {.Width = New System.Windows.GridLength(1, System.Windows.GridUnitType.Star)})
        Table1.Columns.Add(New System.Windows.Documents.TableColumn With {.Width = New System.Windows.GridLength(1, System.Windows.GridUnitType.Star)})
        Table1.Columns.Add(New System.Windows.Documents.TableColumn With {.Width = New System.Windows.GridLength(1, System.Windows.GridUnitType.Star)})
        Table1.RowGroups.Add(New System.Windows.Documents.TableRowGroup())
        Table1.RowGroups(0).Rows.Add(New System.Windows.Documents.TableRow())
        ' Heading row spans 1 + 2 + 3 = 6 columns: a fixed label, the bold card number and the
        ' name in parentheses.
        Table1.RowGroups(0).Rows(0).Cells.Add(New System.Windows.Documents.TableCell(New System.Windows.Documents.Paragraph(New System.Windows.Documents.Run("Číslo karty:"))))
        Table1.RowGroups(0).Rows(0).Cells.Add(New System.Windows.Documents.TableCell(New System.Windows.Documents.Paragraph(New System.Windows.Documents.Run(CisloKarty))) With {.FontWeight = System.Windows.FontWeights.Bold, .TextAlignment = System.Windows.TextAlignment.Left, .ColumnSpan = 2})
        Table1.RowGroups(0).Rows(0).Cells.Add(New System.Windows.Documents.TableCell(New System.Windows.Documents.Paragraph(New System.Windows.Documents.Run("(" & Jmeno & ")"))) With {.TextAlignment = System.Windows.TextAlignment.Left, .ColumnSpan = 3})
        Table1.RowGroups(0).Rows.Add(New System.Windows.Documents.TableRow())
        Table1.RowGroups(0).Rows(1).Cells.Add(New System.Windows.Documents.TableCell(New System.Windows.Documents.Paragraph(New System.Windows.Documents.Run(""))) With {.ColumnSpan = 6, .FontSize = 6})
        Table1.RowGroups.Add(New System.Windows.Documents.TableRowGroup())
        ' Six heading cells, one per column, match the six cells of each data row added by
        ' TiskniTelo.
        Table1.RowGroups(1).Rows.Add(New System.Windows.Documents.TableRow() With {.Background = System.Windows.Media.Brushes.LightGray})
        Table1.RowGroups(1).Rows(0).Cells.Add(New System.Windows.Documents.TableCell(New System.Windows.Documents.Paragraph(New System.Windows.Documents.Run(Roos.GRS(23)))))
        Table1.RowGroups(1).Rows(0).Cells.Add(New System.Windows.Documents.TableCell(New System.Windows.Documents.Paragraph(New System.Windows.Documents.Run(Roos.GRS(72)))))
        Table1.RowGroups(1).Rows(0).Cells.Add(New System.Windows.Documents.TableCell(New System.Windows.Documents.Paragraph(New System.Windows.Documents.Run(Roos.GRS(165)))) With {.TextAlignment = System.Windows.TextAlignment.Center})
        Table1.RowGroups(1).Rows(0).Cells.Add(New System.Windows.Documents.TableCell(New System.Windows.Documents.Paragraph(New System.Windows.Documents.Run(Roos.GRS(793)))) With {.TextAlignment = System.Windows.TextAlignment.Center})
        Table1.RowGroups(1).Rows(0).Cells.Add(New System.Windows.Documents.TableCell(New System.Windows.Documents.Paragraph(New System.Windows.Documents.Run(Roos.GRS(795)))) With {.TextAlignment = System.Windows.TextAlignment.Center})
        Table1.RowGroups(1).Rows(0).Cells.Add(New System.Windows.Documents.TableCell(New System.Windows.Documents.Paragraph(New System.Windows.Documents.Run(Roos.GRS(853)))) With {.TextAlignment = System.Windows.TextAlignment.Center})
        Return Table1
    End Function
End Class
