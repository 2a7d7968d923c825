' Builds a WPF FormattedText from a range of a FlowDocument while keeping each run's font, size,
' brush and decorations. GetRunsAndParagraphs walks the range and collects Runs clipped to the
' range, Paragraphs, and the text of TextBlocks held in InlineUIContainers. GetText and
' GetFormattedText both consume that same list, so their character offsets line up: a Run
' contributes its text and any other element contributes one newline. GetFormattedText creates the
' text with the document's base formatting, then overlays each run's formatting at a running
' offset.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Resources

Public Class GarmeNixTextRange

#Region " Private Shared Methods "
    ''' <summary>
    ''' Rozdělení FlowDocumentu na odstavce a spany
    ''' </summary>
    ''' <param name="StartPosition">Počáteční pozice</param>
    ''' <param name="EndPosition">Koncová pozice</param>
    Private Shared Function GetRunsAndParagraphs(ByVal StartPosition As TextPointer, ByVal EndPosition As TextPointer) As List(Of TextElement)
        Dim position As TextPointer = StartPosition
        Dim output As New List(Of TextElement)

        ' Each context position up to and including EndPosition is visited. An element is recorded
        ' only where the next symbol is its end, so elements appear in closing order: a
        ' paragraph's runs come first, then the paragraph itself, which becomes the newline after
        ' them.
        While (position IsNot Nothing) AndAlso (position.CompareTo(EndPosition) <= 0)
            ' Testing for ElementEnd counts each element once. A Run that starts before
            ' StartPosition but closes inside the range is still caught here, and ClipRun trims
            ' it.
            If position.GetPointerContext(LogicalDirection.Forward) = TextPointerContext.ElementEnd Then
                Dim run As Run = TryCast(position.Parent, Run)

                If run IsNot Nothing Then
                    output.Add(ClipRun(run, StartPosition, EndPosition))
                Else
                    Dim paragraph As Paragraph = TryCast(position.Parent, Paragraph)

                    If paragraph IsNot Nothing Then
                        output.Add(paragraph)
                    Else
                        Dim uiINline As InlineUIContainer = TryCast(position.Parent, InlineUIContainer)

                        If uiINline IsNot Nothing Then
                            Dim tb As TextBlock = TryCast(uiINline.Child, TextBlock)

                            If tb IsNot Nothing Then
                                ' The TextBlock's text becomes a new Run outside the document. Its
                                ' formatting therefore comes from property defaults, not from the
                                ' TextBlock.
                                output.Add(New Run(tb.Text))
                            End If
                        End If
                    End If
                End If
            End If

            ' GetNextContextPosition returns Nothing at the end of the content, which ends the
            ' loop even if EndPosition is never reached.
            position = position.GetNextContextPosition(LogicalDirection.Forward)
        End While

        ' A run that contains EndPosition closes after it, so only its part up to EndPosition is added.
        Dim endRun As Run = TryCast(EndPosition.Parent, Run)

        ' The comparisons are strict. With EndPosition at ContentEnd, the loop already met this
        ' run's end and added it. With EndPosition at ContentStart, none of the run lies in the
        ' range.
        If endRun IsNot Nothing AndAlso EndPosition.CompareTo(endRun.ContentStart) > 0 AndAlso EndPosition.CompareTo(endRun.ContentEnd) < 0 Then
            output.Add(ClipRun(endRun, StartPosition, EndPosition))
        End If

        Return output
    End Function

    ''' <summary>
    ''' Returns the run itself, or a copy with its formatting that holds only its text inside the range.
    ''' </summary>
    Private Shared Function ClipRun(ByVal run As Run, ByVal StartPosition As TextPointer, ByVal EndPosition As TextPointer) As Run
        ' A run lying wholly inside the range is returned as the original object, not a copy.
        If run.ContentStart.CompareTo(StartPosition) >= 0 AndAlso run.ContentEnd.CompareTo(EndPosition) <= 0 Then
            Return run
        End If

        ' Example: for a run "Hello world" with StartPosition just after "Hello ", the result is a
        ' new Run "world". Only the seven properties below are copied, the same seven that
        ' GetFormattedText applies.
        Dim clipStart As TextPointer = If(run.ContentStart.CompareTo(StartPosition) < 0, StartPosition, run.ContentStart)
        Dim clipEnd As TextPointer = If(run.ContentEnd.CompareTo(EndPosition) > 0, EndPosition, run.ContentEnd)
        Dim part As New Run(New TextRange(clipStart, clipEnd).Text)

        part.FontFamily = run.FontFamily
        part.FontStyle = run.FontStyle
        part.FontWeight = run.FontWeight
        part.FontSize = run.FontSize
        part.Foreground = run.Foreground
        part.FontStretch = run.FontStretch
        part.TextDecorations = run.TextDecorations

        Return part
    End Function

    ''' <summary>
    ''' Získání formátovaného textu ze zadaného dokumentu. 
    ''' -> Metoda by byla vhodnější do rozšující metody TextRange
    ''' </summary>
    ''' <param name="Doc">Dokument, ze kterého se má získat formátovaný text</param>
    Public Shared Function GetFormattedText(ByVal Doc As FlowDocument, ByVal StartPosition As TextPointer, ByVal EndPosition As TextPointer) As FormattedText
        ' Doc is not checked. It supplies the flow direction and the base typeface, size and brush
        ' used for any characters no run overrides.
        If StartPosition Is Nothing Then
            Throw New ArgumentNullException("StartPosition")
        End If
        If EndPosition Is Nothing Then
            Throw New ArgumentNullException("EndPosition")
        End If

        Dim ft As New FormattedText(GetText(StartPosition, EndPosition), System.Globalization.CultureInfo.CurrentCulture, Doc.FlowDirection, New Typeface(Doc.FontFamily, Doc.FontStyle, Doc.FontWeight, Doc.FontStretch), Doc.FontSize, Doc.Foreground)
        ' Offset example: a paragraph with runs "Ab" and "cde" gives ranges [0,2) and [2,5), then
        ' the paragraph adds Environment.NewLine.Length (two on Windows), so the next run starts
        ' at 7.
        Dim offset As Integer = 0

        ' This rebuilds the same element list that GetText used, so each run's offset and length
        ' fall on exactly the characters it contributed to the string.
        For Each element As TextElement In GetRunsAndParagraphs(StartPosition, EndPosition)
            Dim run As Run = TryCast(element, Run)

            If run IsNot Nothing Then
                Dim length As Integer = run.Text.Length

                ft.SetFontFamily(run.FontFamily, offset, length)
                ft.SetFontStyle(run.FontStyle, offset, length)
                ft.SetFontWeight(run.FontWeight, offset, length)
                ft.SetFontSize(run.FontSize, offset, length)
                ft.SetForegroundBrush(run.Foreground, offset, length)
                ft.SetFontStretch(run.FontStretch, offset, length)
                ft.SetTextDecorations(run.TextDecorations, offset, length)

                offset += length
            Else
                ' A non-Run element stands for the newline GetText appended for it, so the offset
                ' skips that many characters.
                offset += Environment.NewLine.Length
            End If
        Next

        Return ft
    End Function

    ''' <summary>
    ''' Získání formátovaného textu bez formátování. 
    ''' -> Metoda by byla vhodnější do rozšující metody TextRange
    ''' </summary>
    ''' <param name="StartPosition">Počáteční pozice</param>
    ''' <param name="EndPosition">Koncová pozice</param>
    Private Shared Function GetText(ByVal StartPosition As TextPointer, ByVal EndPosition As TextPointer)
        ' This mirrors the offset arithmetic in GetFormattedText. Changing what any element
        ' contributes here requires the same change there.
        Dim textBuilder As New System.Text.StringBuilder

        For Each element As TextElement In GetRunsAndParagraphs(StartPosition, EndPosition)
            Dim run As Run = TryCast(element, Run)
            textBuilder.Append(If(run Is Nothing, Environment.NewLine, run.Text))
        Next

        Return textBuilder.ToString
    End Function
#End Region

End Class
