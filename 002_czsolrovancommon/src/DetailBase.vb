' Base for detail views that supply a WPF control, an icon and a tooltip, and that report their
' own property changes. Subclasses build the control in GetControl. DisplayControl sets that
' control's DataContext to the detail, so the control's bindings read the derived object's
' properties. Every member here logs an exception through clsLogError and then rethrows it.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media

Public MustInherit Class DetailBase
    Implements INotifyPropertyChanged

    Protected MustOverride Function GetControl() As Controls.Control
    Function DisplayControl() As Controls.Control
        Try
            Dim oControl As Controls.Control = GetControl()
            oControl.DataContext = Me
            Return oControl
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function

    Public Overridable ReadOnly Property Icon As System.Windows.Media.ImageSource
        Get
            Try
                ' GetControl is called again here instead of reusing the control returned by
                ' DisplayControl, and any "Icon" resource reachable from it takes priority.
                Dim oControl As Controls.Control = GetControl()
                If oControl IsNot Nothing Then
                    Dim oIcon As ImageSource = oControl.TryFindResource("Icon")
                    If oIcon IsNot Nothing Then Return oIcon
                End If

                ' This is the fallback icon: two ellipses centred at (50,50), one with radii 45 by
                ' 20 and the other 20 by 45, which together draw a cross-shaped outline.
                Dim drawingGroup As GeometryGroup = New GeometryGroup()
                drawingGroup.Children.Add(New EllipseGeometry(New Point(50, 50), 45, 20))
                drawingGroup.Children.Add(New EllipseGeometry(New Point(50, 50), 20, 45))

                Dim oGeometryDrawing As New GeometryDrawing
                oGeometryDrawing.Geometry = drawingGroup

                oGeometryDrawing.Brush = New LinearGradientBrush(Colors.Blue, Color.FromRgb(204, 204, 255), New Point(0, 0), New Point(1, 1))
                oGeometryDrawing.Pen = New Pen(Brushes.Black, 10)

                Return New DrawingImage(oGeometryDrawing)
            Catch ex As Exception
                clsLogError.LogError(ex)
                Throw
            End Try
        End Get
    End Property

    Public MustOverride ReadOnly Property ToolTip As String

#Region "Interface INotifyPropertyChanged"
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Sub OnPropertyChanged(PropertyName As String)
        Try
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(PropertyName))
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Sub
#End Region 'Interface INotifyPropertyChanged

    Public MustOverride Function GetEventArgs() As DetailShownEventArgs
End Class
