''' <summary>
''' Příprava číselníků
''' </summary>
Public Class ConvEnumToBrushStavyZadosti
    Inherits ConvEnumToBrush

#Region "inicializovani barev"
    Public Shared Sub SetBrushes(ByVal Brushes() As Windows.Media.Brush)
        mBrushes = Brushes
    End Sub

    Private Shared mBrushes As Windows.Media.Brush()
#End Region

    Sub New()
        ' Existing instances keep the array they had when they were built, even after a later
        ' SetBrushes call.
        Me.Brushes = mBrushes
    End Sub

End Class
