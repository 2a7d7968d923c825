' Stand-in for PdfSharp.Xps, an XPS-to-PDF renderer that no registry serves. It reads the XPS
' package (registered in PackageStore, or a file) and hands the drawing on to the served
' iTextSharp.LGPLv2.Core: one PDF page of the same size for each fixed page of the chosen
' document, with the page's text (Glyphs) placed where the XPS puts it, in Helvetica (Cp1250).
' Vector paths, images and the embedded fonts are not rendered.
Imports System.IO
Imports System.IO.Packaging
Imports System.Xml.Linq

Namespace PdfSharp.Xps.XpsModel

    ''' <summary>An XPS package opened for reading.</summary>
    Public Class XpsDocument
        Private ReadOnly mPackage As Package
        Private ReadOnly mVlastniPackage As Boolean

        Private Sub New(ByVal Package As Package, ByVal VlastniPackage As Boolean)
            mPackage = Package
            mVlastniPackage = VlastniPackage
        End Sub

        Friend ReadOnly Property Package As Package
            Get
                Return mPackage
            End Get
        End Property

        ''' <summary>Opens the package registered in PackageStore under the URI, or else the file it names.</summary>
        Public Shared Function Open(ByVal uri As Uri) As XpsDocument
            Dim Registrovany As Package = If(uri.IsFile, Nothing, PackageStore.GetPackage(uri))
            If Registrovany IsNot Nothing Then Return New XpsDocument(Registrovany, False)
            Return Open(uri.LocalPath)
        End Function

        Public Shared Function Open(ByVal path As String) As XpsDocument
            Return New XpsDocument(Package.Open(path, FileMode.Open, FileAccess.Read, FileShare.Read), True)
        End Function

        ''' <summary>Closes a package this object opened; one from PackageStore stays with its owner.</summary>
        Public Sub Close()
            If mVlastniPackage Then mPackage.Close()
        End Sub
    End Class

End Namespace

Namespace PdfSharp.Xps

    Public NotInheritable Class XpsConverter
        Private Sub New()
        End Sub

        Private Const FixedRepresentation As String = "http://schemas.microsoft.com/xps/2005/06/fixedrepresentation"
        Private Const BodNaPixel As Single = 72.0F / 96.0F

        ''' <summary>Writes the document number docIndex of the XPS as a PDF file.</summary>
        Public Shared Sub Convert(ByVal xpsDocument As XpsModel.XpsDocument, ByVal pdfFilename As String, ByVal docIndex As Integer)
            Dim Balik As Package = xpsDocument.Package
            Dim Sekvence As Uri = Nothing
            For Each Vztah As PackageRelationship In Balik.GetRelationshipsByType(FixedRepresentation)
                Sekvence = PackUriHelper.CreatePartUri(New Uri(Vztah.TargetUri.OriginalString.TrimStart("/"c), UriKind.Relative))
            Next
            If Sekvence Is Nothing Then Throw New InvalidDataException("The package holds no fixed document sequence.")
            Dim Dokumenty As List(Of Uri) = Odkazy(Balik, Sekvence, "DocumentReference")
            If docIndex < 0 OrElse docIndex >= Dokumenty.Count Then Throw New ArgumentOutOfRangeException(NameOf(docIndex))
            Dim Stranky As List(Of Uri) = Odkazy(Balik, Dokumenty(docIndex), "PageContent")

            Dim Font As iTextSharp.text.pdf.BaseFont = iTextSharp.text.pdf.BaseFont.CreateFont(iTextSharp.text.pdf.BaseFont.HELVETICA, iTextSharp.text.pdf.BaseFont.CP1250, False)
            Dim TucnyFont As iTextSharp.text.pdf.BaseFont = iTextSharp.text.pdf.BaseFont.CreateFont(iTextSharp.text.pdf.BaseFont.HELVETICA_BOLD, iTextSharp.text.pdf.BaseFont.CP1250, False)
            Using Vystup As New FileStream(pdfFilename, FileMode.Create, FileAccess.Write)
                Dim Pdf As New iTextSharp.text.Document(New iTextSharp.text.Rectangle(595, 842), 0, 0, 0, 0)
                Dim Zapisovac As iTextSharp.text.pdf.PdfWriter = iTextSharp.text.pdf.PdfWriter.GetInstance(Pdf, Vystup)
                Dim Otevreno As Boolean = False
                For Each StrankaUri As Uri In Stranky
                    Dim Stranka As XElement = NactiXml(Balik, StrankaUri)
                    Dim Sirka As Single = CSng(Val(Stranka.@Width)) * BodNaPixel
                    Dim Vyska As Single = CSng(Val(Stranka.@Height)) * BodNaPixel
                    Pdf.SetPageSize(New iTextSharp.text.Rectangle(Sirka, Vyska))
                    If Otevreno Then
                        Pdf.NewPage()
                    Else
                        Pdf.Open()
                        Otevreno = True
                    End If
                    ' An empty page still makes a page.
                    Zapisovac.PageEmpty = False
                    Dim Obsah As iTextSharp.text.pdf.PdfContentByte = Zapisovac.DirectContent
                    KresliPrvky(Stranka, Matice.Jednotkova, Obsah, Vyska, Font, TucnyFont)
                Next
                If Not Otevreno Then Throw New InvalidDataException("The document has no pages.")
                Pdf.Close()
            End Using
        End Sub

        Private Shared Function NactiXml(ByVal Balik As Package, ByVal Cast As Uri) As XElement
            Using Proud As Stream = Balik.GetPart(Cast).GetStream(FileMode.Open, FileAccess.Read)
                Return XElement.Load(Proud)
            End Using
        End Function

        ''' <summary>The parts that a sequence (DocumentReference) or a document (PageContent) lists, in order.</summary>
        Private Shared Function Odkazy(ByVal Balik As Package, ByVal Cast As Uri, ByVal Prvek As String) As List(Of Uri)
            Return NactiXml(Balik, Cast).Descendants().Where(Function(e) e.Name.LocalName = Prvek).
                Select(Function(e) PackUriHelper.ResolvePartUri(Cast, New Uri(e.@Source, UriKind.Relative))).ToList()
        End Function

        ''' <summary>Walks canvases and draws each Glyphs' text at its origin, through the transforms above it.</summary>
        Private Shared Sub KresliPrvky(ByVal Rodic As XElement, ByVal Transformace As Matice, ByVal Obsah As iTextSharp.text.pdf.PdfContentByte,
                                       ByVal Vyska As Single, ByVal Font As iTextSharp.text.pdf.BaseFont, ByVal TucnyFont As iTextSharp.text.pdf.BaseFont)
            For Each Prvek As XElement In Rodic.Elements()
                If Prvek.Name.LocalName.Contains(".") Then Continue For
                Dim M As Matice = Matice.Z(Prvek).Krat(Transformace)
                ' Clip and Opacity on a Canvas or Glyphs are not applied, so text that an XPS
                ' viewer would clip or hide is drawn in full.
                Select Case Prvek.Name.LocalName
                    Case "Canvas"
                        KresliPrvky(Prvek, M, Obsah, Vyska, Font, TucnyFont)
                    Case "Glyphs"
                        Dim Text As String = If(Prvek.@UnicodeString, "")
                        If Text.StartsWith("{}") Then Text = Text.Substring(2)
                        If Text.Trim() = "" Then Continue For
                        Dim X As Double = Val(Prvek.@OriginX), Y As Double = Val(Prvek.@OriginY)
                        ' Only the scale taken from the determinant reaches the font size, so
                        ' rotated or skewed text is drawn upright, whereas an XPS renderer applies
                        ' the whole transform to the glyphs.
                        Dim Velikost As Double = Val(Prvek.@FontRenderingEmSize) * M.Meritko
                        ' Only bold simulation is honoured, and any value naming Bold, including
                        ' BoldItalicSimulation, picks the bold face; where XPS asks for a slanted
                        ' face the text stays upright.
                        Dim F = If(If(Prvek.@StyleSimulations, "").Contains("Bold"), TucnyFont, Font)
                        Obsah.BeginText()
                        Obsah.SetFontAndSize(F, CSng(Velikost * BodNaPixel))
                        Obsah.SetTextMatrix(CSng((X * M.M11 + Y * M.M21 + M.OffsetX) * BodNaPixel),
                                            Vyska - CSng((X * M.M12 + Y * M.M22 + M.OffsetY) * BodNaPixel))
                        ' Indices, per-glyph advances and the Fill brush are ignored, so spacing
                        ' follows Helvetica's widths and the text takes the PDF default black.
                        Obsah.ShowText(Text)
                        Obsah.EndText()
                End Select
            Next
        End Sub

        ''' <summary>An XPS affine matrix "m11,m12,m21,m22,offsetX,offsetY".</summary>
        Private Structure Matice
            Public M11, M12, M21, M22, OffsetX, OffsetY As Double

            Public Shared ReadOnly Property Jednotkova As Matice
                Get
                    Return New Matice With {.M11 = 1, .M22 = 1}
                End Get
            End Property

            Public ReadOnly Property Meritko As Double
                Get
                    Return Math.Sqrt(Math.Abs(M11 * M22 - M12 * M21))
                End Get
            End Property

            ''' <summary>The element's RenderTransform, as an attribute or a MatrixTransform child.</summary>
            Public Shared Function Z(ByVal Prvek As XElement) As Matice
                Dim Text As String = Prvek.@RenderTransform
                If Text Is Nothing Then
                    Dim Mt As XElement = Prvek.Elements().Where(Function(e) e.Name.LocalName.EndsWith(".RenderTransform")).
                        SelectMany(Function(e) e.Elements()).FirstOrDefault(Function(e) e.Name.LocalName = "MatrixTransform")
                    If Mt IsNot Nothing Then Text = Mt.@Matrix
                End If
                If String.IsNullOrWhiteSpace(Text) Then Return Jednotkova
                Dim C As Double() = Text.Split(New Char() {","c, " "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Val(s)).ToArray()
                Return New Matice With {.M11 = C(0), .M12 = C(1), .M21 = C(2), .M22 = C(3), .OffsetX = C(4), .OffsetY = C(5)}
            End Function

            ''' <summary>This transform followed by the outer one.</summary>
            Public Function Krat(ByVal Vnejsi As Matice) As Matice
                Return New Matice With {
                    .M11 = M11 * Vnejsi.M11 + M12 * Vnejsi.M21, .M12 = M11 * Vnejsi.M12 + M12 * Vnejsi.M22,
                    .M21 = M21 * Vnejsi.M11 + M22 * Vnejsi.M21, .M22 = M21 * Vnejsi.M12 + M22 * Vnejsi.M22,
                    .OffsetX = OffsetX * Vnejsi.M11 + OffsetY * Vnejsi.M21 + Vnejsi.OffsetX,
                    .OffsetY = OffsetX * Vnejsi.M12 + OffsetY * Vnejsi.M22 + Vnejsi.OffsetY}
            End Function
        End Structure
    End Class

End Namespace
