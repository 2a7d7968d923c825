' Maps a URL to Visible when any entry in colOblibene.DejMojeOblibene has a URLOkna equal to the
' URL's string form, and to Collapsed otherwise; the constructor passes Nothing to the base and
' then points Funct at the nested lookup's method.
Imports cz.solrovan.common
Imports cz.solrovan.utils
Imports System.Windows
Public Class ConvJeVOblibenychVisibility
    Inherits cz.solrovan.common.ConvFunction

    Public Sub New()
        MyBase.New(Nothing)
        Dim Lookup As New FavoriteLookup
        Funct = AddressOf Lookup.ConvertObject
    End Sub

    Friend Class FavoriteLookup

        Public Function ConvertObject(ByVal value As Object) As Object
            Return IsFavoriteVisibility(DirectCast(value, clsISKAMURL))
        End Function

        Public Function IsFavoriteVisibility(ByVal URL As clsISKAMURL) As Object

            ' A Nothing URL skips the lookup and yields Collapsed.
            If Not URL Is Nothing Then
                If colOblibene.DejMojeOblibene.Where(Function(x) x.URLOkna = URL.ToString).Count > 0 Then
                    Return Visibility.Visible
                End If
            End If
            Return Visibility.Collapsed

        End Function

    End Class

End Class
