Imports Microsoft.Office.Interop
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Data
Imports System.Data.DataView
Imports cz.solrovan.common
Imports System.Runtime.InteropServices

''' <summary>
''' Slouží k exportu dotazu do Excelu.
''' </summary>
Public Class clsExportDoExcelu
    Private mExcelApp As Excel.Application
    Private mExcelWorkBooks As Excel.Workbooks
    Private mExcelWorkBook As Excel.Workbook
    Private mExcelSheets As Excel.Sheets
    Private mExcelSheet As Excel.Worksheet
    Private mExcelRange As Excel.Range
    Private mExcelFont As Excel.Font
    Private mMissingValue As Object = Type.Missing
    Private mDataKExportu As DataGrid
    Private mPocetZpracovavanychRadku As Integer = 0
    Private mJmenaBindovanychProperties As New Dictionary(Of Integer, String)

    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    Sub New(ByVal Data As DataGrid)
        ' The row count is taken once, here. VlozData sizes its array from it, not from the grid
        ' at export time.
        mDataKExportu = Data

        If mDataKExportu IsNot Nothing Then mPocetZpracovavanychRadku = mDataKExportu.Items.Count

    End Sub

    ''' <summary>
    ''' Vrací data, která budou exportována- schválně je předáváno v interfacu. Pokud byste exportovali jakákoliv jiná data, je třeba vytvořit data grid a ten předávat.
    ''' </summary>
    ReadOnly Property DataKExportu() As DataGrid
        Get
            Return mDataKExportu
        End Get
    End Property

    ''' <summary>
    ''' Pokud je tato hodnota zadána, je do prvího řádku excelu vložen název dokumentu. Ctí omezení enterface kvůli správnému označení vytvářeného souboru.
    ''' </summary>
    Public Property Nazev As String


    ''' <summary>
    ''' Metoda, která volá jednotlivé kroky při vývoji.
    ''' </summary>
    Sub Generuj()
        Try

            ' Excel is started only when the grid has rows. VlozData reads Items(0), so an empty
            ' grid must never reach it.
            If mDataKExportu IsNot Nothing AndAlso mDataKExportu.HasItems Then
                Mouse.SetCursor(Cursors.Wait)

                ' inicializace Application
                InicializujExcelAplikaci()

                ' vkladani dat
                VlozData()

                ' zobrazeni vysledku
                OtevriExcel()

            End If

        Catch ex As Exception
            clsLogError.LogError(ex)
            ' On failure the workbook is closed without saving and Excel is quit, so no hidden
            ' instance is left holding it.
            If mExcelWorkBook IsNot Nothing Then mExcelWorkBook.Close(False)
            mExcelApp.Quit()
        Finally
            Mouse.SetCursor(Cursors.Arrow)
            ' References are released child first (sheet, sheets, workbook, workbooks,
            ' application), the reverse of the order InicializujExcelAplikaci acquired them.
            UklidObjekt(mExcelSheet)
            UklidObjekt(mExcelSheets)
            UklidObjekt(mExcelWorkBook)
            UklidObjekt(mExcelWorkBooks)
            UklidObjekt(mExcelApp)
        End Try
    End Sub

    ''' <summary>
    ''' Naplneni instance promenne Application a Workbook
    ''' </summary>
    Private Sub InicializujExcelAplikaci()
        ' Starts a new Excel instance that stays hidden until OtevriExcel sets Visible.
        mExcelApp = New Excel.Application()
        mExcelWorkBooks = mExcelApp.Workbooks
        ' Passing Missing adds a workbook from the default template. Its first sheet (COM
        ' collections are 1-based) receives all output.
        mExcelWorkBook = mExcelWorkBooks.Add(mMissingValue)
        mExcelSheets = mExcelWorkBook.Worksheets
        mExcelSheet = TryCast(mExcelSheets.Item(1), Excel.Worksheet)
    End Sub

    ''' <summary>
    ''' Otevření excelu
    ''' </summary>
    Private Sub OtevriExcel()
        ' On success Excel is never quit. Making it visible hands the instance to the user, and
        ' the Finally block only drops the references.
        mExcelApp.Visible = True
    End Sub

    Private Sub ZjistiBindovaneProperties()
        ' Index counts every grid column, bound or not, so each dictionary key is the column's
        ' position in the grid.
        Dim Index As Integer = -1
        Dim b As BindingColumn
        For Each Sl As DataGridColumn In mDataKExportu.Columns
            Index += 1
            Dim txt As DataGridTextColumn = TryCast(Sl, DataGridTextColumn)
            ' Only text, checkbox and BindingColumn columns are exported. Other column types get
            ' no entry and are skipped in both header and data.
            If txt IsNot Nothing Then
                Dim binding As System.Windows.Data.Binding = txt.Binding
                Dim bound As String = binding.Path.Path
                mJmenaBindovanychProperties.Add(Index, bound)
            Else
                Dim chb As DataGridCheckBoxColumn = TryCast(Sl, DataGridCheckBoxColumn)

                If chb IsNot Nothing Then
                    Dim binding As System.Windows.Data.Binding = chb.Binding
                    Dim bound As String = binding.Path.Path
                    mJmenaBindovanychProperties.Add(Index, bound)
                Else
                    b = TryCast(Sl, BindingColumn)
                    If b IsNot Nothing Then
                        Dim binding As System.Windows.Data.Binding = b.Binding
                        Dim bound As String = binding.Path.Path
                        mJmenaBindovanychProperties.Add(Index, bound)
                    Else
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Metoda, která postupně vloží všechna data.
    ''' </summary>
    Private Sub VlozData()
        ZjistiBindovaneProperties()

        ' The header is written before the data loop, and NastavStylHlavicky relies on mExcelRange
        ' still pointing at the header row.
        VlozHlavicku()

        ' vykopiruje to, co je bindovano
        Dim radek As Integer
        Dim sloupec As Integer
        ' Zero-based rows by exported columns. For example, 10 items and 3 bound columns give
        ' pole(9, 2), later written to A4:C13.
        Dim pole(mPocetZpracovavanychRadku - 1, mJmenaBindovanychProperties.Count - 1) As Object
        Dim typObjektu As Type = mDataKExportu.Items(0).GetType
        radek = 0
        sloupec = 0

        For Each radekObjektu As Object In mDataKExportu.Items
            For sloupec = 0 To mJmenaBindovanychProperties.Count - 1
                Dim hodnota As Object = Nothing
                Try
                    Dim jmenoBindovanePropertace As KeyValuePair(Of Integer, String) = mJmenaBindovanychProperties.ElementAt(sloupec)

                    ' A dotted path is always resolved by reflection, even for DataRowView rows.
                    If jmenoBindovanePropertace.Value.Contains(".") Then
                        Dim jmenoPropertace As KeyValuePair(Of Integer, String) = mJmenaBindovanychProperties.ElementAt(sloupec)
                        Dim plnyAtr As String = jmenoPropertace.Value 'pokud je pozadovana hodnota jako napr. Zamestnanec.Person.Jmeno
                        Dim Objekt As Object = radekObjektu

                        ' Each segment before the last dot is read on the runtime type of the
                        ' current object. A Nothing intermediate throws, and the cell ends up
                        ' empty.
                        While plnyAtr.Contains(".") 'Pokud se v hodnote vyskytuje znak ".", na novo se vyhleda vlastnost, jejiz value je dale prohledano
                            Dim prop As System.Reflection.PropertyInfo = Objekt.GetType.GetProperty(plnyAtr.Substring(0, plnyAtr.IndexOf(".")))
                            Objekt = prop.GetValue(Objekt, Nothing)
                            plnyAtr = plnyAtr.Substring(plnyAtr.IndexOf(".") + 1)
                        End While
                        Dim info As System.Reflection.PropertyInfo = Objekt.GetType.GetProperty(plnyAtr)
                        hodnota = info.GetValue(Objekt, Nothing)
                    Else
                        Dim radekDataView As DataRowView = TryCast(radekObjektu, DataRowView)
                        If radekDataView IsNot Nothing Then
                            Dim przdRV As DataRowView = radekDataView
                            Dim jmenoPropertace As KeyValuePair(Of Integer, String) = mJmenaBindovanychProperties.ElementAt(sloupec)
                            ' A plain path on a DataRowView is taken as a column name of the view.
                            hodnota = przdRV.Item(jmenoPropertace.Value)
                        Else
                            Dim typRadku As Type = radekObjektu.GetType
                            Dim jmenoPropertace As KeyValuePair(Of Integer, String) = mJmenaBindovanychProperties.ElementAt(sloupec)
                            Dim propertaceInfo As System.Reflection.PropertyInfo = typRadku.GetProperty(jmenoPropertace.Value)
                            hodnota = propertaceInfo.GetValue(radekObjektu, Nothing)
                        End If


                    End If
                Catch ex As Exception
                Finally
                    ' Any lookup failure above is swallowed and leaves hodnota Nothing, so the
                    ' cell becomes an empty string.
                    If hodnota Is Nothing Then hodnota = String.Empty

                    If (IsNumeric(hodnota) Or IsDate(hodnota) Or hodnota.GetType.Equals(GetType(String))) Then
                        ' A numeric string gets a leading apostrophe so Excel stores it as text.
                        ' For example, "007" keeps its leading zeros instead of becoming 7.
                        If IsNumeric(hodnota) AndAlso hodnota.GetType.Equals(GetType(String)) Then
                            pole(radek, sloupec) = "'" & hodnota
                        Else
                            pole(radek, sloupec) = hodnota
                        End If

                    Else
                        ' Any other type is written as its ToString text.
                        pole(radek, sloupec) = hodnota.ToString
                    End If

                End Try
            Next sloupec
            radek += 1
            sloupec = 0
        Next radekObjektu

        ' Data starts in row 4. Row 1 holds the optional title, row 3 the headers, and row 2 stays
        ' blank.
        ZapisRadky("A4", mPocetZpracovavanychRadku, mJmenaBindovanychProperties.Count, pole)

        ' Starts at A3 with one extra row so the header widths count too. For example, 10 rows
        ' autofit A3:C13.
        UpravSirkuSloupcu("A3", mPocetZpracovavanychRadku + 1, mJmenaBindovanychProperties.Count)
    End Sub

    ''' <summary>
    ''' Vložení hlavičky
    ''' </summary>
    Private Sub VlozHlavicku()

        ' In VB a Nothing string equals "", so an unset Nazev also skips the title.
        If Nazev <> "" Then
            ' The title cell is merged across exactly as many columns as are exported.
            mExcelSheet.Range(mExcelSheet.Cells(1, 1), mExcelSheet.Cells(1, mJmenaBindovanychProperties.Count)).Merge()

            Dim rozsah As Excel.Range
            rozsah = mExcelSheet.Range("A1")
            rozsah.Value = Nazev
            rozsah.Font.Bold = True
            rozsah.HorizontalAlignment = 3
            rozsah.Font.Size = 14
            rozsah = Nothing
        End If

        Dim headers As New List(Of String)
        Dim index As Integer = 0

        For Each Sl As DataGridColumn In mDataKExportu.Columns
            ' A header is added only for columns that have a bound entry, which keeps header order
            ' aligned with the data columns.
            If mJmenaBindovanychProperties.ContainsKey(index) Then headers.Add(Sl.Header.ToString())
            index += 1
        Next
        ZapisRadky("A3", 1, mJmenaBindovanychProperties.Count, headers.ToArray)
        NastavStylHlavicky()
    End Sub

    ''' <summary>
    ''' Úprava šířky sloupců - aby bylo vše vidět
    ''' </summary>
    ''' <param name="PocatecniBunka">Počáteční buňka pro vkládání dat</param>
    ''' <param name="PocetRadku">Počet řádků vkládaných dat</param>
    ''' <param name="PocetSloupcu">Počet sloupců vkládaných dat</param>
    Private Sub UpravSirkuSloupcu(ByVal PocatecniBunka As String, ByVal PocetRadku As Integer, ByVal PocetSloupcu As Integer)
        mExcelRange = mExcelSheet.Range(PocatecniBunka, mMissingValue)
        mExcelRange = mExcelRange.Resize(PocetRadku, PocetSloupcu)
        mExcelRange.Columns.AutoFit()
    End Sub

    ''' <summary>
    ''' Zapisuje celé pole řádků na zvolené místo
    ''' </summary>
    ''' <param name="PocatecniBunka">Počáteční buňka pro vkládání dat</param>
    ''' <param name="PocetRadku">Počet řádků vkládaných dat</param>
    ''' <param name="PocetSloupcu">Počet sloupců vkládaných dat</param>
    ''' <param name="Data">Vkládaná data ve tvaru pole</param>
    Private Sub ZapisRadky(ByVal PocatecniBunka As String, ByVal PocetRadku As Integer, ByVal PocetSloupcu As Integer, ByVal Data As Object)
        mExcelRange = mExcelSheet.Range(PocatecniBunka, mMissingValue)
        mExcelRange = mExcelRange.Resize(PocetRadku, PocetSloupcu)
        mExcelRange.Value = Data
    End Sub

    ''' <summary>
    ''' Nastavení hlavičky tučně
    ''' </summary>
    Private Sub NastavStylHlavicky()
        mExcelFont = mExcelRange.Font
        mExcelFont.Bold = True
    End Sub

    ''' <summary>
    ''' Obalová metoda - uklizení COM objektu
    ''' </summary>
    ''' <param name="Objekt">Objekt, který se má uklidit</param>
    Private Sub UklidObjekt(ByRef Objekt As Object)
        Try
            ' ByRef, so the caller's field is cleared too. A Nothing or non-COM argument makes
            ' ReleaseComObject throw, and the object is just cleared.
            Marshal.ReleaseComObject(Objekt)
            Objekt = Nothing
        Catch ex As Exception
            Objekt = Nothing
        Finally
            ' Runs a full collection after each release.
            GC.Collect()
        End Try
    End Sub


End Class
