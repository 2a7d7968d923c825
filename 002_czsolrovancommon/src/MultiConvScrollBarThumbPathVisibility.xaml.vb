' Multi-value converter and markup extension that decides whether a scroll-bar thumb path is shown
' from two heights, taking the first value as arrowHeigth and the second as scrollerTrackHeigth.
Imports System.Windows.Data
Imports System.Windows.Markup
Imports System.Windows

Public Class MultiConvScrollBarThumbPathVisibility
    Inherits MarkupExtension
    Implements IMultiValueConverter

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return New MultiConvScrollBarThumbPathVisibility
    End Function
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal Funct As System.Func(Of Object, Object))
        MyBase.New()
    End Sub
    Public Sub New(ByVal Funct As System.Func(Of Object, Object), ByVal FunctBack As System.Func(Of Object, Object))
        MyBase.New()
    End Sub

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Try
            Dim arrowHeigth As Double = CDbl(values(0))
            Dim scrollerTrackHeigth As Double = CDbl(values(1))

            ' If either height is exactly 0, the path is hidden before any other test.
            If (arrowHeigth = 0) Or (scrollerTrackHeigth = 0) Then
                Return Visibility.Collapsed
            End If

            ' Together with the next test, this shows the path whenever the larger height exceeds
            ' 27: arrow 30 with track 20 passes here, arrow 20 with track 30 passes below, and 20
            ' with 25 ends Collapsed.
            If (arrowHeigth) > scrollerTrackHeigth And arrowHeigth > 27 Then
                Return Visibility.Visible
            End If

            If scrollerTrackHeigth > 27 Then
                Return Visibility.Visible
            End If

            Return Visibility.Collapsed
        Catch ex As Exception
            Return Visibility.Visible
        End Try
    End Function



    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
