' Inverse of the favourite check: maps a URL to Visible only when no entry in
' colOblibene.DejMojeOblibene has a URLOkna matching the URL's string form; the constructor passes
' Nothing to the base and then points Funct at the nested lookup.
Imports cz.solrovan.common
Imports cz.solrovan.utils
Imports System.Windows
Public Class ConvNeniVOblibenychVisibility
    Inherits cz.solrovan.common.ConvFunction

    Public Sub New()
        MyBase.New(Nothing)
        Dim Lookup As New NonFavoriteLookup
        Funct = AddressOf Lookup.ConvertObject
    End Sub

    Friend Class NonFavoriteLookup

        Public Function ConvertObject(ByVal value As Object) As Object
            Return IsNotFavoriteVisibility(DirectCast(value, clsISKAMURL))
        End Function

        Public Function IsNotFavoriteVisibility(ByVal URL As clsISKAMURL) As Object

            ' A Nothing URL also yields Collapsed, not Visible.
            If Not URL Is Nothing Then
                If colOblibene.DejMojeOblibene.Where(Function(x) x.URLOkna = URL.ToString).Count = 0 Then
                    Return Visibility.Visible
                End If
            End If
            Return Visibility.Collapsed

        End Function

    End Class

End Class
