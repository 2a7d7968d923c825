' Pairs a name with an ICommand; both are set once in the constructor and exposed read-only, so a
' command can carry its label.
Imports System
Imports System.Windows.Input

Public Class clsGeneratedICommand
Private ReadOnly mNazev As String
Private ReadOnly mCommand As ICommand

Public Sub New(ByVal NazevParam As String, ByVal CommandParam As ICommand)
   Me.mNazev = NazevParam
   Me.mCommand = CommandParam
End Sub

Public ReadOnly Property Nazev As String
Get
Return Me.mNazev
End Get
End Property

Public ReadOnly Property Command As ICommand
Get
Return Me.mCommand
End Get
End Property

End Class
