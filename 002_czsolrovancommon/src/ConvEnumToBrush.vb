Imports System.Windows.Media
''' <summary>
''' Převádí výčtový typ na barevný odstín. Výčtový typ může být int, nebo enum.
''' Předpokládá, že každá položka výčtového typu má index v poli barev Brushes
''' </summary>
''' <remarks></remarks>
Public Class ConvEnumToBrush
    Inherits ConvFunction

    Private mBrushes() As Brush = {}
    Private mEnumType As [Enum]

    ''' <summary>
    ''' Invalidni barva
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared mInvalidBrush As Brush = Nothing

    ''' <summary>
    ''' Odkaz pole barev, které reprezentuje výčet.<br/>
    ''' Předpokládá, že indexy barev theto polích jsou stejné jako jsou položky v enumu.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Brushes() As Brush()
        Get
            Return Me.mBrushes
        End Get
        Set(ByVal value As Brush())
            ' The array is stored by reference, so later changes to its elements show through.
            Me.mBrushes = value
        End Set
    End Property

    Public Sub New()
        MyBase.New(Nothing)
        Funct = AddressOf GetBrush
    End Sub


    ''' <summary>
    ''' Only a boxed Integer takes the index path. Every other value must be a non-null enum.
    ''' </summary>
    Private Function GetBrush(Hodnota As Object) As Brush
        If Hodnota.GetType().Equals(GetType(Integer)) Then
            Return GetBrushIndex(CInt(Hodnota))
        Else
            Return GetBrushEnum(CType(Hodnota, System.Enum))
        End If
    End Function

    ''' <summary>
    ''' Vraci barvu podle aktualni hodnoty vyctoveho typu
    ''' </summary>
    ''' <param name="MyEnum"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function GetBrushEnum(ByVal MyEnum As [Enum]) As Brush
        If Brushes IsNot Nothing Then
            Dim Pozice As Integer = 0
            ' Matching is by position in GetValues order, sorted by underlying value. For A=0,
            ' B=5, C=10, C picks Brushes(2). Members past the array end get White.
            For Each o As [Enum] In [Enum].GetValues(MyEnum.GetType())
                If Pozice >= Brushes.Length Then Exit For
                If (o.Equals(MyEnum)) Then Return Brushes(Pozice)
                Pozice += 1
            Next
        End If
        Return System.Windows.Media.Brushes.White
    End Function

    ''' <summary>
    ''' Index is used directly and must lie within Brushes.
    ''' </summary>
    Protected Overridable Function GetBrushIndex(ByVal Index As Integer) As Brush
        If Brushes Is Nothing = False Then
            Return Brushes(Index)
        End If
        Return System.Windows.Media.Brushes.White
    End Function
End Class
