' Builds a command from a URL made of ModulName, DialogName and the bound value stored under
' ParamName, in the forward direction only.
Imports System.Windows.Input

Public Class ConvUrlZobrazCommandID
    Inherits ConvFunction

    Public Property ModulName As String = "Jadro"
    Public Property DialogName As String = "Klient"
    Public Property ParamName As String = "ID"

    Sub New()
        MyBase.New(Nothing)
        Funct = New Func(Of Object, Object)(AddressOf DejCommand)
    End Sub

    Private Function DejCommand(Hodnota As Object) As ICommand
        ' AddValue's result is cast back to clsISKAMURL so that its ZobrazCommand can be returned.
        Return CType(clsISKAMURL.AddURL(ModulName, DialogName).AddValue(ParamName, Hodnota), clsISKAMURL).ZobrazCommand
    End Function

End Class
