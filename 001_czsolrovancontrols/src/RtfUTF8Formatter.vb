Imports Microsoft.Windows.Controls
Imports System.Windows.Documents

''' <summary>
''' Prevod mezi stringem obsahujicim text ve formatu RTF a textblockem
''' </summary>
Public Class RtfUTF8Formatter
    Implements ITextFormatter

    ''' <summary>
    ''' Saves the whole document as RTF and decodes the bytes with Encoding.Default, the same
    ''' encoding SetText uses to turn the string back into bytes.
    ''' </summary>
    Public Function GetText(document As FlowDocument) As String Implements ITextFormatter.GetText
        Dim lTextRange = New TextRange(document.ContentStart, document.ContentEnd)
        Using lStream As New System.IO.MemoryStream()
            lTextRange.Save(lStream, System.Windows.DataFormats.Rtf)
            Return System.Text.Encoding.Default.GetString(lStream.ToArray())
        End Using
    End Function

    Public Sub SetText(document As FlowDocument, text As String) Implements ITextFormatter.SetText
        Try
            ' Null or empty text clears all blocks and does not go through RTF loading.
            If String.IsNullOrEmpty(text) Then
                document.Blocks.Clear()
            Else
                ' Loading over the range from ContentStart to ContentEnd replaces the existing
                ' content. Malformed RTF makes Load throw, and the Catch rethrows that exception
                ' unchanged.
                Dim lTextRange = New TextRange(document.ContentStart, document.ContentEnd)
                Using lStream = New System.IO.MemoryStream(System.Text.Encoding.Default.GetBytes(text))
                    lTextRange.Load(lStream, System.Windows.DataFormats.Rtf)
                End Using
            End If
        Catch ex As Exception
            Throw

        End Try
    End Sub
End Class
