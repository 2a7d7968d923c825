' Stand-in for the Extended WPF Toolkit's RichTextBox and ITextFormatter (namespace
' Microsoft.Windows.Controls), which no registry serves. The RichTextBox keeps its Text in step
' with its document through its TextFormatter, both ways.

Namespace Microsoft.Windows.Controls

    ''' <summary>Turns a FlowDocument into a string and back.</summary>
    Public Interface ITextFormatter
        Function GetText(ByVal document As System.Windows.Documents.FlowDocument) As String
        Sub SetText(ByVal document As System.Windows.Documents.FlowDocument, ByVal text As String)
    End Interface

    ''' <summary>Plain text, used while no TextFormatter is set.</summary>
    Public Class PlainTextFormatter
        Implements ITextFormatter

        Public Function GetText(ByVal document As System.Windows.Documents.FlowDocument) As String Implements ITextFormatter.GetText
            Return New System.Windows.Documents.TextRange(document.ContentStart, document.ContentEnd).Text
        End Function

        Public Sub SetText(ByVal document As System.Windows.Documents.FlowDocument, ByVal text As String) Implements ITextFormatter.SetText
            Dim Rozsah As New System.Windows.Documents.TextRange(document.ContentStart, document.ContentEnd)
            Rozsah.Text = If(text, "")
        End Sub
    End Class

    ''' <summary>A RichTextBox with a bindable Text kept in step with its Document.</summary>
    Public Class RichTextBox
        Inherits System.Windows.Controls.RichTextBox

        Private mPrepisuji As Boolean

        Public Shared ReadOnly TextProperty As DependencyProperty =
            DependencyProperty.Register("Text", GetType(String), GetType(RichTextBox),
                New FrameworkPropertyMetadata(String.Empty, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                              AddressOf Text_Changed, Nothing, True, System.Windows.Data.UpdateSourceTrigger.LostFocus))

        Public Property Text As String
            Get
                Return CStr(GetValue(TextProperty))
            End Get
            Set(ByVal value As String)
                SetValue(TextProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The default formatter here is PlainTextFormatter. The toolkit's own RichTextBox defaults
        ''' to its RTF formatter, so in this stub a bound Text carries plain text unless
        ''' TextFormatter is set.
        ''' </summary>
        Public Shared ReadOnly TextFormatterProperty As DependencyProperty =
            DependencyProperty.Register("TextFormatter", GetType(ITextFormatter), GetType(RichTextBox),
                New FrameworkPropertyMetadata(New PlainTextFormatter(), AddressOf TextFormatter_Changed))

        Public Property TextFormatter As ITextFormatter
            Get
                Return DirectCast(GetValue(TextFormatterProperty), ITextFormatter)
            End Get
            Set(ByVal value As ITextFormatter)
                SetValue(TextFormatterProperty, value)
            End Set
        End Property

        Public Sub New()
        End Sub

        Public Sub New(ByVal document As System.Windows.Documents.FlowDocument)
            MyBase.New(document)
        End Sub

        Private Shared Sub Text_Changed(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            DirectCast(d, RichTextBox).NactiText()
        End Sub

        Private Shared Sub TextFormatter_Changed(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            DirectCast(d, RichTextBox).NactiText()
        End Sub

        ''' <summary>Text to document.</summary>
        Private Sub NactiText()
            If mPrepisuji Then Return
            mPrepisuji = True
            Try
                If String.IsNullOrEmpty(Text) Then
                    Document.Blocks.Clear()
                Else
                    TextFormatter.SetText(Document, Text)
                End If
            Finally
                mPrepisuji = False
            End Try
        End Sub

        ''' <summary>Document to text, after every edit.</summary>
        Protected Overrides Sub OnTextChanged(ByVal e As System.Windows.Controls.TextChangedEventArgs)
            MyBase.OnTextChanged(e)
            If mPrepisuji Then Return
            mPrepisuji = True
            Try
                SetCurrentValue(TextProperty, TextFormatter.GetText(Document))
            Finally
                mPrepisuji = False
            End Try
        End Sub
    End Class

End Namespace
