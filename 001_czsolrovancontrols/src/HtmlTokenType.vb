''' <summary>
''' Token kinds for HTML scanning, from tag delimiters to text and end of input.
''' </summary>
Friend Enum HtmlTokenType
    OpeningTagStart
    ClosingTagStart
    TagEnd
    EmptyTagEnd
    EqualSign
    Name
    Atom
    Text
    Comment
    EOF
End Enum
