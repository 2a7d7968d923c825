' Makes a value bold when it is numeric and greater than zero, and normal in every other case.
Imports System.Windows

Public Class FontWeightConverter
    Inherits common.ConvFunction

    Public Sub New()
        MyBase.New(Nothing, Nothing)
        MyBase.Funct = AddressOf BoldIfMoreThenZero
    End Sub

    Private Function BoldIfMoreThenZero(ByVal Value As Object) As FontWeight
        ' The null and numeric checks run first, so the late-bound comparison with zero only ever
        ' sees numbers.
        If Value IsNot Nothing AndAlso Microsoft.VisualBasic.IsNumeric(Value) AndAlso Value > 0 Then
            Return FontWeights.Bold
        Else
            Return FontWeights.Normal
        End If
    End Function

End Class
