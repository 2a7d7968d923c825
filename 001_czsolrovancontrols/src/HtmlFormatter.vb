Imports Microsoft.Windows.Controls
Imports System.Windows.Documents

''' <summary>
''' Převod dat mezi textblockem a html ve stringu
''' </summary>
Public Class HtmlFormatter
    Implements ITextFormatter

    ''' <summary>
    ''' Saves the whole document range as XAML into memory, decodes the bytes as UTF-8, and passes
    ''' that string to HtmlFromXamlConverter, so the HTML is produced from WPF's XAML serialisation.
    ''' </summary>
    Public Function GetText(document As FlowDocument) As String Implements ITextFormatter.GetText
        Dim lTextRange = New TextRange(document.ContentStart, document.ContentEnd)
        Using lStream As New System.IO.MemoryStream()
            lTextRange.Save(lStream, System.Windows.DataFormats.Xaml)
            Return HtmlFromXamlConverter.ConvertXamlToHtml(System.Text.Encoding.UTF8.GetString(lStream.ToArray()))
        End Using
    End Function

    Public Sub SetText(document As FlowDocument, text As String) Implements ITextFormatter.SetText
        ' The conversion runs before the Try, so its errors propagate as they are. Only failures
        ' while loading the resulting XAML become an InvalidDataException, and that exception does
        ' not carry the original one.
        text = HtmlToXamlConverter.ConvertHtmlToXaml(text, False)
        Try
            ' The range spans the whole document, so the loaded content replaces everything in it.
            Dim lTextRange = New TextRange(document.ContentStart, document.ContentEnd)
            Using lStream As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(text))
                lTextRange.Load(lStream, System.Windows.DataFormats.Xaml)
            End Using
        Catch ex As Exception
            Throw New System.IO.InvalidDataException("Data nejsou ve správném HTML formátu.")
        End Try
    End Sub
End Class
