' Declares a contract with only a read-only String Nazev property.
Imports System.Windows

Public Interface IProvozTerminal

    ReadOnly Property Nazev() As String

End Interface
