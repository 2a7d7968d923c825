' Picks a brush by integer index from an array registered once through the shared SetBrushes, so
' SetBrushes must run before instances are built.
Imports System.Windows.Media
''' <summary>
''' Převádí typ Druhu pohybu na objekt Brushes 
''' </summary>
''' <remarks></remarks>
Public Class ConvDruhyPohybuToBrush
    Inherits ConvEnumToBrush

#Region "inicializovani barev"
    Public Shared Sub SetBrushes(ByVal Brushes() As Brush)
        mBrushes = Brushes
    End Sub

    Private Shared mBrushes As Brush()
#End Region

    Sub New()
        Funct = AddressOf DejBrush
        ' This copies the shared reference now, so later SetBrushes calls do not reach existing
        ' instances.
        Me.Brushes = mBrushes
    End Sub

    Private Function DejBrush(ByVal Cislo As Integer) As Object
        Try
            ' An index above 3 gives Nothing. An out-of-range index or a missing array is logged
            ' and gives black.
            If Cislo <= 3 Then Return Brushes(Cislo)
        Catch ex As Exception
            clsLogError.LogError(ex)
            Return System.Windows.Media.Brushes.Black
        End Try
        Return Nothing
    End Function

End Class
