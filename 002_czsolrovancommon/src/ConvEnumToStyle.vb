' Returns the Styles entry whose position matches the enum value's position among all of that
' enum's values.
Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' Prevadi enum na styly.
''' </summary>
Public Class ConvEnumToStyle
    Inherits ConvFunction
    Public Property Styles As Style()

    ''' <summary>
    ''' Invalidni barva
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared mInvalidBrush As Brush = Nothing

    Public Sub New()
        MyBase.New(Nothing)
        Funct = AddressOf GetStyle
    End Sub

    Private Function GetStyle(MyEnum As [Enum]) As Style
        If Styles IsNot Nothing Then
            Dim Pozice As Integer = 0
            ' Enum.GetValues orders values by their underlying number, so in an enum declared A=0,
            ' B=1, C=2 the value C takes Styles(2).
            For Each o As [Enum] In [Enum].GetValues(MyEnum.GetType())
                If Pozice >= Styles.Length Then Exit For
                If (o.Equals(MyEnum)) Then Return Styles(Pozice)
                Pozice += 1
            Next
        End If
        ' A missing Styles array or a value past its end gives Nothing.
        Return Nothing
    End Function
End Class
