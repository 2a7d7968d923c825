' Turns WPF FlowDocuments into tables, XAML strings, print jobs, in-memory XPS FixedDocuments, PDF
' files or bytes, and Word documents. The XPS routes share one pattern. A Package over a
' MemoryStream is registered in PackageStore under a random memorystream URI and wrapped in an
' XpsDocument. It is then filled from a GarmeNixPaginator built from the page size for the chosen
' orientation and OkrajeStranky. The PDF routes reopen that URI through PdfSharp.Xps and convert
' it to a file. The Word export walks blocks and inlines recursively and types into the active
' document's Selection, so formatting state is carried on the Selection from one call to the next.
Imports System.IO
Imports System.Text
Imports System.Printing
Imports System.Security.Cryptography
Imports System.Windows, System.Windows.Documents, System.Windows.Controls, System.Windows.Markup, System.Windows.Xps, System.Windows.Xps.Serialization, System.Windows.Xps.Packaging, System.IO.Packaging
Imports PdfSharp.Xps


Partial Public Class clsZpracovaniDokumentu
    ''' <summary>
    ''' Used as page margins for the paginators and as PagePadding when printing without a dialog;
    ''' 48 device-independent units at 96 per inch is half an inch on each side.
    ''' </summary>
    Public Shared ReadOnly OkrajeStranky As New System.Windows.Thickness(48)
    ''' <summary>
    ''' A4 in device-independent units: 210 mm / 25.4 * 96 ≈ 793.7 and 297 mm / 25.4 * 96 ≈ 1122.5.
    ''' </summary>
    Public Shared ReadOnly VelikostA4 As New Windows.Size(793.7, 1122.5)

    ''' <summary>
    ''' Turned into a font size by ConvVelikostPismaToDouble in DejFontSize.
    ''' </summary>
    Public Enum VelikostPisma
        Male = 0
        Stredni = 1
        Velke = 2
    End Enum
    ''' <summary>
    ''' Turned into a page size by ConvOrientaceStrankyToSize wherever a paginator is built here.
    ''' </summary>
    Public Enum OrientaceStranky
        NaVysku = 0
        NaSirku = 1
    End Enum
    ''' <summary>
    ''' Builds a table with PocetSloupcu columns and one row per array in Texty; each row gets as
    ''' many cells as its array has strings, independent of PocetSloupcu.
    ''' </summary>
    Public Shared Function VytvorTabulku(PocetSloupcu As Integer, Texty As List(Of String())) As System.Windows.Documents.Table
        Dim tab As New System.Windows.Documents.Table
        For a As Integer = 1 To PocetSloupcu
            tab.Columns.Add(New TableColumn)
        Next
        Dim TableRowGroup As New TableRowGroup
        tab.RowGroups.Add(TableRowGroup)
        For Each Sloupce As String() In Texty
            Dim tr As New TableRow()
            TableRowGroup.Rows.Add(tr)
            For Each Text As String In Sloupce
                ' A string wrapped in asterisks becomes bold without them: "*Sum*" gives bold
                ' "Sum", "**" gives an empty bold cell, and a lone "*" (length 1) stays plain
                ' text.
                If Text.StartsWith("*") And Text.EndsWith("*") And Text.Length > 1 Then
                    tr.Cells.Add(New TableCell(New Paragraph(New Bold(New Run(Text.Substring(1, Text.Length - 2))))))
                Else
                    tr.Cells.Add(New TableCell(New Paragraph(New Run(Text))))
                End If
            Next
        Next
        Return tab
    End Function
    ''' <summary>
    ''' Overload defaulting to the middle font size.
    ''' </summary>
    Public Shared Function DejFlowDocument() As System.Windows.Documents.FlowDocument
        Return DejFlowDocument(VelikostPisma.Stredni)
    End Function
    Public Shared Function DejFontSize(VelikostPisma As VelikostPisma) As Double
        ' Static keeps one converter for all calls; only the first argument is passed, so the
        ' converter must work without the other three.
        Static cnv As New ConvVelikostPismaToDouble()
        Return CDbl(cnv.Convert(VelikostPisma, Nothing, Nothing, Nothing))
    End Function
    Public Shared Function DejFlowDocument(VelikostPisma As VelikostPisma) As System.Windows.Documents.FlowDocument
        Dim Document As System.Windows.Documents.FlowDocument = New FlowDocument()
        ' Every document made here uses Segoe UI; only the size depends on VelikostPisma.
        Document.FontFamily = New Windows.Media.FontFamily("Segoe UI")
        Document.FontSize = DejFontSize(VelikostPisma)
        Return Document
    End Function
    ''' <summary>
    ''' Searches forward from Zacatek through context positions and returns the position where
    ''' Retezec starts, or Nothing once Konec is reached. A match must lie inside one text run, so
    ''' text split across runs (for example partly bold) is not found.
    ''' </summary>
    Public Shared Function najdiPrvniVyskyt(Zacatek As System.Windows.Documents.TextPointer, Konec As System.Windows.Documents.TextPointer, Retezec As String) As System.Windows.Documents.TextPointer
        Dim RozpracovanyPointer As TextPointer = Zacatek
        While Not RozpracovanyPointer Is Nothing
            ' Stops once the walk reaches or passes Konec; Konec must not be Nothing.
            If Konec.CompareTo(RozpracovanyPointer) <= 0 Then
                Return Nothing
            End If
            If RozpracovanyPointer.GetPointerContext(LogicalDirection.Forward) = TextPointerContext.Text Then
                ' GetTextInRun returns the rest of the run ahead of the pointer, so the offset
                ' counts from the pointer: in "abc def", "def" has IndexOf 4 and the pointer moves
                ' 4 symbols forward.
                Dim Run As String = RozpracovanyPointer.GetTextInRun(LogicalDirection.Forward)
                If Run.Contains(Retezec) Then
                    Return RozpracovanyPointer.GetPositionAtOffset(Run.IndexOf(Retezec))
                End If
            End If
            ' Jumps to the next element or run boundary, so each run is tested once.
            RozpracovanyPointer = RozpracovanyPointer.GetNextContextPosition(LogicalDirection.Forward)
        End While
        Return Nothing
    End Function
    ''' <summary>
    ''' Mirror of najdiPrvniVyskyt: walks backward from Konec and returns the start of the last
    ''' occurrence of Retezec before Zacatek is reached, with the same one-run limit.
    ''' </summary>
    Public Shared Function najdiPosledniVyskyt(Zacatek As System.Windows.Documents.TextPointer, Konec As System.Windows.Documents.TextPointer, Retezec As String) As System.Windows.Documents.TextPointer
        Dim RozpracovanyPointer As TextPointer = Konec
        While Not RozpracovanyPointer Is Nothing
            If RozpracovanyPointer.CompareTo(Zacatek) <= 0 Then
                Return Nothing
            End If
            If RozpracovanyPointer.GetPointerContext(LogicalDirection.Backward) = TextPointerContext.Text Then
                ' Backward text ends at the pointer, so the offset is negative: for run "abc def"
                ' (length 7) and "def", LastIndexOf is 4 and 4 - 7 = -3 moves back to the "d".
                Dim Run As String = RozpracovanyPointer.GetTextInRun(LogicalDirection.Backward)
                If Run.Contains(Retezec) Then
                    Return RozpracovanyPointer.GetPositionAtOffset(Run.LastIndexOf(Retezec) - Run.Length)
                End If
            End If
            RozpracovanyPointer = RozpracovanyPointer.GetNextContextPosition(LogicalDirection.Backward)
        End While
        Return Nothing
    End Function
    ''' <summary>
    ''' Deep copy made by writing the document to XAML and reading it back, so the result shares no
    ''' elements with Dokument and can be changed or paginated on its own.
    ''' </summary>
    Public Shared Function kopieDokumentu(ByVal Dokument As FlowDocument) As FlowDocument
        Dim ReturnValue As New FlowDocument
        Using stream As New MemoryStream()
            XamlWriter.Save(Dokument, stream)
            stream.Position = 0
            ReturnValue = CType(XamlReader.Load(stream), FlowDocument)
        End Using

        ' The copy always gets Segoe UI at size 11, whatever the source used.
        ReturnValue.FontFamily = New Windows.Media.FontFamily("Segoe UI")
        ReturnValue.FontSize = 11
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Empty or Nothing input yields a new empty document rather than a parse error.
    ''' </summary>
    Public Shared Function deserializujDokument(ByVal Retezec As String) As Windows.Documents.FlowDocument
        If String.IsNullOrEmpty(Retezec) Then
            Return New Windows.Documents.FlowDocument()
        End If
        ' Every "¤" in the string is turned into ";" before the XAML is parsed; the bytes are
        ' UTF-8, matching what serializujDokument decodes.
        Using MS As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(Retezec.Replace("¤", ";")))
            Return CType(XamlReader.Load(MS), FlowDocument)
        End Using
    End Function
    ''' <summary>
    ''' Same as deserializujDokument but for a FixedDocument root; the cast fails if the XAML holds
    ''' another root type.
    ''' </summary>
    Public Shared Function deserializujFixedDocument(ByVal Retezec As String) As Windows.Documents.FixedDocument
        If String.IsNullOrEmpty(Retezec) Then
            Return New Windows.Documents.FixedDocument()
        End If
        Using MS As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(Retezec.Replace("¤", ";")))
            Return CType(XamlReader.Load(MS), Windows.Documents.FixedDocument)

        End Using
    End Function
    ''' <summary>
    ''' Writes the document as XAML into memory and decodes it as UTF-8; no "¤" replacement happens
    ''' on this side.
    ''' </summary>
    Public Shared Function serializujDokument(ByVal Dokument As FlowDocument) As String
        Using ms As New MemoryStream
            XamlWriter.Save(Dokument, ms)
            Return Encoding.UTF8.GetString(ms.ToArray())

        End Using

    End Function
    ''' <summary>
    ''' Same XAML serialization for a single Table.
    ''' </summary>
    Public Shared Function serializujDokument(ByVal Dokument As Table) As String
        Using ms As New MemoryStream
            XamlWriter.Save(Dokument, ms)
            Return Encoding.UTF8.GetString(ms.ToArray())

        End Using

    End Function
    ''' <summary>
    ''' Same XAML serialization for a FixedDocument, readable again by deserializujFixedDocument.
    ''' </summary>
    Public Shared Function serializujDokument(ByVal Dokument As FixedDocument) As String
        Using ms As New MemoryStream
            XamlWriter.Save(Dokument, ms)
            Return Encoding.UTF8.GetString(ms.ToArray())

        End Using

    End Function
    ''' <summary>
    ''' Overload using Roos.GRS(10) as the job description.
    ''' </summary>
    Public Shared Sub TiskniFlowDocument(ByVal Dokument As FlowDocument, PtatSeNaPocetStranek As Boolean)
        TiskniFlowDocument(Dokument, PtatSeNaPocetStranek, Roos.GRS(10))
    End Sub
    Public Shared Sub TiskniFlowDocument(ByVal Dokument As FlowDocument, PtatSeNaPocetStranek As Boolean, Popis As String)
        ' Overload using a default paginator definition.
        TiskniFlowDocument(Dokument, PtatSeNaPocetStranek, Popis, New GarmeNixPaginator.definition)
    End Sub
    ''' <summary>
    ''' With PtatSeNaPocetStranek the user picks printer, copies and pages in a dialog; otherwise
    ''' the document goes straight to the default queue.
    ''' </summary>
    Public Shared Sub TiskniFlowDocument(ByVal Dokument As FlowDocument, PtatSeNaPocetStranek As Boolean, Popis As String, ByVal Def As GarmeNixPaginator.definition)
        Dim Tisk As Boolean = PtatSeNaPocetStranek
        If Tisk Then
            Dim PrintDialogNaPocetStranek As New Controls.PrintDialog()
            PrintDialogNaPocetStranek.UserPageRangeEnabled = True
            PrintDialogNaPocetStranek.PrintQueue = LocalPrintServer.GetDefaultPrintQueue()
            PrintDialogNaPocetStranek.PrintTicket = PrintDialogNaPocetStranek.PrintQueue.DefaultPrintTicket
            If PrintDialogNaPocetStranek.ShowDialog Then
                ' Copies are produced by looping, and the ticket is reset to one copy so the
                ' printer does not multiply each job again: 3 copies give 3 jobs of one copy each.
                Dim PocetKopii As Integer = CInt(PrintDialogNaPocetStranek.PrintTicket.CopyCount)
                PrintDialogNaPocetStranek.PrintTicket.CopyCount = 1
                If PrintDialogNaPocetStranek.PageRangeSelection = Controls.PageRangeSelection.AllPages Then
                    For i As Integer = 1 To PocetKopii
                        ' An XpsDocumentWriter accepts a single write, so a new one is made for
                        ' every job.
                        Dim XpsDocumentWriter As XpsDocumentWriter = PrintQueue.CreateXpsDocumentWriter(PrintDialogNaPocetStranek.PrintQueue)
                        ' This branch builds its paginator from Def as well, like the path that
                        ' prints without a dialog.
                        PrintDialogNaPocetStranek.PrintQueue.CurrentJobSettings.Description = Popis
                        Dim VybranyPaginator As New GarmeNixPaginator(Dokument, Def)
                        ' WriteAsync returns before the job is spooled.
                        XpsDocumentWriter.WriteAsync(VybranyPaginator, PrintDialogNaPocetStranek.PrintTicket)
                    Next
                Else
                    For i As Integer = 1 To PocetKopii
                        ' PageFrom and PageTo are 1-based and inclusive while Pages is 0-based,
                        ' hence ii - 1. Every page rebuilds the whole portrait FixedDocument
                        ' through VytvorFixedDocument, not from Def: pages 2 to 3 with 2 copies
                        ' mean 4 conversions and 4 single-page jobs.
                        For ii As Integer = PrintDialogNaPocetStranek.PageRange.PageFrom To PrintDialogNaPocetStranek.PageRange.PageTo
                            Dim XDocument As FixedDocument = VytvorFixedDocument(Dokument)
                            Dim XpsDocumentWriter As XpsDocumentWriter = PrintQueue.CreateXpsDocumentWriter(PrintDialogNaPocetStranek.PrintQueue)
                            XpsDocumentWriter.WriteAsync(XDocument.Pages(ii - 1), PrintDialogNaPocetStranek.PrintTicket)
                        Next
                    Next
                End If
            End If
        Else
            ' Works on a copy, so the caller's document keeps its own PagePadding; kopieDokumentu
            ' also resets the copy to Segoe UI at size 11.
            Dokument = clsZpracovaniDokumentu.kopieDokumentu(Dokument)
            Dokument.PagePadding = clsZpracovaniDokumentu.OkrajeStranky


            Dim PrintQueue As PrintQueue = LocalPrintServer.GetDefaultPrintQueue()
            Dim XpsDocumentWriter As XpsDocumentWriter = PrintQueue.CreateXpsDocumentWriter(PrintQueue)
            PrintQueue.CurrentJobSettings.Description = Popis
            'default
            Dim Ticket As PrintTicket = PrintQueue.DefaultPrintTicket

            Dim VybranyPaginator As New GarmeNixPaginator(Dokument, Def)
            ' Synchronous write with an empty PrintTicket.
            XpsDocumentWriter.Write(VybranyPaginator, New PrintTicket())
        End If
    End Sub
    ''' <summary>
    ''' Prints a prepared paginator through a dialog, with the orientation preset on the dialog's
    ''' ticket before it is shown.
    ''' </summary>
    Public Shared Sub TiskniPaginator(Paginator As GarmeNixPaginator, NazevDokumentu As String, PgOrientation As OrientaceStranky)
        Dim print = New Controls.PrintDialog()
        print.UserPageRangeEnabled = True
        If PgOrientation = OrientaceStranky.NaVysku Then
            print.PrintTicket.PageOrientation = PageOrientation.Portrait
        Else
            print.PrintTicket.PageOrientation = PageOrientation.Landscape
        End If
        ' Debug.Print is compiled only into debug builds; these lines compare the printable area
        ' with the paginator's page size.
        Debug.Print("Printable height: " & print.PrintableAreaHeight)
        Debug.Print("Printable width: " & print.PrintableAreaWidth)
        Debug.Print("Paginator height: " & Paginator.PageSize.Height)
        Debug.Print("Paginator width: " & Paginator.PageSize.Width)
        ' ShowDialog returns a nullable Boolean; comparing it with True treats Nothing as a
        ' cancel.
        If print.ShowDialog = True Then
            If print.PageRangeSelection = Controls.PageRangeSelection.UserPages Then
                ' Only a user-chosen range is copied onto the paginator; with all pages selected,
                ' its PageRange stays as it was.
                Paginator.PageRange = print.PageRange
            End If
            print.PrintDocument(Paginator, NazevDokumentu)
        End If

    End Sub
    Public Shared Sub TiskniPaginator(Paginator As GarmeNixPaginator, NazevDokumentu As String)
        TiskniPaginator(Paginator, NazevDokumentu, OrientaceStranky.NaVysku)
    End Sub

    ''' <summary>
    ''' Prints at once on the default printer, because PrintDocument is called without ShowDialog;
    ''' Dokument.Name serves as both NazevDokumentu and job description.
    ''' </summary>
    Public Shared Sub Tiskni(Dokument As System.Windows.Documents.FlowDocument)
        Dim VybranyPaginator As New GarmeNixPaginator(Dokument, New GarmeNixPaginator.definition With {.NazevDokumentu = Dokument.Name})
        Dim PrintDialog1 As New Controls.PrintDialog
        PrintDialog1.UserPageRangeEnabled = False
        PrintDialog1.PrintDocument(VybranyPaginator, Dokument.Name)
    End Sub
    ''' <summary>
    ''' Like the overload above, but Popis becomes the job description while NazevDokumentu stays
    ''' Dokument.Name.
    ''' </summary>
    Public Shared Sub Tiskni(Dokument As System.Windows.Documents.FlowDocument, Popis As String)
        Dim VybranyPaginator As New GarmeNixPaginator(Dokument, New GarmeNixPaginator.definition With {.NazevDokumentu = Dokument.Name})
        Dim PrintDialog1 As New Controls.PrintDialog
        PrintDialog1.UserPageRangeEnabled = False
        PrintDialog1.PrintDocument(VybranyPaginator, Popis)
    End Sub

    ''' <summary>
    ''' Portrait overload.
    ''' </summary>
    Public Shared Function Nahled(Dokument As System.Windows.Documents.FlowDocument, ByRef Paginator As GarmeNixPaginator, ByRef MS As MemoryStream) As Windows.Documents.FixedDocument
        Return Nahled(Dokument, OrientaceStranky.NaVysku, Paginator, MS)
    End Function
    ''' <summary>
    ''' Renders Dokument into an XPS package held in the caller's MS and returns its FixedDocument.
    ''' MS must be an open stream from the caller. If Paginator is Nothing, a new paginator is built
    ''' and handed back through the ByRef argument, so it can be printed later.
    ''' </summary>
    Public Shared Function Nahled(Dokument As System.Windows.Documents.FlowDocument, OrientaceStranky As OrientaceStranky, ByRef Paginator As GarmeNixPaginator, ByRef MS As MemoryStream) As Windows.Documents.FixedDocument
        Try


            Dim xpsPackageMemoryStream As Package = Package.Open(MS, FileMode.Create, FileAccess.ReadWrite)

            'select an appropriate pathURI
            Static Cinka As New Random
            ' Static Random per method: each call registers a new URI in the process-wide
            ' PackageStore, and AddPackage throws if that URI is already registered, so the number
            ' keeps calls apart.
            Dim pathUri As Uri = New Uri("memorystream://myXps" & Cinka.Next & ".xps")

            'Add package (based on memory stream) to the Package Store
            PackageStore.AddPackage(pathUri, xpsPackageMemoryStream)

            'create the wrapper XPSDocument
            Dim xpsDoc As New XpsDocument(xpsPackageMemoryStream, CompressionOption.SuperFast)

            'metadata
            xpsDoc.CoreDocumentProperties.Title = Dokument.Name
            xpsDoc.CoreDocumentProperties.Modified = System.DateTime.Now

            'tell XpsDocumentManager about the location
            xpsDoc.Uri = pathUri

            'create a serializer for writing to that document
            Dim xpsSm As XpsSerializationManager = New XpsSerializationManager(New XpsPackagingPolicy(xpsDoc), False)

            Dim ConvOrientaceStrankyToSize As New ConvOrientaceStrankyToSize
            ' An existing Paginator is reused as it is, so OrientaceStranky only takes effect when
            ' a new one is built.
            If Paginator Is Nothing Then
                Paginator = New GarmeNixPaginator(Dokument, New GarmeNixPaginator.definition() With {.PageSize = ConvOrientaceStrankyToSize.Convert(OrientaceStranky, Nothing, Nothing, Nothing), .Margins = OkrajeStranky, .TypZahlavi = GarmeNixPaginator.definition.TypZahlaviEnum.JednoRadkove})
            End If
            xpsSm.SaveAsXaml(Paginator)
            ' The paginator output is the first document of the sequence. GetDocument(True) loads
            ' it from the package, so the package has to stay registered and MS open while the
            ' result is in use.
            Return xpsDoc.GetFixedDocumentSequence.References(0).GetDocument(True)
        Catch ex As Exception
            ' Logs the error and rethrows with Throw, keeping the original stack trace.
            clsLogError.LogError(ex, "Vyhazuji dál")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same XPS rendering as Nahled, but with a local stream and a new paginator for the given
    ''' orientation on every call.
    ''' </summary>
    Public Shared Function VytvorFixedDocument(Dokument As System.Windows.Documents.FlowDocument, ByVal OrientaceStranky As OrientaceStranky) As Windows.Documents.FixedDocument
        Dim MS As New MemoryStream

            Dim xpsPackageMemoryStream As Package = Package.Open(MS, FileMode.Create, FileAccess.ReadWrite)

            'select an appropriate pathURI
            Static Cinka As New Random
            Dim pathUri As Uri = New Uri("memorystream://myXps" & Cinka.Next & ".xps")

            'Add package (based on memory stream) to the Package Store
            PackageStore.AddPackage(pathUri, xpsPackageMemoryStream)

            'create the wrapper XPSDocument
            Dim xpsDoc As New XpsDocument(xpsPackageMemoryStream, CompressionOption.SuperFast)

            'metadata
            xpsDoc.CoreDocumentProperties.Title = Dokument.Name
            xpsDoc.CoreDocumentProperties.Modified = System.DateTime.Now

            'tell XpsDocumentManager about the location
            xpsDoc.Uri = pathUri

            'create a serializer for writing to that document
            Dim xpsSm As XpsSerializationManager = New XpsSerializationManager(New XpsPackagingPolicy(xpsDoc), False)

            Dim ConvOrientaceStrankyToSize As New ConvOrientaceStrankyToSize
            Dim RegularniPaginator As New GarmeNixPaginator(Dokument, New GarmeNixPaginator.definition() With {.PageSize = ConvOrientaceStrankyToSize.Convert(OrientaceStranky, Nothing, Nothing, Nothing), .Margins = OkrajeStranky, .TypZahlavi = GarmeNixPaginator.definition.TypZahlaviEnum.JednoRadkove})
            xpsSm.SaveAsXaml(RegularniPaginator)
            Return xpsDoc.GetFixedDocumentSequence.References(0).GetDocument(True)


    End Function
    ''' <summary>
    ''' Portrait overload.
    ''' </summary>
    Public Shared Function VytvorFixedDocument(ByVal Dokument As System.Windows.Documents.FlowDocument) As Windows.Documents.FixedDocument
        Return VytvorFixedDocument(Dokument, OrientaceStranky.NaVysku)
    End Function
    ''' <summary>
    ''' Produces the document as PDF bytes. It renders the document to in-memory XPS, converts that
    ''' with PdfSharp.Xps to a temporary PDF file, reads the file back and deletes it. Any failure
    ''' is logged and gives Nothing.
    ''' </summary>
    Public Shared Function GenerujPDFNaWeb(ByVal Dokument As System.Windows.Documents.FlowDocument, OrientaceStranky As OrientaceStranky) As Byte()
        Dim MS As New MemoryStream
        Dim xpspackage As Package = Nothing
        Dim xpsDoc As System.Windows.Xps.Packaging.XpsDocument = Nothing
        Dim XpsModel As PdfSharp.Xps.XpsModel.XpsDocument = Nothing
        Dim cesta As String = Nothing
        Dim pathUri As Uri = Nothing
        Try
            'memory stream
            xpspackage = Package.Open(MS, FileMode.Create, FileAccess.ReadWrite)

            'create temporary NÁHODNZ path uri
            Static Cinka As New Random
            Dim ZderzeniPathUriToTempFile As Integer = Cinka.Next
            Dim StrKod As String = "memorystream://myXps" & ZderzeniPathUriToTempFile & ".xps"
            pathUri = New Uri(StrKod)

            'vychozi cesta pro ulozeni
            cesta = Directory.GetCurrentDirectory() & "\..\Data\SmlouvyWeb\" & ZderzeniPathUriToTempFile & ".pdf"

            'Add package (based on memory stream) to the Package Store
            PackageStore.AddPackage(pathUri, xpspackage)

            'create paginator
            Dim ConvOrientaceStrankyToSize As New ConvOrientaceStrankyToSize
            Dim RegularniPaginator As New GarmeNixPaginator(Dokument, New GarmeNixPaginator.definition() With {.PageSize = ConvOrientaceStrankyToSize.Convert(OrientaceStranky, Nothing, Nothing, Nothing), .Margins = OkrajeStranky, .TypZahlavi = GarmeNixPaginator.definition.TypZahlaviEnum.JednoRadkove})

            'create the wrapper XPSDocument
            xpsDoc = New System.Windows.Xps.Packaging.XpsDocument(xpspackage, CompressionOption.SuperFast, StrKod)

            'metadata
            xpsDoc.CoreDocumentProperties.Title = Dokument.Name
            xpsDoc.CoreDocumentProperties.Modified = System.DateTime.Now

            'tell XpsDocumentManager about the location
            xpsDoc.Uri = pathUri

            'create a serializer for writing to that document
            Dim xpsSm As Xps.XpsDocumentWriter = System.Windows.Xps.Packaging.XpsDocument.CreateXpsDocumentWriter(xpsDoc)
            xpsSm.Write(RegularniPaginator)

            ' PdfSharp opens the XPS through pathUri, which resolves only while the package is
            ' registered in PackageStore.
            XpsModel = PdfSharp.Xps.XpsModel.XpsDocument.Open(pathUri)
            PdfSharp.Xps.XpsConverter.Convert(XpsModel, cesta, 0)
            ' If the converter wrote no file, the method falls through to Return Nothing.
            If File.Exists(cesta) Then
                Dim fs As New FileStream(cesta, FileMode.Open, FileAccess.Read)
                Dim br As New BinaryReader(fs)
                Try
                    ' Convert.ToInt32 throws OverflowException for a file longer than
                    ' Int32.MaxValue bytes; the inner Catch rethrows it and the outer Catch logs
                    ' it, giving Nothing.
                    Return br.ReadBytes(Convert.ToInt32((fs.Length)))
                Catch ex As Exception
                    Throw ex
                Finally
                    br.Close()
                    fs.Close()
                End Try
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
        Finally
            ' Finally runs after the bytes have been read and returned. The XPS model opened
            ' through pathUri is closed before the package is removed and closed, and the
            ' temporary PDF is deleted after success and failure alike.
            If Not XpsModel Is Nothing Then
                XpsModel.Close()
            End If
            If Not pathUri Is Nothing Then
                PackageStore.RemovePackage(pathUri)
            End If
            If Not xpspackage Is Nothing Then
                xpspackage.Close()
            End If
            MS.Close()
            MS.Flush()
            If Not String.IsNullOrEmpty(cesta) And File.Exists(cesta) Then File.Delete(cesta)
        End Try
        Return Nothing


    End Function
    ''' <summary>
    ''' Portrait overload; no return type is declared, so the bytes come back as Object.
    ''' </summary>
    Public Shared Function GenerujPDFNaWeb(ByVal Dokument As System.Windows.Documents.FlowDocument)
        Return GenerujPDFNaWeb(Dokument, OrientaceStranky.NaVysku)
    End Function
    ''' <summary>
    ''' Writes the document as a PDF named PathWithName plus ".pdf", optionally signed with a
    ''' certificate found by subject name in the current user's store.
    ''' </summary>
    Public Shared Function GenerujPDF(ByVal Dokument As System.Windows.Documents.FlowDocument, OrientaceStranky As OrientaceStranky, PathWithName As String, Spodpisem As Boolean, Optional ByVal NazevCertifikatu As String = "")

        Dim MS As New MemoryStream
        Dim xpspackage As Package = Nothing
        Dim xpsDoc As System.Windows.Xps.Packaging.XpsDocument = Nothing
        Dim XpsModel As PdfSharp.Xps.XpsModel.XpsDocument = Nothing
        Dim Cesta As String = Nothing
        Dim CestaSpodpis As String = ""
        Dim pathUri As Uri = Nothing
        ' Without a certificate name no signing is attempted, whatever Spodpisem says.
        If NazevCertifikatu Is Nothing OrElse NazevCertifikatu = "" Then Spodpisem = False
        Try
            'memory stream
            xpspackage = Package.Open(MS, FileMode.Create, FileAccess.ReadWrite)

            'create temporary NÁHODNZ path uri
            Static Cinka As New Random
            Dim ZderzeniPathUriToTempFile As Integer = Cinka.Next
            Dim StrKod As String = "memorystream://myXps" & ZderzeniPathUriToTempFile & ".xps"
            pathUri = New Uri(StrKod)

            'UI must set a path adress and name of a file


            'Add package (based on memory stream) to the Package Store
            PackageStore.AddPackage(pathUri, xpspackage)

            ' When signing, the unsigned PDF goes to a side file and the signed one takes the
            ' plain name: PathWithName "doc" gives "doc_.pdf" and "doc.pdf".
            If Spodpisem Then
                Cesta = PathWithName & "_.pdf"
                CestaSpodpis = PathWithName & ".pdf"
            Else
                Cesta = PathWithName & ".pdf"
            End If



            'create paginator
            Dim ConvOrientaceStrankyToSize As New ConvOrientaceStrankyToSize
            Dim RegularniPaginator As New GarmeNixPaginator(Dokument, New GarmeNixPaginator.definition() With {.PageSize = ConvOrientaceStrankyToSize.Convert(OrientaceStranky, Nothing, Nothing, Nothing), .Margins = OkrajeStranky, .TypZahlavi = GarmeNixPaginator.definition.TypZahlaviEnum.JednoRadkove})

            'create the wrapper XPSDocument
            xpsDoc = New System.Windows.Xps.Packaging.XpsDocument(xpspackage, CompressionOption.SuperFast, StrKod)

            'metadata
            xpsDoc.CoreDocumentProperties.Title = Dokument.Name
            xpsDoc.CoreDocumentProperties.Modified = System.DateTime.Now

            'tell XpsDocumentManager about the location
            xpsDoc.Uri = pathUri

            'create a serializer for writing to that document
            Dim xpsSm As Xps.XpsDocumentWriter = System.Windows.Xps.Packaging.XpsDocument.CreateXpsDocumentWriter(xpsDoc)
            xpsSm.Write(RegularniPaginator)


            XpsModel = PdfSharp.Xps.XpsModel.XpsDocument.Open(pathUri)

            PdfSharp.Xps.XpsConverter.Convert(XpsModel, Cesta, 0)

            If Spodpisem Then
                If File.Exists(Cesta) Then
                    ' The unsigned PDF is read through fs and passed to PdfSign.PDF.SignHashed
                    ' together with the first certificate found; the output goes to CestaSpodpis.
                    Using fs As New FileStream(Cesta, FileMode.Open, FileAccess.Read)
                        ' The parameterless X509Store is the current user's personal (My) store.
                        Dim CertificatesCollTemp As New X509Certificates.X509Store() 'CurrentUser
                        CertificatesCollTemp.Open(X509Certificates.OpenFlags.MaxAllowed)
                        ' validOnly True keeps only valid certificates; Item(0) takes the first
                        ' match and throws when none is found, which ends in the Catch.
                        Dim CertificateColl As X509Certificates.X509Certificate2Collection = CertificatesCollTemp.Certificates.Find(X509Certificates.X509FindType.FindBySubjectName, NazevCertifikatu, True)
                        CertificatesCollTemp.Close()
                        'to flaga kdyz chci podepsat
                        PdfSign.PDF.SignHashed(fs, CestaSpodpis, CertificateColl.Item(0), "", "", False)
                        fs.Close()
                    End Using

                End If
            End If
        Catch ex As Exception
            ' The error is logged and rethrown, so the caller knows that no PDF was written.
            clsLogError.LogError(ex)
            Throw
        Finally
            If Not XpsModel Is Nothing Then
                XpsModel.Close()
            End If
            If Not pathUri Is Nothing Then
                PackageStore.RemovePackage(pathUri)
            End If
            If Not xpspackage Is Nothing Then
                xpspackage.Close()
            End If
            MS.Close()
            MS.Flush()
            ' The unsigned side file is deleted only when signing, and it is deleted after a
            ' failed signature too; an unsigned export keeps its file.
            If Not String.IsNullOrEmpty(Cesta) And File.Exists(Cesta) And Spodpisem Then File.Delete(Cesta)
        End Try
        Return Nothing


    End Function
    ''' <summary>
    ''' Portrait overload.
    ''' </summary>
    Public Shared Function GenerujPDF(ByVal Dokument As System.Windows.Documents.FlowDocument, ByVal PathWithName As String, SPodpisem As Boolean, Optional ByVal NazevCertifikatu As String = "") As Byte()
        Return DirectCast(GenerujPDF(Dokument, OrientaceStranky.NaVysku, PathWithName, SPodpisem, NazevCertifikatu), Byte())
    End Function
    ''' <summary>
    ''' Lets the user pick a folder; returns Nothing unless the dialog is confirmed with OK.
    ''' </summary>
    Public Shared Function DejDirectoryPath() As String
        Dim FolderBrowseDlg As New System.Windows.Forms.FolderBrowserDialog()
        Dim dlgResult As System.Windows.Forms.DialogResult = FolderBrowseDlg.ShowDialog()
        If dlgResult <> Windows.Forms.DialogResult.OK Then
            Return Nothing
        Else
            Return FolderBrowseDlg.SelectedPath
        End If
    End Function
    ''' <summary>
    ''' Builds a sample FlowDocument: bold and plain text, a right-aligned numbered list, a
    ''' paragraph, and a table of two rows and three columns. It types the sample into a new Word
    ''' document through zpracujBloky, saves a .docx, exports a PDF and opens the .docx. Dokument is
    ''' ByVal, so replacing it leaves the caller's variable untouched.
    ''' </summary>
    Public Shared Sub FlowDocumentToDocx(ByVal Dokument As FlowDocument)
        Dim Paragraf As New Windows.Documents.Paragraph
        Paragraf.Inlines.Add(New Bold(New Run("Some bold text in the paragraph.")))
        Paragraf.Inlines.Add(New Run(" Some text that is not bold."))
        Paragraf.FontFamily = New Windows.Media.FontFamily("Arial")
        Paragraf.FontSize = 32
        Dokument = New FlowDocument
        Dokument.Blocks.Add(Paragraf)

        Dim Seznam As New Windows.Documents.List()
        Seznam.MarkerStyle = TextMarkerStyle.Decimal
        Seznam.ListItems.Add(New ListItem(New Paragraph(New Run("První odrážka"))))
        Seznam.ListItems.Add(New ListItem(New Paragraph(New Run("Druhá odrážka"))))
        Seznam.ListItems.Add(New ListItem(New Paragraph(New Run("Třetí odrážka"))))
        Seznam.TextAlignment = TextAlignment.Right
        Dokument.Blocks.Add(Seznam)


        Dokument.Blocks.Add(New Paragraph(New Run("Text za seznamem")))

        Dim tabulka As New Table
        tabulka.Columns.Add(New TableColumn)
        tabulka.Columns.Add(New TableColumn)
        tabulka.Columns.Add(New TableColumn)
        Dim RowGroup As New TableRowGroup

        Dim Radek As New TableRow
        Radek.Cells.Add(New TableCell With {.TextAlignment = TextAlignment.Center})
        Radek.Cells.Add(New TableCell With {.TextAlignment = TextAlignment.Center})
        Radek.Cells.Add(New TableCell With {.TextAlignment = TextAlignment.Center})
        Radek.Cells(0).Blocks.Add(New Paragraph(New Run("1. sloupec")))
        Radek.Cells(1).Blocks.Add(New Paragraph(New Run("2. sloupec")))
        Radek.Cells(2).Blocks.Add(New Paragraph(New Run("3. sloupec")))
        RowGroup.Rows.Add(Radek)

        Dim Radek2 As New TableRow
        Radek2.Cells.Add(New TableCell())
        Radek2.Cells.Add(New TableCell())
        Radek2.Cells.Add(New TableCell())
        Radek2.Cells(0).Blocks.Add(New Paragraph(New Run("Ing.")))
        Radek2.Cells(1).Blocks.Add(New Paragraph(New Run("Jan")))
        Radek2.Cells(2).Blocks.Add(New Paragraph(New Run("Novák")))
        RowGroup.Rows.Add(Radek2)
        tabulka.RowGroups.Add(RowGroup)

        Dokument.Blocks.Add(tabulka)

        Dim oseWord As Microsoft.Office.Interop.Word.Application = Nothing
        Dim Dokument2 As Microsoft.Office.Interop.Word.Document = Nothing
        Try
            oseWord = New Microsoft.Office.Interop.Word.Application
            ' Documents.Add makes the new document active, and zpracujBloky writes through
            ' App.Selection and App.ActiveDocument, so the text lands in this document.
            Dokument2 = oseWord.Documents.Add()
            zpracujBloky(Dokument.Blocks, oseWord)

            'ted vytvorim soubor
            Dokument2.SaveAs2(FileName:="c:\\test.docx")


            ' Exports the whole document to PDF optimized for print, without opening it, with
            ' document properties, Word bookmarks and structure tags, and not as PDF/A.
            Dokument2.ExportAsFixedFormat("c:\\test.pdf", Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF, False, Microsoft.Office.Interop.Word.WdExportOptimizeFor.wdExportOptimizeForPrint, Microsoft.Office.Interop.Word.WdExportRange.wdExportAllDocument, 0, 0, Microsoft.Office.Interop.Word.WdExportItem.wdExportDocumentContent, True, True, Microsoft.Office.Interop.Word.WdExportCreateBookmarks.wdExportCreateWordBookmarks, True, True, False)
            Process.Start("c:\\test.docx")
        Finally
            ' Closing the document and quitting Word in Finally keeps Word from running on after
            ' an error; Quit(False) discards unsaved changes.
            If Not Dokument2 Is Nothing Then
                Dokument2.Close()
            End If
            If Not oseWord Is Nothing Then
                oseWord.Quit(False, Microsoft.Office.Interop.Word.WdOriginalFormat.wdWordDocument)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Entry point: paragraphs may start new Word paragraphs from the first block on.
    ''' </summary>
    Private Shared Sub zpracujBloky(ByVal Bloky As BlockCollection, ByVal App As Microsoft.Office.Interop.Word.Application)
        zpracujBloky(Bloky, App, True)
    End Sub
    ''' <summary>
    ''' Walks the blocks depth first: a paragraph starts a new Word paragraph (when NovyOdstavec),
    ''' takes its alignment and types its inlines; lists, sections and table cells are walked the
    ''' same way.
    ''' </summary>
    Private Shared Sub zpracujBloky(ByVal Bloky As BlockCollection, ByVal App As Microsoft.Office.Interop.Word.Application, ByVal NovyOdstavec As Boolean)
        ' Blocks of other types are skipped, and NovyOdstavec is passed on unchanged at every
        ' level.
        For Each Blok As Block In Bloky
            If TypeOf Blok Is Paragraph Then
                If NovyOdstavec Then vlozeniNovehoOdstavce(App)
                ' The alignment is set after the new paragraph exists, so it applies to that
                ' paragraph and leaves the previous one as it was.
                App.Selection.ParagraphFormat.Alignment = Zarovnani(Blok.TextAlignment)
                zpracujInliny(CType(Blok, Paragraph).Inlines, App)
            ElseIf TypeOf Blok Is List Then
                For Each Polozka As ListItem In CType(Blok, List).ListItems
                    zpracujBloky(Polozka.Blocks, App, NovyOdstavec)
                Next
            ElseIf TypeOf Blok Is Section Then
                zpracujBloky(CType(Blok, Section).Blocks, App, NovyOdstavec)
            ElseIf TypeOf Blok Is Table Then
                ' Cells are visited row by row across all row groups; their paragraphs follow one
                ' another in Word with no Word table around them.
                For Each Bunka As TableCell In CType(Blok, Table).RowGroups.SelectMany(Function(g) g.Rows).SelectMany(Function(r) r.Cells)
                    zpracujBloky(Bunka.Blocks, App, NovyOdstavec)
                Next
            End If
        Next
    End Sub
    Private Shared Sub vlozeniNovehoOdstavce(ByVal App As Microsoft.Office.Interop.Word.Application)
        ' A fresh document holds one empty paragraph with Content.End = 1; in that case nothing is
        ' inserted, so the output does not begin with a blank line.
        If App.ActiveDocument.Paragraphs.Count = 1 AndAlso App.ActiveDocument.Content.End = 1 Then
        Else
            App.Selection.TypeParagraph()
        End If
    End Sub
    ''' <summary>
    ''' Maps WPF alignment onto Word alignment; any other value falls back to left.
    ''' </summary>
    Private Shared Function Zarovnani(ByVal Kam As TextAlignment) As Microsoft.Office.Interop.Word.WdParagraphAlignment
        Select Case Kam
            Case TextAlignment.Center
                Return Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphCenter
            Case TextAlignment.Justify
                Return Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphJustify
            Case TextAlignment.Left
                Return Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphLeft
            Case TextAlignment.Right
                Return Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphRight
            Case Else 'nemelo by nastat
                Return Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphLeft
        End Select
    End Function
    ''' <summary>
    ''' Types inlines at the Selection. Each formatting wrapper switches the Selection font flag on,
    ''' recurses and then restores the saved value, so nested wrappers restore the outer state: Bold
    ''' inside Bold stays bold until the outer Bold ends.
    ''' </summary>
    Private Shared Sub zpracujInliny(ByVal Inliny As InlineCollection, ByVal App As Microsoft.Office.Interop.Word.Application)
        For Each RozpracovanyInline As Inline In Inliny
            ' Select Case compares exact types, so a subclass of these types matches no case and
            ' is skipped.
            Select Case RozpracovanyInline.GetType
                Case GetType(Bold)
                    Dim RozpracovanyBold As Bold = CType(RozpracovanyInline, Bold)
                    ' Word reports its font flags as Integers, so the previous state is kept as an
                    ' Integer and written back after the children.
                    Dim idObnovy As Integer = App.Selection.Font.Bold 'spravne
                    App.Selection.Font.Bold = True
                    zpracujInliny(RozpracovanyBold.Inlines, App)
                    App.Selection.Font.Bold = idObnovy
                Case GetType(Hyperlink)


                Case GetType(Italic)
                    Dim RozpracovanyItalic As Italic = CType(RozpracovanyInline, Italic)
                    Dim idObnovy As Integer = App.Selection.Font.Italic 'spravne
                    App.Selection.Font.Italic = True
                    zpracujInliny(RozpracovanyItalic.Inlines, App)
                    App.Selection.Font.Italic = idObnovy
                Case GetType(Run)
                    Dim RozpracovanyRun As Run = CType(RozpracovanyInline, Run)
                    ' The typed text is selected so it gets the run's own size and font name; the
                    ' selection then collapses to the end of the document, so the next inline
                    ' follows it.
                    Dim start As Integer = App.Selection.Start
                    App.Selection.TypeText(RozpracovanyRun.Text)
                    App.Selection.SetRange(start, App.Selection.End)
                    App.Selection.Range.Font.Size = CSng(RozpracovanyRun.FontSize)
                    App.Selection.Range.Font.Name = RozpracovanyRun.FontFamily.FamilyNames.First.Value
                    App.Selection.SetRange(App.ActiveDocument.Content.End, App.ActiveDocument.Content.End)
                Case GetType(Span)
                    Dim RozpracovanySpan As Span = CType(RozpracovanyInline, Span)
                    zpracujInliny(RozpracovanySpan.Inlines, App)
                Case GetType(Underline)
                    Dim RozpracovanyUnderline As Underline = CType(RozpracovanyInline, Underline)
                    ' Same save, set, recurse and restore steps as for Bold.
                    Dim idObnovy As Integer = App.Selection.Font.Underline
                    App.Selection.Font.Underline = True
                    zpracujInliny(RozpracovanyUnderline.Inlines, App)
                    App.Selection.Font.Underline = idObnovy
                Case GetType(InlineUIContainer)

                Case GetType(LineBreak)
                    ' A vertical tab is Word's manual line break, so a WPF LineBreak stays within
                    ' the current paragraph.
                    App.Selection.TypeText(vbVerticalTab)
            End Select
        Next
    End Sub

End Class
