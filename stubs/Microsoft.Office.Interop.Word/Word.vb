' Stand-in for Microsoft.Office.Interop.Word (Word's COM interop), which no registry serves and
' which needs Word itself. The calls that clsZpracovaniDokumentu makes run against a plain
' in-memory document (typed text, selection, paragraph count); nothing pretends to be Word:
' SaveAs2 and ExportAsFixedFormat write no file.

Namespace Microsoft.Office.Interop.Word

    Public Enum WdExportFormat
        wdExportFormatPDF = 17
    End Enum

    Public Enum WdExportOptimizeFor
        wdExportOptimizeForPrint = 0
    End Enum

    Public Enum WdExportRange
        wdExportAllDocument = 0
    End Enum

    Public Enum WdExportItem
        wdExportDocumentContent = 0
    End Enum

    Public Enum WdExportCreateBookmarks
        wdExportCreateWordBookmarks = 2
    End Enum

    Public Enum WdOriginalFormat
        wdWordDocument = 0
    End Enum

    Public Enum WdParagraphAlignment
        wdAlignParagraphLeft = 0
        wdAlignParagraphCenter = 1
        wdAlignParagraphRight = 2
        wdAlignParagraphJustify = 3
    End Enum

    Public Class Application
        Private ReadOnly mDocuments As New Documents(Me)

        Public ReadOnly Property Documents As Documents
            Get
                Return mDocuments
            End Get
        End Property

        Public Property ActiveDocument As Document
        Public ReadOnly Property Selection As New Selection(Me)

        ''' <summary>
        ''' SaveChanges is ignored and every document is dropped unsaved, whereas Word can save them
        ''' before it quits.
        ''' </summary>
        Public Sub Quit(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal OriginalFormat As Object = Nothing, Optional ByVal RouteDocument As Object = Nothing)
            mDocuments.Clear()
            ActiveDocument = Nothing
        End Sub
    End Class

    Public Class Documents
        Inherits List(Of Document)
        Private ReadOnly mApp As Application

        Friend Sub New(ByVal App As Application)
            mApp = App
        End Sub

        ''' <summary>
        ''' Template and the other arguments are ignored, so the new document always starts empty.
        ''' </summary>
        Public Overloads Function Add(Optional ByVal Template As Object = Nothing, Optional ByVal NewTemplate As Object = Nothing, Optional ByVal DocumentType As Object = Nothing, Optional ByVal Visible As Object = Nothing) As Document
            Dim D As New Document(mApp)
            MyBase.Add(D)
            mApp.ActiveDocument = D
            mApp.Selection.SetRange(0, 0)
            Return D
        End Function
    End Class

    ''' <summary>A document: its text, paragraphs separated by vbCr, ending in a paragraph mark.</summary>
    Public Class Document
        Private ReadOnly mApp As Application
        Friend ReadOnly Text As New Text.StringBuilder()

        Friend Sub New(ByVal App As Application)
            mApp = App
        End Sub

        Public ReadOnly Property Content As Range
            Get
                ' Formatting set on this Range's Font or ParagraphFormat lands on a new object and
                ' reaches no text, whereas in Word it formats the document content.
                Return New Range(0, Text.Length + 1)
            End Get
        End Property

        Public ReadOnly Property Paragraphs As Paragraphs
            Get
                Return New Paragraphs(Text.ToString().Split(ChrW(13)).Length)
            End Get
        End Property

        Public Sub SaveAs2(Optional ByVal FileName As Object = Nothing, Optional ByVal FileFormat As Object = Nothing)
        End Sub

        Public Sub ExportAsFixedFormat(ByVal OutputFileName As String, ByVal ExportFormat As WdExportFormat, Optional ByVal OpenAfterExport As Boolean = False,
                                       Optional ByVal OptimizeFor As WdExportOptimizeFor = WdExportOptimizeFor.wdExportOptimizeForPrint,
                                       Optional ByVal Range As WdExportRange = WdExportRange.wdExportAllDocument, Optional ByVal From As Integer = 1, Optional ByVal [To] As Integer = 1,
                                       Optional ByVal Item As WdExportItem = WdExportItem.wdExportDocumentContent, Optional ByVal IncludeDocProps As Boolean = False,
                                       Optional ByVal KeepIRM As Boolean = True, Optional ByVal CreateBookmarks As WdExportCreateBookmarks = WdExportCreateBookmarks.wdExportCreateWordBookmarks,
                                       Optional ByVal DocStructureTags As Boolean = True, Optional ByVal BitmapMissingFonts As Boolean = True, Optional ByVal UseISO19005_1 As Boolean = False,
                                       Optional ByVal FixedFormatExtClassPtr As Object = Nothing)
        End Sub

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal OriginalFormat As Object = Nothing, Optional ByVal RouteDocument As Object = Nothing)
            mApp.Documents.Remove(Me)
            ' Even if other documents stay open, ActiveDocument is left Nothing here, whereas Word
            ' makes another open document active.
            If mApp.ActiveDocument Is Me Then mApp.ActiveDocument = Nothing
        End Sub
    End Class

    Public Class Paragraphs
        Friend Sub New(ByVal Count As Integer)
            Me.Count = Count
        End Sub
        Public ReadOnly Property Count As Integer
    End Class

    Public Class Font
        Public Property Bold As Integer
        Public Property Italic As Integer
        Public Property Underline As Integer
        Public Property Size As Single
        Public Property Name As String
    End Class

    Public Class ParagraphFormat
        Public Property Alignment As WdParagraphAlignment
    End Class

    Public Class Range
        Friend Sub New(ByVal Start As Integer, ByVal [End] As Integer)
            Me.Start = Start
            Me.End = [End]
        End Sub
        Public Property Start As Integer
        Public Property [End] As Integer
        Public ReadOnly Property Font As New Font()
        Public ReadOnly Property ParagraphFormat As New ParagraphFormat()
    End Class

    ''' <summary>The insertion point or selected text of the active document.</summary>
    Public Class Selection
        Private ReadOnly mApp As Application

        Friend Sub New(ByVal App As Application)
            mApp = App
        End Sub

        Public Property Start As Integer
        Public Property [End] As Integer
        ''' <summary>
        ''' Font and ParagraphFormat only hold what is set; TypeText ignores them, whereas Word
        ''' applies them to the text typed next.
        ''' </summary>
        Public ReadOnly Property Font As New Font()
        Public ReadOnly Property ParagraphFormat As New ParagraphFormat()

        Public ReadOnly Property Range As Range
            Get
                Return New Range(Start, [End])
            End Get
        End Property

        Public Sub SetRange(ByVal Start As Integer, ByVal [End] As Integer)
            Dim Delka As Integer = If(mApp.ActiveDocument Is Nothing, 0, mApp.ActiveDocument.Text.Length)
            Me.Start = Math.Max(0, Math.Min(Start, Delka))
            Me.End = Math.Max(Me.Start, Math.Min([End], Delka))
        End Sub

        ''' <summary>Replaces the selection with the text and leaves the insertion point after it.</summary>
        Public Sub TypeText(ByVal Text As String)
            Dim Dokument As Document = mApp.ActiveDocument
            SetRange(Start, [End])
            Dokument.Text.Remove(Start, [End] - Start)
            Dokument.Text.Insert(Start, Text)
            Start += Text.Length
            [End] = Start
        End Sub

        Public Sub TypeParagraph()
            TypeText(ChrW(13))
        End Sub
    End Class

End Namespace
