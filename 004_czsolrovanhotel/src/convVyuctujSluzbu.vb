' Converter that is true only for a service that is not yet billed; if the check throws, it
' returns false.
Imports cz.solrovan.common

''' <summary>
''' Returns false instead of failing when JeVyuctovana cannot be read.
''' </summary>
Public Class convVyuctujSluzbu
    Inherits ConvFunction

    Public Sub New()
        MyBase.New(AddressOf ConvFunc)
    End Sub

    Private Shared Function ConvFunc(ByVal Sluzba As clsSluzba) As Boolean
        Try

            If Sluzba.JeVyuctovana Then Return False

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
