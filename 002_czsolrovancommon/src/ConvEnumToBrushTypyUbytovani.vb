''' <summary>
''' Příprava číselníků
''' </summary>
Public Class ConvEnumToBrushTypyUbytovani
    Inherits ConvEnumToBrush

#Region "inicializovani barev"
    Public Shared Sub SetBrushes(ByVal Brushes() As Windows.Media.Brush)
        mBrushes = Brushes
    End Sub

    Private Shared mBrushes As Windows.Media.Brush()
#End Region

    Sub New()
        ' Uses the shared array from SetBrushes, which must be registered before this instance
        ' exists.
        Me.Brushes = mBrushes
    End Sub


    ''' <summary>
    ''' Vraci barvu podle typu ubytovani.
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overloads Overrides Function GetBrushIndex(ByVal Index As Integer) As Windows.Media.Brush
        Dim newIndex As Integer
        ' Maps Bezny, Predpokladany and Chybejici to brush positions 0, 1 and 2. Any other value
        ' leaves newIndex at its default of 0, so it gets the first brush.
        Select Case CType(Index, TypUbytovaniEnum)
            Case TypUbytovaniEnum.Bezny : newIndex = 0
            Case TypUbytovaniEnum.Predpokladany : newIndex = 1
            Case TypUbytovaniEnum.Chybejici : newIndex = 2
        End Select
        Return MyBase.GetBrushIndex(newIndex)
    End Function
End Class
