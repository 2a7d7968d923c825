''' <summary>
''' Příkaz s popiskem (další příkazy nabízené k přehledu).
''' </summary>
Public Class LabelCommand
    Public Property Label As String
    Public Property Command As ICommand
End Class
