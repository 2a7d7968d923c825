' Collapses an element when the value as a string is Nothing or empty, and shows it otherwise.
Imports System.Windows

Public Class ConvVisibilityStringIsNullOrEmpty
    Inherits ConvFunction

    Public Sub New()
        MyBase.New(Function(retezec) IIf(String.IsNullOrEmpty(CStr(retezec)), Visibility.Collapsed, Visibility.Visible))
    End Sub
End Class
