' Builds a WPF flow-document Table that reproduces the overview's DataGrid for printing: a header
' row, one row per result record, and an optional totals row. Only bound text, check-box and
' combo-box columns are printed. A dictionary keyed by binding path is filled in column order, so
' its entry n holds the converter, string format, alignment and source flag for table column n.
' Each cell's text is measured in the print font and passed to ZpracujSirkuSloupce, and the widths
' kept in mSirkySloupcu drive the final sizing: auto columns are fixed, the widest column shrinks
' if the table is too wide, and tracked columns are scaled to the printable width.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Data
Imports cz.solrovan.common

Partial Public Class clsPrehledVysledek
    Inherits clsViewModelBase

#Region "Properties ve vztahu k podkladům pro grafy"
    ''' <summary>
    ''' Rebuilt on every read. mSirkySloupcu is cleared and refilled, so widths from a previous read
    ''' are discarded. Aggregation overviews are handed to TabulkaZAgregaci before any grid work.
    ''' </summary>
    Public ReadOnly Property TabulkaProTisk() As Documents.Table
        Get
            If mPrehled.TypPrehledu = clsPrehled.TypyPrehledu.AgregaceSQL Then _
                Return TabulkaZAgregaci()

            Dim GridPrehledu As DataGrid
            Dim TabulkaVysledku As DataTable
            Dim SkupinaRad As TableRowGroup
            Dim RadaTabulky As TableRow
            Dim CelkovaSirkaTabulky As Double = 0

            GridPrehledu = TryCast(Control, DataGrid)
            ' Only a DataGrid can be turned into a table; any other Control makes the property
            ' throw ArgumentException.
            If GridPrehledu Is Nothing Then Throw New ArgumentException("Tisk není podporován")

            ' For overviews not backed by a DataTable, an empty result (no result object, or no
            ' first item) returns an empty Table rather than failing further down.
            If Not (Prehled.TypPrehledu = clsPrehled.TypyPrehledu.SQLTabulka OrElse
                VysledekPrehleduTabulka IsNot Nothing) Then
                ' mVysledekPrehledu is used late-bound. ItemAt is tried first, and if the object
                ' has no such member, MissingMemberException falls back to the Item indexer. The
                ' same pattern is used below to reach the source DataTable.
                Try
                    If mVysledekPrehledu Is Nothing OrElse mVysledekPrehledu.ItemAt(0) Is Nothing Then
                        Return New Table
                    End If
                Catch ex As MissingMemberException
                    If mVysledekPrehledu Is Nothing OrElse mVysledekPrehledu.Item(0) Is Nothing Then
                        Return New Table
                    End If
                End Try
            End If

            ' The FlowDocument is used only for its font family, style, weight, stretch and size,
            ' so measured text widths match the font size that VelikostPisma gives the printout.
            Dim FD As FlowDocument = clsZpracovaniDokumentu.DejFlowDocument(VelikostPisma)

            'Výchozí šířka tisku

            mSirkySloupcu.Clear()

            ' vytvoření Zdroje dat pro tisk

            Dim docTABLE As New Table
            ' BeginInit and EndInit bracket the whole build, so the table is initialised once with
            ' all columns, rows and widths in place.
            docTABLE.BeginInit()

            ''metoda 2. pomocí vytvoření Zdroje dat pro tisk  {metoda 2.}
            docTABLE.CellSpacing = 0
            ' The first row group holds only the header row; data rows and the totals row go into
            ' a second group.
            SkupinaRad = New TableRowGroup
            'První řádek s nadpisky - zakládá se tabulka, lze jej přeskočit - pak by tvořil thead...
            RadaTabulky = New Documents.TableRow
            SkupinaRad.Rows.Add(RadaTabulky)

            docTABLE.RowGroups.Add(SkupinaRad)
            ' The capacity comes from Columns.Count, which is still 0 here. Entries are added in
            ' column order and read back by position with ElementAt(n), which relies on the
            ' dictionary enumerating in insertion order (nothing is ever removed). Two printed
            ' grid columns bound to the same path would make Add throw.
            Dim dict As Dictionary(Of String, VlastnostiSloupce) = New Dictionary(Of String, VlastnostiSloupce)(docTABLE.Columns.Count)
            ' The columns of TabulkaVysledku decide below which binding paths can be read straight
            ' from a row by name.
            If Prehled.TypPrehledu = clsPrehled.TypyPrehledu.SQLTabulka OrElse
                VysledekPrehleduTabulka IsNot Nothing Then
                TabulkaVysledku = VysledekPrehleduTabulka
            Else
                Try
                    ' For row-object results, the DataTable is reached through the first item's
                    ' underlying DataRow.
                    TabulkaVysledku = mVysledekPrehledu.ItemAt(0).GetRow.Table
                Catch ex As MissingMemberException
                    TabulkaVysledku = mVysledekPrehledu.Item(0).GetRow.Table
                End Try
            End If
            For Each X As DataGridColumn In GridPrehledu.Columns
                Dim SloupecTabulky As New TableColumn
                Dim Vazba As String = Nothing
                Dim EventualniConverter As IValueConverter = Nothing
                Dim EventualniStringFormat As String = ""

                ' Button columns are excluded by type name. Text and check-box columns are bound
                ' columns whose Binding supplies the path, converter and StringFormat; combo
                ' columns supply them through SelectedItemBinding. Template columns leave Vazba as
                ' Nothing and are not printed.
                If X.GetType.Name <> "DataGridButtonColumn" AndAlso
                    (TypeOf X Is DataGridTextColumn OrElse TypeOf X Is DataGridCheckBoxColumn) Then
                    Dim OdpovidajiciXJakoTextColumn As DataGridBoundColumn = CType(X, DataGridBoundColumn)
                    Vazba = CType(OdpovidajiciXJakoTextColumn.Binding, Binding).Path.Path
                    EventualniConverter = CType(OdpovidajiciXJakoTextColumn.Binding, Binding).Converter
                    EventualniStringFormat = CType(OdpovidajiciXJakoTextColumn.Binding, Binding).StringFormat
                ElseIf TypeOf X Is DataGridComboBoxColumn Then
                    Dim OdpovidajiciXJakoComboColumn As DataGridComboBoxColumn = CType(X, DataGridComboBoxColumn)
                    Vazba = CType(OdpovidajiciXJakoComboColumn.SelectedItemBinding, Binding).Path.Path
                    EventualniConverter = CType(OdpovidajiciXJakoComboColumn.SelectedItemBinding, Binding).Converter
                    EventualniStringFormat = CType(OdpovidajiciXJakoComboColumn.SelectedItemBinding, Binding).StringFormat
                ElseIf TypeOf X Is DataGridTemplateColumn Then
                End If

                ' Only a column with a binding path gets a table column, a dictionary entry and a
                ' header cell, which keeps all three aligned by index.
                If Vazba IsNot Nothing Then
                    docTABLE.Columns.Add(SloupecTabulky)

                    ' Alignment comes from the grid column's type name. Check-box columns are
                    ' centred, and anything unrecognised stays left-aligned.
                    Dim TextAlignmentBunky As TextAlignment = TextAlignment.Left
                    If X.GetType.Name = "DataGridTextRightColumn" Then
                        TextAlignmentBunky = TextAlignment.Right
                    ElseIf X.GetType.Name = "DataGridTextCenterColumn" Then
                        TextAlignmentBunky = TextAlignment.Center
                    ElseIf TypeOf X Is DataGridCheckBoxColumn Then
                        TextAlignmentBunky = TextAlignment.Center
                    End If

                    ' PrimoZTabulky is true when the result table has a column named by the path,
                    ' except for "Zmenil". That column is always read through the path lookup in
                    ' the row-object branch and prints empty in the DataTable branch.
                    dict.Add(Vazba, New VlastnostiSloupce _
                        With {.PrimoZTabulky = (TabulkaVysledku.Columns.Contains(Vazba) AndAlso
                        Vazba <> "Zmenil"),
                        .Converter = EventualniConverter, .StringFormat = EventualniStringFormat,
                        .TextAlignment = TextAlignmentBunky})

                    Dim Text As New Documents.Run(CStr(X.Header))
                    Text.BaselineAlignment = BaselineAlignment.Center
                    Dim NovaBunka As Documents.TableCell = New TableCell(New Paragraph(Text))
                    ' The first header cell gets a full border. Later cells omit the left edge
                    ' because the neighbour's right edge already draws it, so no line is doubled.
                    If RadaTabulky.Cells.Count = 0 Then
                        NovaBunka.BorderThickness = New Thickness(1)
                    Else
                        NovaBunka.BorderThickness = New Thickness(0, 1, 1, 1)
                    End If
                    NovaBunka.Background = Me.mTiskBarvaHlavicky
                    NovaBunka.BorderBrush = Media.Brushes.Black

                    RadaTabulky.Cells.Add(NovaBunka)
                    ' The header's width counts the text plus both paddings and both borders. For
                    ' example, 60 of text, 2+2 padding and 0+1 border report 65 for the column.
                    ZpracujSirkuSloupce(SloupecTabulky, MeasureTextSize(CStr(X.Header), FD.FontFamily, FD.FontStyle, FD.FontWeight, FD.FontStretch, FD.FontSize).Width +
                        NovaBunka.Padding.Left + NovaBunka.Padding.Right +
                        NovaBunka.BorderThickness.Left + NovaBunka.BorderThickness.Right)
                    ' A column whose grid width converts to auto gets its measured width at the
                    ' end; the others keep this width until they are scaled to the page.
                    SloupecTabulky.Width = DataGridLength2GridLength(X.Width)
                End If
            Next

            ' A fresh row group collects the data rows and, later, the totals row.
            SkupinaRad = New TableRowGroup

            ' With a DataTable result, rows come from its DefaultView, so the view's sort and
            ' filter decide which rows print and in what order.
            If VysledekPrehleduTabulka IsNot Nothing Then
                SkupinaRad.Rows.Capacity = VysledekPrehleduTabulka.Rows.Count
                For Each RadaZdroje As DataRowView In VysledekPrehleduTabulka.DefaultView
                    Dim RadaDat As DataRow = RadaZdroje.Row
                    RadaTabulky = New Documents.TableRow()
                    SkupinaRad.Rows.Add(RadaTabulky)
                    Dim HodnotaBunky As String
                    RadaTabulky.Cells.Capacity = docTABLE.Columns.Count
                    For n As Integer = 0 To docTABLE.Columns.Count - 1
                        HodnotaBunky = ""
                        Dim Vlastnosti As VlastnostiSloupce = Nothing
                        ' In this branch, columns that can't be read straight from the DataRow
                        ' stay empty.
                        Vlastnosti = dict.ElementAt(n).Value
                        If Vlastnosti.PrimoZTabulky Then
                            Vlastnosti = dict.ElementAt(n).Value
                            If Vlastnosti.Converter Is Nothing Then
                                ' DBNull becomes "" through IsNull before formatting with the
                                ' column's StringFormat. A converter instead receives the raw
                                ' value, DBNull included, with no parameter and no culture.
                                HodnotaBunky = clsGlobalTools.StringDoPrehledu(clsGlobalTools.IsNull(RadaDat.Item(dict.ElementAt(n).Key), ""), dict.ElementAt(n).Value.StringFormat)
                            Else
                                Dim Konvertor As IValueConverter = dict.ElementAt(n).Value.Converter
                                HodnotaBunky = CStr(Konvertor.Convert(RadaDat.Item(dict.ElementAt(n).Key), GetType(String), Nothing, Nothing))
                            End If
                        End If

                        Dim OdstavecBunky As New Windows.Documents.Paragraph(New Documents.Run(HodnotaBunky))
                        OdstavecBunky.TextAlignment = dict.ElementAt(n).Value.TextAlignment
                        Dim BunkaX As New Documents.TableCell(OdstavecBunky)
                        RadaTabulky.Cells.Add(BunkaX)

                        ' Data cells have no top border because the row above draws that edge; the
                        ' first cell also adds the left edge.
                        If RadaTabulky.Cells.Count = 1 Then
                            BunkaX.BorderThickness = New Thickness(1, 0, 1, 1)
                        Else
                            BunkaX.BorderThickness = New Thickness(0, 0, 1, 1)
                        End If
                        BunkaX.BorderBrush = Media.Brushes.Black
                        ' Data widths are reported for the column just like the header width, so
                        ' every cell's text feeds the column's entry in mSirkySloupcu.
                        ZpracujSirkuSloupce(docTABLE.Columns.Item(n), MeasureTextSize(HodnotaBunky, FD.FontFamily, FD.FontStyle, FD.FontWeight, FD.FontStretch, FD.FontSize).Width +
                            BunkaX.Padding.Left + BunkaX.Padding.Right +
                            BunkaX.BorderThickness.Left + BunkaX.BorderThickness.Right)
                    Next
                Next
            ElseIf mVysledekPrehledu IsNot Nothing Then
                ' Otherwise rows are the grid's Items, printed in the grid's current order. Each
                ' item must be a DataRowBasedObject, or the For Each cast fails.
                SkupinaRad.Rows.Capacity = GridPrehledu.Items.Count
                For Each RadaZdroje As DataRowBasedObject In GridPrehledu.Items
                    RadaTabulky = New Documents.TableRow()
                    RadaTabulky.Cells.Capacity = docTABLE.Columns.Count
                    Dim Hodnota As Object
                    Dim HodnotaBunky As String
                    For n As Integer = 0 To docTABLE.Columns.Count - 1
                        HodnotaBunky = ""
                        Dim Konvertor As IValueConverter
                        Dim Vlastnosti As VlastnostiSloupce = dict.ElementAt(n).Value
                        ' Direct columns index the row object by name. Other columns resolve the
                        ' path through DejHodnotuZCesty, and any exception there leaves the cell
                        ' empty.
                        If dict.ElementAt(n).Value.PrimoZTabulky Then
                            Hodnota = RadaZdroje(dict.ElementAt(n).Key)

                            If Vlastnosti.Converter Is Nothing Then
                                HodnotaBunky = clsGlobalTools.StringDoPrehledu(Hodnota, dict.ElementAt(n).Value.StringFormat)
                            Else
                                Konvertor = Vlastnosti.Converter
                                HodnotaBunky = CStr(Konvertor.Convert(Hodnota, GetType(String), Nothing, Nothing))
                            End If
                        Else
                            HodnotaBunky = ""
                            Try
                                Hodnota = clsVerejnePropertky.DejHodnotuZCesty(RadaZdroje, dict.ElementAt(n).Key)
                                If Vlastnosti.Converter Is Nothing Then
                                    HodnotaBunky = clsGlobalTools.StringDoPrehledu(Hodnota, dict.ElementAt(n).Value.StringFormat)
                                Else
                                    Konvertor = Vlastnosti.Converter
                                    HodnotaBunky = CStr(Konvertor.Convert(Hodnota, GetType(String), Nothing, Nothing))
                                End If
                            Catch
                                Hodnota = 0.0D
                            End Try
                        End If
                        Dim OdstavecBunky As New Windows.Documents.Paragraph(New Documents.Run(HodnotaBunky))
                        OdstavecBunky.TextAlignment = Vlastnosti.TextAlignment
                        Dim BunkaX As New Documents.TableCell(OdstavecBunky)
                        RadaTabulky.Cells.Add(BunkaX)

                        If RadaTabulky.Cells.Count = 1 Then
                            BunkaX.BorderThickness = New Thickness(1, 0, 1, 1)
                        Else
                            BunkaX.BorderThickness = New Thickness(0, 0, 1, 1)
                        End If
                        BunkaX.BorderBrush = Media.Brushes.Black
                        ZpracujSirkuSloupce(docTABLE.Columns.Item(n), MeasureTextSize(HodnotaBunky, FD.FontFamily, FD.FontStyle, FD.FontWeight, FD.FontStretch, FD.FontSize).Width +
                            BunkaX.Padding.Left + BunkaX.Padding.Right +
                            BunkaX.BorderThickness.Left + BunkaX.BorderThickness.Right)
                    Next
                    ' The row is added only after all of its cells are built.
                    SkupinaRad.Rows.Add(RadaTabulky)
                Next
            End If
            ' If neither result source exists, the group is still added but is empty, so only the
            ' header and any totals print.
            docTABLE.RowGroups.Add(SkupinaRad)

            ' The totals row uses the same cell borders and width reporting as the data rows, with
            ' the header background.
            If SouctySloupcu IsNot Nothing Then
                RadaTabulky = New Documents.TableRow()
                RadaTabulky.Cells.Capacity = docTABLE.Columns.Count
                For n As Integer = 0 To docTABLE.Columns.Count - 1
                    Dim Klic As String = dict.ElementAt(n).Key
                    Dim Vlastnosti As VlastnostiSloupce = dict.ElementAt(n).Value
                    ' Totals are matched to a column by binding path through CoBindovat. A column
                    ' with no setting, a hidden total or a null sum prints nothing, except the
                    ' first column, which then shows the text from Roos.GRS(536).
                    Dim NastaveniSouctu As NastaveniSouctuSloupce = SouctySloupcu.Find(Function(X As NastaveniSouctuSloupce) (X.CoBindovat = Klic))

                    Dim Soucet As Object
                    If NastaveniSouctu Is Nothing Then
                        Soucet = Nothing
                    Else
                        Soucet = NastaveniSouctu.Soucet
                    End If
                    Dim TextSouctu As String
                    If NastaveniSouctu Is Nothing OrElse Not NastaveniSouctu.ZobrazitSoucet OrElse Soucet Is Nothing Then
                        If n = 0 Then
                            TextSouctu = Roos.GRS(536)
                        Else
                            TextSouctu = ""
                        End If
                    Else
                        ' A visible total is formatted like the column's data, through its
                        ' converter or its StringFormat.
                        If Vlastnosti.Converter IsNot Nothing Then
                            TextSouctu = CStr(Vlastnosti.Converter.Convert(Soucet, GetType(String), Nothing, Nothing))
                        Else
                            TextSouctu = clsGlobalTools.StringDoPrehledu(Soucet, Vlastnosti.StringFormat)
                        End If
                    End If
                    Dim OdstavecBunky As New Windows.Documents.Paragraph(New Documents.Run(TextSouctu))
                    OdstavecBunky.TextAlignment = Vlastnosti.TextAlignment
                    Dim BunkaX As New Documents.TableCell(OdstavecBunky)
                    RadaTabulky.Cells.Add(BunkaX)

                    If RadaTabulky.Cells.Count = 1 Then
                        BunkaX.BorderThickness = New Thickness(1, 0, 1, 1)
                    Else
                        BunkaX.BorderThickness = New Thickness(0, 0, 1, 1)
                    End If
                    BunkaX.BorderBrush = Media.Brushes.Black
                    BunkaX.Background = Me.mTiskBarvaHlavicky
                    ZpracujSirkuSloupce(docTABLE.Columns.Item(n), MeasureTextSize(TextSouctu, FD.FontFamily, FD.FontStyle, FD.FontWeight, FD.FontStretch, FD.FontSize).Width +
                        BunkaX.Padding.Left + BunkaX.Padding.Right +
                        BunkaX.BorderThickness.Left + BunkaX.BorderThickness.Right)
                Next
                ' This row goes into the group that is already in the table, so it lands after the
                ' data rows.
                SkupinaRad.Rows.Add(RadaTabulky)
            End If

            ''metoda 2 end
            '----------------------------------------------------------------------------------------------------------------
            ' Roztahování sloupců
            For Each SloupecKriticky As Documents.TableColumn In mSirkySloupcu.Keys
                ' Columns still auto take their recorded width plus a margin of 10; a recorded 85
                ' becomes 95.
                If SloupecKriticky.Width.IsAuto = True Then
                    SloupecKriticky.Width = New GridLength(mSirkySloupcu(SloupecKriticky) + 10)
                End If
            Next

            ' Finds the widest column and the total width in a single pass. On equal widths the
            ' earlier index wins because the comparison is strict.
            Dim IndexNejsirsihoSloupce As Integer = 0
            For n As Integer = 0 To docTABLE.Columns.Count - 1
                If docTABLE.Columns(IndexNejsirsihoSloupce).Width.Value < docTABLE.Columns(n).Width.Value Then
                    IndexNejsirsihoSloupce = n
                End If
                CelkovaSirkaTabulky += docTABLE.Columns(n).Width.Value
            Next
            ' If the table is too wide, only the widest column shrinks, by the whole excess. For
            ' widths 100, 300 and 150 (total 550) on a 500-wide area, 300 becomes 250. The floor
            ' of 10 means a large excess can leave the table wider than the area.
            If CelkovaSirkaTabulky > VelikostTisknutelneOblasti.Width Then
                Dim NovaSirka As Double
                NovaSirka = docTABLE.Columns(IndexNejsirsihoSloupce).Width.Value - (CelkovaSirkaTabulky - VelikostTisknutelneOblasti.Width)
                If NovaSirka < 10 Then NovaSirka = 10
                docTABLE.Columns(IndexNejsirsihoSloupce).Width = New GridLength(NovaSirka)
            End If

            Dim SirkaAutoSloupcu As Double
            Dim MohuRoztahnoutCelkem As Double

            'Roztahování sloupců s nastavenou šířkou na plochu stránky
            SirkaAutoSloupcu = mSirkySloupcu.Keys.Where(Function(X) X.Width.IsAuto = True).Sum(Function(key) key.Width.Value)
            ' Auto columns tracked in mSirkySloupcu were all given pixel widths above, so their
            ' sum comes to zero and the free space equals the whole printable width.
            Dim MohuRoztahnout As Double = VelikostTisknutelneOblasti.Width - SirkaAutoSloupcu
            MohuRoztahnoutCelkem = mSirkySloupcu.Keys.Where(Function(X) X.Width.IsAuto = False).Sum(Function(key) key.Width.Value)
            ' With no free space left, widths are kept as they are.
            If MohuRoztahnout <= 0.0R Then
                '   pokud se nemá roztahovat, nic neděláme
            Else
                ' Each tracked non-auto column is scaled by its share of their total so that
                ' together they fill the free space, which can widen or narrow them. Widths 100
                ' and 300 on a 600-wide area become 150 and 450. Truncate drops fractions, so the
                ' sum can fall slightly short of the area.
                For Each Sloupec As Documents.TableColumn In mSirkySloupcu.Keys.Where(
               Function(X) X.Width.IsAuto = False)
                    Sloupec.Width = New GridLength(Math.Truncate(Sloupec.Width.Value _
                            / MohuRoztahnoutCelkem * MohuRoztahnout))
                Next
            End If

            ' Widths are final here; EndInit completes the batched initialisation before the table
            ' is returned.
            docTABLE.EndInit()
            Return docTABLE
        End Get
    End Property
#End Region

End Class
