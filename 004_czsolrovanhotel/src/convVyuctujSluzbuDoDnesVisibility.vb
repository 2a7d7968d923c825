' Converter that hides the control for one-off services and shows it for the others. It also hides
' the control if reading the service type throws.
Imports cz.solrovan.common
Imports System.Windows

Public Class convVyuctujSluzbuDoDnesVisibility
    Inherits ConvFunction

    Public Sub New()
        MyBase.New(AddressOf ConvFunc)
    End Sub

    ''' <summary>
    ''' Hiding on exception keeps the action invisible when the service type cannot be read.
    ''' </summary>
    Private Shared Function ConvFunc(ByVal Sluzba As clsSluzba) As Visibility
        Try

            If Sluzba.TypUbytovaciSluzby.Jednorazova Then Return Visibility.Collapsed

            Return Visibility.Visible

        Catch ex As Exception
            Return Visibility.Collapsed
        End Try
    End Function

End Class
