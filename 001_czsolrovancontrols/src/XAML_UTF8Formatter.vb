Imports Microsoft.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Markup

''' <summary>
''' Prevod mezi stringem obsahujicim logicka data ve formatu XML (XAML) a FlowDocumentem 
''' </summary>
Public Class XAML_UTF8Formatter
    Implements ITextFormatter

    ''' <summary>
    ''' Serialises the FlowDocument object itself with XamlWriter, including its document-level
    ''' properties, not just a text range, and decodes the result as UTF-8.
    ''' </summary>
    Public Function GetText(document As FlowDocument) As String Implements ITextFormatter.GetText
        Dim lTextRange = New TextRange(document.ContentStart, document.ContentEnd)
        Using lStream As New System.IO.MemoryStream()
            XamlWriter.Save(document, lStream)
            Return System.Text.Encoding.UTF8.GetString(lStream.ToArray())
        End Using
    End Function

    Public Sub SetText(document As FlowDocument, text As String) Implements ITextFormatter.SetText
        Try
            If String.IsNullOrEmpty(text) Then
                document.Blocks.Clear()
            Else
                Dim lDoc As FlowDocument
                ' Each "¤" is replaced by ";" before the text is encoded as UTF-8 and parsed.
                ' XamlReader.Load must return a FlowDocument, otherwise the assignment to lDoc
                ' throws, and the Catch rethrows that unchanged.
                Using lStream As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(text.Replace("¤", ";")))
                    lDoc = XamlReader.Load(lStream)

                    ' The target is emptied block by block instead of being replaced, so it keeps
                    ' its own document properties; only blocks are taken from the loaded document.
                    While document.Blocks.Count > 0
                        document.Blocks.Remove(document.Blocks.FirstBlock)
                    End While
                    ' Each block is removed from lDoc before it is added, because a WPF element
                    ' can belong to only one parent at a time. Always taking FirstBlock keeps the
                    ' original order.
                    While lDoc.Blocks.Count > 0
                        Dim lBlock = lDoc.Blocks.FirstBlock
                        lDoc.Blocks.Remove(lBlock)
                        document.Blocks.Add(lBlock)
                    End While
                End Using
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class
