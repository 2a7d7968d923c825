' Turns the on-screen DataGrid of an SQL aggregation overview into a printable WPF flow-document
' Table, and maps a grid column to the binding that feeds it. TabulkaZAgregaci reads the grid
' columns for header text and widths and scales them to VelikostTisknutelneOblasti. It builds a
' header of several merged rows from the RA columns of mHodnotyAgregace, then one body row per row
' of mVysledekPrehledu. The header rows for row aggregations are collected in a list first and
' attached after the top header row. This keeps their merged cells under the spans opened above
' them. Header and highlight colours come from mTiskBarvaHlavicky and mTiskBarvaZvyraznenehoRadku.
Imports cz.solrovan.common
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Media
Imports System.Collections.ObjectModel

Partial Public Class clsPrehledVysledek
    Inherits clsViewModelBase

    ''' <summary>
    ''' Vrací tabulku
    ''' </summary>
    Private Function TabulkaZAgregaci() As Windows.Documents.Table
        ' The header layout below depends on the RA columns and the row with RA1GR=0 that only
        ' aggregation results have, so any other overview type stops here.
        If mPrehled.TypPrehledu <> clsPrehled.TypyPrehledu.AgregaceSQL Then Throw New Exception("Funkce dokumentZAgregaci lze použít pouze pro agregace!")

        ' Maps each table column to its target width; it is filled in the header loop, shrunk if
        ' the sum exceeds the page, and only then applied to Tabulka.Columns.
        Dim Dolu As New Generic.Dictionary(Of Windows.Documents.TableColumn, Double) 'Každý sloupec bude dostávat postupně součty

        'Definice posledního sloupce, který má celkovou šířku (kontroly), podívejte do tisku dat
        Dim Grid = TryCast(Control, DataGrid)
        Dim CelkovaSirkaObsahu As Double = 0
        ' Page width divided by grid width including padding; below 1 when the grid is wider than
        ' the printable area.
        Dim Pomer As Double = 0 'Poměr - kolikrát se přizpůsobí šířka tabulky
        ' Padding added once per column, both to the grid total and to every scaled width, so the
        ' scaled widths do not add up exactly to the page width.
        Dim Razitko As Integer = 10
        Dim NejsirsiPosledniPozice As Double = 0
        Dim NejsirsiPosledniSloupec = New KeyValuePair(Of Windows.Documents.TableColumn, Nullable(Of Double)) 'Pro výpočty

        ' Only a DataGrid control can be printed, because headers and widths are read from its
        ' columns.
        If Grid Is Nothing Then Throw New ArgumentException("Tisk není podporován")
        For Each sloupec As DataGridColumn In Grid.Columns
            CelkovaSirkaObsahu += sloupec.ActualWidth + Razitko 'Na každém otevřeném radku počítat s velikostí
        Next
        ' Example: two grid columns of 190 give 2*(190+10)=400; with a printable width of 200,
        ' Pomer is 0.5.
        Pomer = VelikostTisknutelneOblasti.Width / CelkovaSirkaObsahu

        Dim Tabulka As New Windows.Documents.Table 'Nová tabulka, která se bude vkládat

        ' Paired with EndInit both at the end and on the error path below.
        Tabulka.BeginInit() 'Provádím hromadné automatické aktualizace
        Tabulka.CellSpacing = 0 'Nastavuji, aby výplně buněk navzájem splývaly

        'Záhlaví tabulky
        Dim ZahlaviTabulky As New Windows.Documents.TableRowGroup
        ' Top header row; it holds the column-aggregation titles and the caption of the whole
        ' aggregated block.
        Dim RadekZahlavi As New Windows.Documents.TableRow
        Tabulka.RowGroups.Add(ZahlaviTabulky)

        'Spočítám kolik máme sloupců obsahujících agregace
        Dim PocetSloupcuSAgregaci As Byte = 0
        Dim ExistujeMnohoDatovychPoli As Boolean = mPrehled.DatovaPole.Count > 1
        ' The number of aggregation rows with RA1GR=0 is the number of column groups, and each
        ' group takes KolikSloupcuNaJednuAgregaciPlatne table columns.
        If Not mHodnotyAgregace Is Nothing Then PocetSloupcuSAgregaci = mHodnotyAgregace.Select("RA1GR=0").Count

        'Kolik máme sloupců obsahující členy sloupcových agregací
        Dim PocetMerenychSloupcu As Byte = mPrehled.SloupcoveAgregace.Count

        Dim Citac As Integer = 0 'Pomocná proměnná
        Dim ZahlaviTabulkyKeVlozeni As New Generic.List(Of Windows.Documents.TableRow)
        ' One extra header row per row-aggregation level, filled later from mHodnotyAgregace.
        For I = 1 To Prehled.RadkoveAgregace.Count
            ZahlaviTabulkyKeVlozeni.Add(New Windows.Documents.TableRow)
        Next

        Dim PrvniAgregaceZahlaviKeDSToNepatriPridejNazev As Boolean = True
        ' Each aggregation group spans as many columns as there are data fields.
        Dim KolikSloupcuNaJednuAgregaciPlatne As Integer = mPrehled.DatovaPole.Count
        Dim DelkaPrvniAgregace As Integer = 0
        'Záhlaví sloupců
        Do While Citac < Grid.Columns.Count
            Dim PomocnySloupec As DataGridColumn = Grid.Columns(Citac)
            Dim TabulkoweSloupce As New Windows.Documents.TableColumn

            ' Plain columns get a cell reaching down through every header row so that they sit
            ' beside the stacked aggregation headers.
            If Citac < PocetMerenychSloupcu Then
                'Překryté buňky (radek až se začnou dělit buňky)
                'Nemusí to být jen jedna buňka, ale i více, které se slučují
                Dim Titulek As New Windows.Documents.TableCell(New Windows.Documents.Paragraph(New Windows.Documents.Run(PomocnySloupec.Header)))
                ' Only the leftmost cell draws a left border; every other cell relies on its
                ' neighbour's right border, because CellSpacing is 0.
                If RadekZahlavi.Cells.Count = 0 Then
                    Titulek.BorderThickness = New Thickness(1) '  Obtahy buňky
                Else
                    Titulek.BorderThickness = New Thickness(0, 1, 1, 1)
                End If
                Titulek.BorderBrush = Brushes.Black
                Titulek.TextAlignment = TextAlignment.Center
                ' Example: 2 row-aggregation levels and more than one data field give a RowSpan of
                ' 1+2+1=4.
                Titulek.RowSpan = 1 + ZahlaviTabulkyKeVlozeni.Count + If(ExistujeMnohoDatovychPoli, 1, 0)  'Sloučení řádek řádkových agregací tolik řádků, kolik obsahuje záhlaví tabulky, sám + kolik je sloupců. Plus jeden, protože jsme v součtu.

                Titulek.Background = mTiskBarvaHlavicky
                RadekZahlavi.Cells.Add(Titulek)
            ElseIf Citac < PocetMerenychSloupcu + (PocetSloupcuSAgregaci * KolikSloupcuNaJednuAgregaciPlatne) Then
                'Řádkové sloupce - se slučují

                'Toto aby mi to přičítalo jen poprvé při agregaci (první cyklus)
                If PrvniAgregaceZahlaviKeDSToNepatriPridejNazev = True Then
                    ' Remembers where the aggregated block starts; the Mod test in the last branch
                    ' counts from here.
                    DelkaPrvniAgregace = Citac

                    PrvniAgregaceZahlaviKeDSToNepatriPridejNazev = False
                    Dim Titulek As New Windows.Documents.TableCell(New Windows.Documents.Paragraph(New Windows.Documents.Run(Prehled.RadkoveAgregace(0).Nazev)))
                    If RadekZahlavi.Cells.Count = 0 Then
                        Titulek.BorderThickness = New Thickness(1)
                    Else
                        Titulek.BorderThickness = New Thickness(0, 1, 1, 1)
                    End If
                    Titulek.BorderBrush = Brushes.Black
                    Titulek.TextAlignment = TextAlignment.Center
                    ' One caption spans the whole aggregated block, for example 3 groups * 2
                    ' fields = 6 columns; later columns of the block add no cell to the top row.
                    Titulek.ColumnSpan = mHodnotyAgregace.Select("RA1GR=0").Count * KolikSloupcuNaJednuAgregaciPlatne

                    Titulek.Background = mTiskBarvaHlavicky
                    RadekZahlavi.Cells.Add(Titulek)
                End If

            ElseIf PocetSloupcuSAgregaci = 0 Then
                'Bez agregace
                'V této části se nestane nikdy, že existují buňky, které by se sloučily
                'Sloupec sám pro sebe
                Dim Titulek As New Windows.Documents.TableCell(New Windows.Documents.Paragraph(New Windows.Documents.Run(PomocnySloupec.Header)))
                ' Without aggregation groups, every remaining column gets its own header cell.
                Titulek.BorderThickness = New Thickness(0, 1, 1, 1)
                Titulek.BorderBrush = Brushes.Black
                Titulek.TextAlignment = TextAlignment.Center

                Titulek.Background = mTiskBarvaHlavicky
                RadekZahlavi.Cells.Add(Titulek)
            ElseIf (Citac - DelkaPrvniAgregace) Mod KolikSloupcuNaJednuAgregaciPlatne = 0 Then
                Dim Titulek As New Windows.Documents.TableCell(New Windows.Documents.Paragraph(New Windows.Documents.Run(PomocnySloupec.Header)))
                Titulek.BorderThickness = New Thickness(0, 1, 1, 1)
                Titulek.BorderBrush = Brushes.Black
                Titulek.TextAlignment = TextAlignment.Center
                Titulek.RowSpan = 2
                Titulek.ColumnSpan = KolikSloupcuNaJednuAgregaciPlatne

                Titulek.Background = mTiskBarvaHlavicky
                RadekZahlavi.Cells.Add(Titulek)
            End If

            'Seznam všech buněk
            Dolu.Add(TabulkoweSloupce, PomocnySloupec.ActualWidth * Pomer + Razitko)
            'Výpočet šířky, najde nejširší položku, která je nejvíce napravou
            If NejsirsiPosledniSloupec.Value Is Nothing OrElse (NejsirsiPosledniSloupec.Value < Dolu(TabulkoweSloupce)) Then NejsirsiPosledniSloupec = New KeyValuePair(Of Windows.Documents.TableColumn, Nullable(Of Double))(TabulkoweSloupce, Dolu(TabulkoweSloupce)) 'Když je poslední prázdný, pak pošle mi novou hodnotu
            ' Running total of scaled widths, compared with the page width after the loop.
            NejsirsiPosledniPozice += (PomocnySloupec.ActualWidth * Pomer + Razitko) 'Na každém otevřeném radku počítat s velikostí

            ' Columns are added in grid order, so Tabulka.Columns and the keys of Dolu refer to
            ' the same objects.
            Tabulka.Columns.Add(TabulkoweSloupce)
            Citac += 1
        Loop
        Dim RadkoveAgregaceZahlavi As New Generic.List(Of String)
        ' Sort keys RA1GR,RA1,RA2GR,RA2,... so that rows sharing a value at a level are adjacent
        ' and can be merged.
        For iRadAgr As Integer = 1 To Prehled.RadkoveAgregace.Count
            RadkoveAgregaceZahlavi.Add("RA" & iRadAgr & "GR")
            RadkoveAgregaceZahlavi.Add("RA" & iRadAgr)
        Next
        '2. / Vložení jednotlivých sloupců s příslušnými součty / 

        'Radky zahlavi (pod zaglavim datasetu, jinak to nejde)
        Dim Prazdny As DataRow = Nothing

        If Not mHodnotyAgregace Is Nothing Then
            ' Each sorted row adds KolikSloupcuNaJednuAgregaciPlatne columns to every level row.
            ' Example with rows (A,x),(A,y),(B,y): A and x are created, then A widens and y is
            ' added, then new B and new y are added.
            For Each Radkamr As DataRow In mHodnotyAgregace.Select("RA1GR=0", Join(RadkoveAgregaceZahlavi.ToArray, ","))
                Dim ExistujeRadek As Boolean = False
                'Je přidán nový sloupec, nebo div

                For i As Integer = 1 To ZahlaviTabulkyKeVlozeni.Count
                    ' A level is merged only while every level above it also matched the previous
                    ' row; once one level differs, ExistujeRadek forces new cells at all deeper
                    ' levels.
                    If Not ExistujeRadek AndAlso Not Prazdny Is Nothing AndAlso NN(Radkamr("RA" & i)) = NN(Prazdny("RA" & i)) Then
                        'Přidám na poslední buňku sloupce tento počet, protože je vše stejné
                        Dim PosledniBunka As Windows.Documents.TableCell = ZahlaviTabulkyKeVlozeni(i - 1).Cells.Last
                        PosledniBunka.ColumnSpan += KolikSloupcuNaJednuAgregaciPlatne
                    Else
                        ExistujeRadek = True
                        Dim Titulek As New Windows.Documents.TableCell(New Windows.Documents.Paragraph(New Windows.Documents.Run(NN(Radkamr("RA" & i)))))
                        ' A left border is needed only when this cell starts its row and the top
                        ' header row is also empty.
                        If ZahlaviTabulkyKeVlozeni(i - 1).Cells.Count = 0 AndAlso RadekZahlavi.Cells.Count = 0 Then
                            Titulek.BorderThickness = New Thickness(1, 0, 1, 1)
                        Else
                            Titulek.BorderThickness = New Thickness(0, 0, 1, 1)
                        End If
                        Titulek.BorderBrush = Brushes.Black
                        Titulek.TextAlignment = TextAlignment.Center
                        Titulek.Background = mTiskBarvaHlavicky
                        Titulek.ColumnSpan = KolikSloupcuNaJednuAgregaciPlatne
                        ZahlaviTabulkyKeVlozeni(i - 1).Cells.Add(Titulek)
                    End If
                Next
                ' The previous row is kept for the equality test of the next iteration.
                Prazdny = Radkamr
            Next
        End If

        ' Adds a row with each data field's name under every cell of the deepest aggregation
        ' header, only when there is more than one field.
        If ExistujeMnohoDatovychPoli AndAlso ZahlaviTabulkyKeVlozeni.Count > 0 Then
            Dim Radek As New Windows.Documents.TableRow
            For I = 1 To ZahlaviTabulkyKeVlozeni.Last.Cells.Count()
                For Each DatovePole As DatovePole In mPrehled.DatovaPole
                    Dim Bunka As New Windows.Documents.TableCell(New Windows.Documents.Paragraph(New Windows.Documents.Run(DatovePole.Nazev)))
                    Bunka.BorderThickness = New Thickness(0, 0, 1, 1)
                    Bunka.BorderBrush = Brushes.Black
                    Bunka.TextAlignment = TextAlignment.Center
                    Bunka.Background = mTiskBarvaHlavicky
                    Radek.Cells.Add(Bunka)
                Next
            Next
            ZahlaviTabulkyKeVlozeni.Add(Radek)
        End If

        'Pokud se nevleze, pak se zmenší proporce
        If NejsirsiPosledniPozice > VelikostTisknutelneOblasti.Width Then
            ' Continuing the example: the widths become 190*0.5+10=105 each, 210 in total, so
            ' PomerZmeny=200/210 brings each to 100.
            Dim PomerZmeny As Double = VelikostTisknutelneOblasti.Width / NejsirsiPosledniPozice
            ' Iterates over a copy of the keys, so the loop body can write into the dictionary.
            For Each KlicSloupce In New ObservableCollection(Of Windows.Documents.TableColumn)(Dolu.Keys)
                Dolu(KlicSloupce) = Dolu(KlicSloupce) * PomerZmeny
            Next
        End If
        For Each SloupecTabulky In Tabulka.Columns
            ' Widths are fixed pixel lengths, not star sizes, so the table does not reflow to the
            ' page by itself.
            SloupecTabulky.Width = New Windows.GridLength(Dolu(SloupecTabulky))
        Next

        'Přidání
        ZahlaviTabulky.Rows.Add(RadekZahlavi)
        ' The top row must come first; the level rows follow in order, and the data field row
        ' comes last.
        For Each Radek As Windows.Documents.TableRow In ZahlaviTabulkyKeVlozeni
            ZahlaviTabulky.Rows.Add(Radek)
        Next

        'Radky s datami s body 2 není co řešit - to už proběhlo v DeserializovatVysledek, kde vše sumarizovalo
        Dim RadkyPrehledu As New Windows.Documents.TableRowGroup
        Tabulka.RowGroups.Add(RadkyPrehledu)

        Dim InVysledekPrehledu As DataTable = TryCast(mVysledekPrehledu, DataTable)
        ' EndInit is called before the throw so that the BeginInit above is not left open.
        If InVysledekPrehledu Is Nothing Then
            Tabulka.EndInit()
            Throw New Exception("Nelze přetypovat na DataTable.")
        End If
        For Each Radek As DataRow In InVysledekPrehledu.Rows
            ' The header row variable is reused for body rows, because the header rows were
            ' already added to ZahlaviTabulky.
            RadekZahlavi = New Windows.Documents.TableRow
            RadkyPrehledu.Rows.Add(RadekZahlavi)
            'Radky Hlavniho prehledu
            RadekZahlavi.Cells.Capacity = CInt(Tabulka.Columns.Count / 2) 'Víc prostoru ušetříme tím, že tam půjde jiný typ a půjde to vytvořit hromadně, ne po jedné. Přímo by to nepomohlo v nastaveném zarovnání

            Dim ZvyraznenyRadek As Boolean = False

            Dim CisSloupce As Integer = 0
            ' The leading columns whose names start with SL are printed first, and the walk stops
            ' at the first column without that prefix.
            Do While InVysledekPrehledu.Columns(CisSloupce).ColumnName.StartsWith("SL")
                If InVysledekPrehledu.Columns(CisSloupce).ColumnName.StartsWith("SL") AndAlso Not InVysledekPrehledu.Columns(CisSloupce).ColumnName.Contains("GR") Then
                    Dim VysledekMrizkaAgregace = ""
                    If Not IsDBNull(Radek.Item(CisSloupce)) Then VysledekMrizkaAgregace = Radek.Item(CisSloupce)
                    Dim Bunka = New Windows.Documents.TableCell(New Windows.Documents.Paragraph(New Windows.Documents.Run(VysledekMrizkaAgregace)))
                    ' The column just before each SL value column is read as its highlight flag.
                    ' Once set, the flag stays on for every later cell in this row.
                    If (Not IsDBNull(Radek.Item(CisSloupce - 1)) AndAlso CInt(Radek.Item(CisSloupce - 1)) > 0) Then ZvyraznenyRadek = True
                    If RadekZahlavi.Cells.Count = 0 Then
                        Bunka.BorderThickness = New Thickness(1, 0, 1, 1)  'Změna podbarvení, obtahy buňky a obrys
                    Else
                        Bunka.BorderThickness = New Thickness(0, 0, 1, 1)  'Změna podbarvení, obtahy buňky a obrys
                    End If
                    Bunka.BorderBrush = Brushes.Black

                    If ZvyraznenyRadek Then Bunka.Background = mTiskBarvaZvyraznenehoRadku  'Podbarvení buňky

                    RadekZahlavi.Cells.Add(Bunka)
                End If
                CisSloupce += 1
            Loop
            'Radky, které přikládáme k spodku záhlaví
            If Not mHodnotyAgregace Is Nothing Then
                ' Body cells repeat the header order: per aggregation row, one cell for each data
                ' field. Unlike the header, this Select applies no RA1GR filter.
                For Each RadekMrizka In mHodnotyAgregace.Select("", Join(RadkoveAgregaceZahlavi.ToArray, ","))
                    Dim VysledekMrizkaAgregace = ""
                    For Citac = 1 To Prehled.DatovaPole.Count
                        Dim PomocnePole As DatovePole = Prehled.DatovaPole(Citac - 1)
                        VysledekMrizkaAgregace = ""
                        ' The result column is named by the aggregation row's NAZEV plus _DA and
                        ' the field's 1-based position.
                        If Not IsDBNull(Radek.Item(RadekMrizka("NAZEV") & "_DA" & Citac)) Then
                            'Ovlivnení zarovnání formátem
                            Dim Format As String = PomocnePole.Format

                            ' An empty format prints the raw value; any other format is applied
                            ' through String.Format.
                            Select Case Format
                                Case Is = "" 'Skupinová vlastnost je pro všechna datová pole
                                    VysledekMrizkaAgregace = Radek.Item(RadekMrizka("NAZEV") & "_DA" & Citac)
                                Case Else
                                    VysledekMrizkaAgregace = String.Format(Format, Radek.Item(RadekMrizka("NAZEV") & "_DA" & Citac))
                            End Select
                        End If
                        Dim Bunka = New Windows.Documents.TableCell(New Windows.Documents.Paragraph(New Windows.Documents.Run(VysledekMrizkaAgregace)))
                        ' Align values other than Left, Center and Right leave the cell's default
                        ' alignment.
                        Select Case PomocnePole.Align
                            Case HorizontalAlignment.Left : Bunka.TextAlignment = TextAlignment.Left
                            Case HorizontalAlignment.Center : Bunka.TextAlignment = TextAlignment.Center
                            Case HorizontalAlignment.Right : Bunka.TextAlignment = TextAlignment.Right
                        End Select
                        If RadekZahlavi.Cells.Count = 0 Then
                            Bunka.BorderThickness = New Thickness(1, 0, 1, 1)  'Změna podbarvení, obtahy buňky a obrys
                        Else
                            Bunka.BorderThickness = New Thickness(0, 0, 1, 1)  'Změna podbarvení, obtahy buňky a obrys
                        End If
                        Bunka.BorderBrush = Brushes.Black
                        RadekZahlavi.Cells.Add(Bunka)
                        ' A positive first value in the aggregation row turns on highlighting. It
                        ' is checked before the background is set, so this cell and every later
                        ' cell in the row are shaded.
                        If (Not IsDBNull(RadekMrizka.ItemArray(0))) AndAlso CInt(RadekMrizka.ItemArray(0)) > 0 Then ZvyraznenyRadek = True
                        If ZvyraznenyRadek Then Bunka.Background = mTiskBarvaZvyraznenehoRadku  'Podbarvení buňky
                    Next

                Next
            Else
                'Jednoduchá tabulka
                Dim DA As Integer = 1
                ' Without aggregation values the body reads the columns DA1, DA2, ... in the order
                ' of the data fields.
                For Each PomocnePole As DatovePole In mPrehled.DatovaPole
                    Dim VysledekMrizkaAgregace = ""
                    If Not IsDBNull(Radek.Item("DA" & DA)) Then
                        ' A format that is Nothing or empty falls back to ToString.
                        If PomocnePole.Format Is Nothing OrElse PomocnePole.Format = "" Then
                            VysledekMrizkaAgregace = Radek.Item("DA" & DA).ToString
                        Else
                            VysledekMrizkaAgregace = String.Format(PomocnePole.Format, Radek.Item("DA" & DA))
                        End If
                    End If
                    Dim Bunka = New Windows.Documents.TableCell(New Windows.Documents.Paragraph(New Windows.Documents.Run(VysledekMrizkaAgregace)))
                    If RadekZahlavi.Cells.Count = 0 Then
                        Bunka.BorderThickness = New Thickness(1, 0, 1, 1)  'Změna podbarvení, obtahy buňky a obrys
                    Else
                        Bunka.BorderThickness = New Thickness(0, 0, 1, 1)  'Změna podbarvení, obtahy buňky a obrys
                    End If
                    Bunka.BorderBrush = Brushes.Black
                    Select Case PomocnePole.Align
                        Case HorizontalAlignment.Left : Bunka.TextAlignment = TextAlignment.Left
                        Case HorizontalAlignment.Center : Bunka.TextAlignment = TextAlignment.Center
                        Case HorizontalAlignment.Right : Bunka.TextAlignment = TextAlignment.Right
                    End Select

                    RadekZahlavi.Cells.Add(Bunka)

                    If ZvyraznenyRadek Then Bunka.Background = mTiskBarvaZvyraznenehoRadku  'Podbarvení buňky
                    DA += 1
                Next
            End If
        Next

        ' Commits all the changes batched since BeginInit.
        Tabulka.EndInit() 'Provádím stahování celkových aktualizací
        Return Tabulka
    End Function
#Region "Zarovnání šířky sloupců"

    ''' <summary>
    ''' Returns the binding that feeds a grid column. Text and check box columns give Binding, combo
    ''' box columns give SelectedItemBinding, and template and other columns give Nothing.
    ''' </summary>
    Private Function DejBinding(ByVal Column As DataGridColumn) As System.Windows.Data.Binding
        ' The name test keeps out a column type called DataGridButtonColumn even when it passes
        ' the type checks, for example by deriving from DataGridTextColumn.
        If Column.GetType.Name <> "DataGridButtonColumn" AndAlso _
            (TypeOf Column Is DataGridTextColumn OrElse _
            TypeOf Column Is DataGridCheckBoxColumn) Then
            Dim Kol = DirectCast(Column, DataGridBoundColumn)
            Return Kol.Binding
        ElseIf TypeOf Column Is DataGridComboBoxColumn Then
            Dim Kol = DirectCast(Column, DataGridComboBoxColumn)
            Return Kol.SelectedItemBinding
        ElseIf TypeOf Column Is DataGridTemplateColumn Then
            ' A template column has no single binding to return.
            Return Nothing
        End If
        Return Nothing
    End Function

#End Region

End Class
