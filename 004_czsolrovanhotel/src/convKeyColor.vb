' Converter that maps a stay type to a fixed brush for display, with white for unknown types. The
' reverse direction always returns Nothing.
Imports System.Windows.Media
Imports cz.solrovan.common


Public Class convKeyColor
    Inherits ConvFunction

    Public Sub New()
        MyBase.New(AddressOf TypUbytovaniToColor, AddressOf ColorToTypUbytovani)
    End Sub

    Private Shared Function TypUbytovaniToColor(ByVal value As Object) As SolidColorBrush
        ' The value is converted implicitly to the enum, so a value that can't be converted throws
        ' instead of falling to Case Else.
        Dim TypUbytovani As TypyUbytovani = value

        Select Case TypUbytovani
            Case TypyUbytovani.Ubytovani
                Return New SolidColorBrush(Color.FromRgb(93, 97, 239))
            Case TypyUbytovani.Rezervace
                Return New SolidColorBrush(Color.FromRgb(64, 153, 24))
            Case TypyUbytovani.Odhlasen
                Return New SolidColorBrush(Color.FromRgb(206, 41, 194))
            Case TypyUbytovani.NeobsazeneLuzko
                Return New SolidColorBrush(Color.FromRgb(150, 150, 150))
            Case Else
                ' Any type not listed above, for example a newly added enum value, gets a white
                ' brush.
                Return Brushes.White
        End Select
    End Function

    Private Shared Function ColorToTypUbytovani(ByVal o As Object) As Object
        Return Nothing
    End Function
End Class
