Imports System.Windows.Documents
Imports cz.solrovan.common

''' <summary>
''' Uložený dopis (tabulka Dopisy): data pro šablonu (XML z clsDataProSablonu) a použitá šablona
''' (DopisySablonyPouzite). Dokument se skládá vždy znovu z použité šablony, do které se dosadí
''' hodnoty «cesta»; značka kolekce (např. «clsDoklad/Polozky») se nahradí tabulkou jejích položek.
''' </summary>
Public Class clsDopis
    Inherits DataRowBasedObject

#Region "Vytvoření"

    ''' <summary>Uloží dopis z šablony a dat (SystemDB.UlozDopis) a vrátí ho.</summary>
    Public Shared Function GenerujDopis(ByVal Sablona As clsDopisSablona, ByVal Data As clsDataProSablonu) As clsDopis
        Return SystemDB.UlozDopis(Sablona, Data)
    End Function

#End Region

#Region "Dokument"

    Public ReadOnly Property Data As clsDataProSablonu
        Get
            Return New clsDataProSablonu(CStr(Me("Data")))
        End Get
    End Property

    ''' <summary>Dokument dopisu: použitá šablona s dosazenými daty.</summary>
    Public Function DejDopis() As FlowDocument
        Dim Dokument As FlowDocument = DopisSablonaPouzita.DejKopiiDokumentu()
        Dim lData As clsDataProSablonu = Data
        DosadBloky(Dokument.Blocks, lData)
        Return Dokument
    End Function

    ''' <summary>
    ''' Náhled dopisu pro účtenkovou tiskárnu na obyčejné tiskárně: text, který by šel na účtenkovou
    ''' tiskárnu, bez jejích řídicích značek, neproporcionálním písmem.
    ''' </summary>
    Public Function DejDopisProNahled() As FlowDocument
        ' The pattern removes receipt-printer control marks: "#27#|", then optional digits, an
        ' optional lowercase letter and one uppercase letter. For example "#27#|1uC" and "#27#|bC"
        ' are removed, and the text around them is kept.
        Dim Text As String = System.Text.RegularExpressions.Regex.Replace(DejTextProZnakovouTiskarnu(DejDopis), "#27#\|[0-9]*[a-z]?[A-Z]", "")
        Dim Dokument As New FlowDocument(New Paragraph(New Run(Text)))
        ' A monospaced font keeps columns lined up as they would be on the receipt printer.
        Dokument.FontFamily = New System.Windows.Media.FontFamily("Courier New")
        Return Dokument
    End Function

    Public Sub Tiskni(ByVal PtatSeNaPocetStranek As Boolean, ByVal Popis As String)
        clsZpracovaniDokumentu.TiskniFlowDocument(DejDopis, PtatSeNaPocetStranek, Popis)
    End Sub

    ''' <summary>Text dokumentu po řádcích, jak jde na účtenkovou tiskárnu.</summary>
    Public Shared Function DejTextProZnakovouTiskarnu(ByVal Dokument As FlowDocument) As String
        ' TextRange.Text returns the plain text of the whole document, with line breaks between
        ' paragraphs; all formatting is dropped.
        Return New TextRange(Dokument.ContentStart, Dokument.ContentEnd).Text
    End Function

    ''' <summary>
    ''' The [^»]* class stops each match at the first », so "«a» x «b»" gives two separate tags
    ''' rather than one.
    ''' </summary>
    Private Shared ReadOnly mZnacka As New System.Text.RegularExpressions.Regex("«[^»]*»")

    Private Shared Sub DosadBloky(ByVal Bloky As BlockCollection, ByVal Data As clsDataProSablonu)
        ' The loop walks a copy of the list because a collection paragraph is replaced by a table
        ' in this same collection, and changing a collection while enumerating it would throw.
        For Each Blok As Block In Bloky.ToList
            If TypeOf Blok Is Paragraph Then
                Dim Odstavec As Paragraph = CType(Blok, Paragraph)
                Dim Tabulka As Table = DejTabulkuKolekce(Odstavec, Data)
                If Tabulka IsNot Nothing Then
                    ' The table is inserted before the paragraph is removed, so the paragraph can
                    ' still serve as the anchor and the table takes its place.
                    Bloky.InsertAfter(Odstavec, Tabulka)
                    Bloky.Remove(Odstavec)
                Else
                    DosadInlines(Odstavec.Inlines, Data)
                End If
            ElseIf TypeOf Blok Is Table Then
                ' Blocks in table cells are substituted recursively, so a collection tag inside a
                ' cell becomes a nested table.
                For Each Skupina As TableRowGroup In CType(Blok, Table).RowGroups
                    For Each Radek As TableRow In Skupina.Rows
                        For Each Bunka As TableCell In Radek.Cells
                            DosadBloky(Bunka.Blocks, Data)
                        Next
                    Next
                Next
            ElseIf TypeOf Blok Is Section Then
                DosadBloky(CType(Blok, Section).Blocks, Data)
            ElseIf TypeOf Blok Is List Then
                For Each Polozka As ListItem In CType(Blok, List).ListItems
                    DosadBloky(Polozka.Blocks, Data)
                Next
            End If
        Next
    End Sub

    Private Shared Sub DosadInlines(ByVal Inlines As InlineCollection, ByVal Data As clsDataProSablonu)
        For Each Prvek As Inline In Inlines.ToList
            If TypeOf Prvek Is Run Then
                Dim Beh As Run = CType(Prvek, Run)
                ' Each tag is replaced by Data.dejHodnotu of the full tag, guillemets included. A
                ' tag split across two Runs (for example, part of it formatted differently)
                ' matches in neither Run and stays as literal text.
                Beh.Text = mZnacka.Replace(Beh.Text, Function(m) Data.dejHodnotu(m.Value))
            ElseIf TypeOf Prvek Is Span Then
                ' Bold, Italic and Hyperlink derive from Span and are handled by this recursion.
                ' Other inlines, such as LineBreak or InlineUIContainer, are left as they are.
                DosadInlines(CType(Prvek, Span).Inlines, Data)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Odstavec, jehož jediným textem je značka kolekce, se nahradí tabulkou. Položky kolekce jsou
    ''' uzly s potomky, které stojí v datech hned za uzlem značky (tak je skládají IObjektProSablonu,
    ''' např. clsDoklad.ZpracujCestu); každý potomek položky je jeden sloupec.
    ''' </summary>
    Private Shared Function DejTabulkuKolekce(ByVal Odstavec As Paragraph, ByVal Data As clsDataProSablonu) As Table
        ' Surrounding whitespace is ignored, but any other text in the paragraph keeps it an
        ' ordinary paragraph.
        Dim Text As String = New TextRange(Odstavec.ContentStart, Odstavec.ContentEnd).Text.Trim
        ' "«clsDoklad/Polozky»" passes. "Celkem: «a/b»" fails because the match is shorter than
        ' the text. "«a» «b»" fails because the first match is only "«a»".
        If Not mZnacka.IsMatch(Text) OrElse mZnacka.Match(Text).Value <> Text Then Return Nothing
        Dim Cesta As String = Text.Trim("«"c, "»"c)
        ' A path without "/" has no parent node, so the tag is treated as an ordinary value.
        If Not Cesta.Contains("/") Then Return Nothing
        ' The parent path is everything before the last "/", so "a/b/c" gives "a/b".
        Dim Rodic As clsUzelDatProSablonu = Data.dejUzelDleCesty(Cesta.Substring(0, Cesta.LastIndexOf("/")))
        Dim Znacka As clsUzelDatProSablonu = Data.dejUzelDleCesty(Cesta)
        ' A marker node that has children is not a collection marker, so the paragraph falls back
        ' to ordinary substitution.
        If Rodic Is Nothing OrElse Znacka Is Nothing OrElse Znacka.Potomci.Count > 0 Then Return Nothing

        Dim Polozky As New List(Of clsUzelDatProSablonu)
        For i As Integer = Rodic.Potomci.IndexOf(Znacka) + 1 To Rodic.Potomci.Count - 1
            ' Items are the consecutive siblings with children. For parent children [Cislo,
            ' Polozky, p1{…}, p2{…}, Celkem], the items are p1 and p2, and the leaf Celkem ends
            ' the collection.
            If Rodic.Potomci(i).Potomci.Count = 0 Then Exit For
            Polozky.Add(Rodic.Potomci(i))
        Next
        ' For an empty collection, the paragraph stays and gets ordinary substitution, unless the
        ' marker's value is "True". In that case an empty table replaces it.
        If Polozky.Count = 0 AndAlso Znacka.HodnotaParametru <> "True" Then Return Nothing

        Dim Tabulka As New Table
        ' The table's font size is copied from the paragraph, so its text matches the size the
        ' template used.
        Tabulka.FontSize = Odstavec.FontSize
        Dim Skupina As New TableRowGroup
        Tabulka.RowGroups.Add(Skupina)
        For Each Polozka In Polozky
            Dim Radek As New TableRow
            ' Each child of an item becomes one cell, in child order. There is no header row, and
            ' items with different child counts give rows of different lengths.
            For Each Hodnota In Polozka.Potomci
                Radek.Cells.Add(New TableCell(New Paragraph(New Run(Hodnota.HodnotaParametru))))
            Next
            Skupina.Rows.Add(Radek)
        Next
        Return Tabulka
    End Function

#End Region

#Region "Sloupce"

    Public ReadOnly Property ID As Integer
        Get
            Return Me("ID")
        End Get
    End Property

    Public ReadOnly Property DopisSablonaPouzita As clsDopisSablonaPouzita
        Get
            If Me("IDDopisySablonyPouzite") Is Nothing Then Return Nothing
            ' The used template is resolved by its ID through the shared collection.
            Return TableBasedCollection(Of clsDopisSablonaPouzita, Integer).GetItem(CInt(Me("IDDopisySablonyPouzite")))
        End Get
    End Property

    Public ReadOnly Property Zmeneno As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property

    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return colUzivatele.GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

#End Region

#Region "Mapování dat do DB"

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LP As New LoadParams
        LP.LoadCommandForAllMembers = "SELECT * FROM Dopisy WHERE 1=1"
        ' TOP 0 returns only the table's columns and no rows, so the initial load reads no
        ' letters.
        LP.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Dopisy"
        LP.PrimaryKeyNameForQuery = "ID"
        LP.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        LP.ConnectionName = "System"
        LP.TableName = "Dopisy"
        LP.HasValue = True
        LP.HasColumnZmenil = True
        LP.HasColumnZmeneno = True
        LP.CollectionName = "colDopisy"
        UpravLoadParams(LP)
        Return LP
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New()
    End Sub

#End Region

End Class
