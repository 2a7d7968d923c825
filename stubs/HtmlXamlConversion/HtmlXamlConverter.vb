' Stand-in for the HTML <-> XAML converters (HtmlToXamlConverter, HtmlFromXamlConverter) that
' HtmlFormatter calls; no registry serves them. They sit in the global namespace, where the
' caller (which imports nothing for them) finds them. They handle what a rich text box holds:
' paragraphs, headings, line breaks, bold, italic, underline, links, lists and tables.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>HTML to a XAML Section (or FlowDocument) that TextRange.Load or XamlReader reads.</summary>
Public NotInheritable Class HtmlToXamlConverter
    Private Sub New()
    End Sub

    Private Const XamlNamespace As String = "http://schemas.microsoft.com/winfx/2006/xaml/presentation"
    Private Shared ReadOnly PrazdneTagy As String() = {"br", "img", "hr", "meta", "link", "input", "col", "area", "base", "wbr"}
    Private Shared ReadOnly VynechaneTagy As String() = {"head", "script", "style", "title"}
    Private Shared ReadOnly BlokoveTagy As String() = {"p", "div", "h1", "h2", "h3", "h4", "h5", "h6", "ul", "ol", "li", "table", "blockquote", "pre", "section", "body", "html", "tbody", "thead", "tfoot", "tr", "td", "th"}

    Private Class Uzel
        Public Nazev As String
        Public Text As String
        Public Rodic As Uzel
        Public ReadOnly Atributy As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Deti As New List(Of Uzel)
    End Class

    ''' <summary>
    ''' This stub reads only align and text-align from the HTML and skips CSS, while the Microsoft
    ''' HtmlXamlConversion sample also turns CSS font, size and colour properties into XAML
    ''' attributes.
    ''' </summary>
    Public Shared Function ConvertHtmlToXaml(ByVal htmlString As String, ByVal asFlowDocument As Boolean) As String
        Dim Koren As Uzel = Rozeber(If(htmlString, ""))
        Dim Vystup As New StringBuilder()
        Using W As XmlWriter = XmlWriter.Create(Vystup, New XmlWriterSettings With {.OmitXmlDeclaration = True})
            W.WriteStartElement(If(asFlowDocument, "FlowDocument", "Section"), XamlNamespace)
            W.WriteAttributeString("xml", "space", Nothing, "preserve")
            PisBloky(Koren.Deti, W)
            W.WriteEndElement()
        End Using
        Return Vystup.ToString()
    End Function

#Region "Rozbor HTML"
    Private Shared Function Rozeber(ByVal Html As String) As Uzel
        Dim Koren As New Uzel With {.Nazev = ""}
        Dim Aktualni As Uzel = Koren
        Dim i As Integer = 0
        While i < Html.Length
            Dim Lt As Integer = Html.IndexOf("<"c, i)
            If Lt < 0 Then Lt = Html.Length
            If Lt > i Then PridejText(Aktualni, Html.Substring(i, Lt - i))
            If Lt >= Html.Length Then Exit While
            If String.CompareOrdinal(Html, Lt, "<!--", 0, 4) = 0 Then
                Dim Konec As Integer = Html.IndexOf("-->", Lt + 4, StringComparison.Ordinal)
                i = If(Konec < 0, Html.Length, Konec + 3)
                Continue While
            End If
            Dim Gt As Integer = Html.IndexOf(">"c, Lt)
            If Gt < 0 Then
                PridejText(Aktualni, Html.Substring(Lt))
                Exit While
            End If
            Dim Tag As String = Html.Substring(Lt + 1, Gt - Lt - 1)
            i = Gt + 1
            If Tag.StartsWith("!") OrElse Tag.StartsWith("?") Then Continue While
            If Tag.StartsWith("/") Then
                Aktualni = Zavri(Aktualni, Tag.Substring(1).Trim().ToLowerInvariant())
                Continue While
            End If
            Dim Novy As Uzel = ZalozUzel(Tag)
            If Novy.Nazev = "" Then Continue While
            If VynechaneTagy.Contains(Novy.Nazev) Then
                Dim Konec As Integer = Html.IndexOf("</" & Novy.Nazev, i, StringComparison.OrdinalIgnoreCase)
                i = If(Konec < 0, Html.Length, Html.IndexOf(">"c, Konec) + 1)
                If i = 0 Then i = Html.Length
                Continue While
            End If
            Aktualni = ZavriImplicitne(Aktualni, Novy.Nazev)
            Novy.Rodic = Aktualni
            Aktualni.Deti.Add(Novy)
            If Not PrazdneTagy.Contains(Novy.Nazev) AndAlso Not Tag.EndsWith("/") Then Aktualni = Novy
        End While
        Return Koren
    End Function

    Private Shared Sub PridejText(ByVal Kam As Uzel, ByVal Text As String)
        Kam.Deti.Add(New Uzel With {.Text = System.Net.WebUtility.HtmlDecode(Text), .Rodic = Kam})
    End Sub

    Private Shared Function ZalozUzel(ByVal Tag As String) As Uzel
        Dim M As Match = Regex.Match(Tag, "^\s*([A-Za-z][A-Za-z0-9]*)")
        Dim U As New Uzel With {.Nazev = If(M.Success, M.Groups(1).Value.ToLowerInvariant(), "")}
        For Each A As Match In Regex.Matches(Tag.Substring(M.Length), "([A-Za-z_:][-A-Za-z0-9_:.]*)\s*(?:=\s*(?:""([^""]*)""|'([^']*)'|([^\s""'>/]+)))?")
            U.Atributy(A.Groups(1).Value) = System.Net.WebUtility.HtmlDecode(A.Groups(2).Value & A.Groups(3).Value & A.Groups(4).Value)
        Next
        Return U
    End Function

    ''' <summary>Closes the innermost open element of the name, if there is one.</summary>
    Private Shared Function Zavri(ByVal Aktualni As Uzel, ByVal Nazev As String) As Uzel
        Dim U As Uzel = Aktualni
        While U IsNot Nothing AndAlso U.Nazev <> Nazev
            U = U.Rodic
        End While
        If U Is Nothing OrElse U.Rodic Is Nothing Then Return Aktualni
        Return U.Rodic
    End Function

    ''' <summary>The closings HTML leaves out: a block ends an open p, li ends li, tr ends tr, td ends td.</summary>
    Private Shared Function ZavriImplicitne(ByVal Aktualni As Uzel, ByVal Nazev As String) As Uzel
        If BlokoveTagy.Contains(Nazev) AndAlso Aktualni.Nazev = "p" Then Aktualni = Aktualni.Rodic
        Dim Hranice As String() = Nothing
        Select Case Nazev
            Case "li" : Hranice = {"ul", "ol"}
            Case "tr" : Hranice = {"table"}
            Case "td", "th" : Hranice = {"tr", "table"}
        End Select
        If Hranice Is Nothing Then Return Aktualni
        Dim U As Uzel = Aktualni
        While U IsNot Nothing AndAlso Not Hranice.Contains(U.Nazev)
            If U.Nazev = Nazev OrElse (Nazev = "td" AndAlso U.Nazev = "th") OrElse (Nazev = "th" AndAlso U.Nazev = "td") Then Return U.Rodic
            U = U.Rodic
        End While
        Return Aktualni
    End Function
#End Region

#Region "Zápis XAML"
    Private Shared Function JeBlok(ByVal U As Uzel) As Boolean
        Return U.Text Is Nothing AndAlso BlokoveTagy.Contains(U.Nazev)
    End Function

    ''' <summary>Writes blocks; inline content between blocks goes into a paragraph of its own.</summary>
    Private Shared Sub PisBloky(ByVal Uzly As IEnumerable(Of Uzel), ByVal W As XmlWriter)
        Dim Inliny As New List(Of Uzel)
        For Each U As Uzel In Uzly
            If JeBlok(U) Then
                PisOdstavec(Inliny, W, Nothing)
                Inliny.Clear()
                PisBlok(U, W)
            Else
                Inliny.Add(U)
            End If
        Next
        PisOdstavec(Inliny, W, Nothing)
    End Sub

    Private Shared Sub PisOdstavec(ByVal Inliny As List(Of Uzel), ByVal W As XmlWriter, ByVal Vzor As Uzel)
        If Vzor Is Nothing AndAlso Inliny.All(Function(u) u.Text IsNot Nothing AndAlso u.Text.Trim() = "") Then Return
        W.WriteStartElement("Paragraph", XamlNamespace)
        If Vzor IsNot Nothing Then
            PisZarovnani(Vzor, W)
            If Vzor.Nazev.Length = 2 AndAlso Vzor.Nazev(0) = "h"c Then
                W.WriteAttributeString("FontWeight", "Bold")
                W.WriteAttributeString("FontSize", {24, 20, 16, 14, 13, 12}(Val(Vzor.Nazev(1)) - 1).ToString())
            End If
        End If
        PisInliny(Inliny, W, True)
        W.WriteEndElement()
    End Sub

    Private Shared Sub PisZarovnani(ByVal U As Uzel, ByVal W As XmlWriter)
        Dim Zarovnani As String = Nothing
        If U.Atributy.ContainsKey("align") Then Zarovnani = U.Atributy("align")
        If U.Atributy.ContainsKey("style") Then
            Dim M = Regex.Match(U.Atributy("style"), "text-align\s*:\s*([a-z]+)", RegexOptions.IgnoreCase)
            If M.Success Then Zarovnani = M.Groups(1).Value
        End If
        Select Case If(Zarovnani, "").ToLowerInvariant()
            Case "center" : W.WriteAttributeString("TextAlignment", "Center")
            Case "right" : W.WriteAttributeString("TextAlignment", "Right")
            Case "justify" : W.WriteAttributeString("TextAlignment", "Justify")
            Case "left" : W.WriteAttributeString("TextAlignment", "Left")
        End Select
    End Sub

    Private Shared Sub PisBlok(ByVal U As Uzel, ByVal W As XmlWriter)
        Select Case U.Nazev
            Case "p", "h1", "h2", "h3", "h4", "h5", "h6", "pre"
                If U.Deti.Any(Function(d) JeBlok(d)) Then
                    PisSekci(U, W)
                Else
                    PisOdstavec(U.Deti, W, U)
                End If
            Case "ul", "ol"
                W.WriteStartElement("List", XamlNamespace)
                W.WriteAttributeString("MarkerStyle", If(U.Nazev = "ol", "Decimal", "Disc"))
                For Each D As Uzel In U.Deti
                    If D.Text IsNot Nothing AndAlso D.Text.Trim() = "" Then Continue For
                    W.WriteStartElement("ListItem", XamlNamespace)
                    PisBloky(If(D.Nazev = "li", D.Deti, New List(Of Uzel) From {D}), W)
                    W.WriteEndElement()
                Next
                W.WriteEndElement()
            Case "li", "td", "th", "tr", "tbody", "thead", "tfoot"
                ' Outside their list or table: their content stands as blocks.
                PisBloky(U.Deti, W)
            Case "table"
                W.WriteStartElement("Table", XamlNamespace)
                W.WriteStartElement("TableRowGroup", XamlNamespace)
                For Each Radek As Uzel In Potomci(U, "tr")
                    W.WriteStartElement("TableRow", XamlNamespace)
                    For Each Bunka As Uzel In Radek.Deti.Where(Function(d) d.Nazev = "td" OrElse d.Nazev = "th")
                        W.WriteStartElement("TableCell", XamlNamespace)
                        PisZarovnani(Bunka, W)
                        If Bunka.Nazev = "th" Then W.WriteAttributeString("FontWeight", "Bold")
                        PisBloky(Bunka.Deti, W)
                        W.WriteEndElement()
                    Next
                    W.WriteEndElement()
                Next
                W.WriteEndElement()
                W.WriteEndElement()
            Case "html", "body"
                PisBloky(U.Deti, W)
            Case Else
                PisSekci(U, W)
        End Select
    End Sub

    Private Shared Sub PisSekci(ByVal U As Uzel, ByVal W As XmlWriter)
        W.WriteStartElement("Section", XamlNamespace)
        PisZarovnani(U, W)
        PisBloky(U.Deti, W)
        W.WriteEndElement()
    End Sub

    ''' <summary>The rows of a table, through tbody, thead and tfoot but not into nested tables.</summary>
    Private Shared Function Potomci(ByVal U As Uzel, ByVal Nazev As String) As IEnumerable(Of Uzel)
        Dim Vysledek As New List(Of Uzel)
        For Each D As Uzel In U.Deti
            If D.Nazev = Nazev Then
                Vysledek.Add(D)
            ElseIf D.Text Is Nothing AndAlso D.Nazev <> "table" Then
                Vysledek.AddRange(Potomci(D, Nazev))
            End If
        Next
        Return Vysledek
    End Function

    Private Shared Sub PisInliny(ByVal Uzly As IEnumerable(Of Uzel), ByVal W As XmlWriter, ByVal NaZacatku As Boolean)
        For Each U As Uzel In Uzly
            If U.Text IsNot Nothing Then
                Dim Obsah As String = Regex.Replace(U.Text, "\s+", " ")
                If Obsah = "" OrElse (Obsah = " " AndAlso NaZacatku) Then Continue For
                W.WriteStartElement("Run", XamlNamespace)
                W.WriteString(If(NaZacatku, Obsah.TrimStart(), Obsah))
                W.WriteEndElement()
                NaZacatku = False
                Continue For
            End If
            Dim Element As String = Nothing
            Select Case U.Nazev
                Case "b", "strong" : Element = "Bold"
                Case "i", "em" : Element = "Italic"
                Case "u", "ins" : Element = "Underline"
                Case "a" : Element = "Hyperlink"
                Case "br"
                    W.WriteStartElement("LineBreak", XamlNamespace)
                    W.WriteEndElement()
                    NaZacatku = True
                    Continue For
                Case "img", "hr", "meta", "link", "input"
                    Continue For
                Case Else : Element = "Span"
            End Select
            W.WriteStartElement(Element, XamlNamespace)
            If Element = "Hyperlink" AndAlso U.Atributy.ContainsKey("href") AndAlso Uri.IsWellFormedUriString(U.Atributy("href"), UriKind.RelativeOrAbsolute) Then
                W.WriteAttributeString("NavigateUri", U.Atributy("href"))
            End If
            PisInliny(U.Deti, W, NaZacatku)
            W.WriteEndElement()
            NaZacatku = False
        Next
    End Sub
#End Region
End Class

''' <summary>XAML of a Section or FlowDocument (as TextRange.Save writes it) to HTML.</summary>
Public NotInheritable Class HtmlFromXamlConverter
    Private Sub New()
    End Sub

    Public Shared Function ConvertXamlToHtml(ByVal xamlString As String) As String
        Dim Dokument As New XmlDocument()
        ' This stub accepts a Section root as well as a FlowDocument root. The Microsoft sample
        ' returns an empty string when the root element is not FlowDocument.
        Dokument.LoadXml(xamlString)
        Dim Vystup As New StringBuilder()
        ' This stub writes bare HTML with b, i and u tags and no html or body element. The sample
        ' wraps its output in HTML and BODY elements and writes XAML formatting as CSS style
        ' attributes.
        PisDeti(Dokument.DocumentElement, Vystup)
        Return Vystup.ToString()
    End Function

    ''' <summary>Escapes the characters HTML gives meaning to; other characters stay as they are.</summary>
    Private Shared Function Koduj(ByVal Text As String) As String
        Return Text.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;")
    End Function

    Private Shared Sub PisDeti(ByVal Element As XmlNode, ByVal Vystup As StringBuilder)
        For Each D As XmlNode In Element.ChildNodes
            Select Case D.NodeType
                Case XmlNodeType.Text, XmlNodeType.SignificantWhitespace, XmlNodeType.CDATA
                    Vystup.Append(Koduj(D.Value))
                Case XmlNodeType.Whitespace
                    If Element.LocalName = "Run" Then Vystup.Append(D.Value)
                Case XmlNodeType.Element
                    PisElement(DirectCast(D, XmlElement), Vystup)
            End Select
        Next
    End Sub

    Private Shared Sub PisElement(ByVal E As XmlElement, ByVal Vystup As StringBuilder)
        ' Property elements such as Table.Columns and UI containers hold no text.
        If E.LocalName.Contains(".") OrElse E.LocalName.EndsWith("UIContainer") Then Return
        Dim Tag As String = Nothing
        Dim Styl As String = ""
        Select Case E.LocalName
            Case "Paragraph" : Tag = "p"
            Case "Section", "FlowDocument" : Tag = If(E Is E.OwnerDocument.DocumentElement, Nothing, "div")
            Case "List"
                Tag = If({"Decimal", "LowerLatin", "UpperLatin", "LowerRoman", "UpperRoman"}.Contains(E.GetAttribute("MarkerStyle")), "ol", "ul")
            Case "ListItem" : Tag = "li"
            Case "Table" : Tag = "table"
            Case "TableRowGroup" : Tag = "tbody"
            Case "TableRow" : Tag = "tr"
            Case "TableCell" : Tag = "td"
            Case "Bold" : Tag = "b"
            Case "Italic" : Tag = "i"
            Case "Underline" : Tag = "u"
            Case "Hyperlink" : Tag = "a"
            Case "LineBreak"
                Vystup.Append("<br />")
                Return
        End Select
        Dim Zarovnani As String = E.GetAttribute("TextAlignment")
        If Tag IsNot Nothing AndAlso Zarovnani <> "" AndAlso Zarovnani <> "Left" Then Styl = " style=""text-align:" & Zarovnani.ToLowerInvariant() & """"
        If Tag IsNot Nothing Then
            Vystup.Append("<" & Tag & Styl)
            If Tag = "a" AndAlso E.HasAttribute("NavigateUri") Then Vystup.Append(" href=""" & Koduj(E.GetAttribute("NavigateUri")) & """")
            Vystup.Append(">")
        End If
        ' Formatting set as attributes (how TextRange.Save writes it) becomes b, i and u.
        Dim Obaly As New List(Of String)
        If E Is E.OwnerDocument.DocumentElement Then
        Else
            If {"Bold", "SemiBold", "DemiBold", "ExtraBold", "UltraBold", "Black", "Heavy"}.Contains(E.GetAttribute("FontWeight")) AndAlso Tag <> "b" Then Obaly.Add("b")
            If {"Italic", "Oblique"}.Contains(E.GetAttribute("FontStyle")) AndAlso Tag <> "i" Then Obaly.Add("i")
            If E.GetAttribute("TextDecorations").Contains("Underline") AndAlso Tag <> "u" Then Obaly.Add("u")
        End If
        If E.LocalName = "List" OrElse E.LocalName.StartsWith("Table") Then Obaly.Clear()
        For Each O As String In Obaly
            Vystup.Append("<" & O & ">")
        Next
        If E.LocalName = "Run" AndAlso E.HasAttribute("Text") Then
            Vystup.Append(Koduj(E.GetAttribute("Text")))
        Else
            PisDeti(E, Vystup)
        End If
        For i As Integer = Obaly.Count - 1 To 0 Step -1
            Vystup.Append("</" & Obaly(i) & ">")
        Next
        If Tag IsNot Nothing Then Vystup.Append("</" & Tag & ">")
    End Sub
End Class
