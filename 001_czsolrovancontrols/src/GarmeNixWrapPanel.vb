' Arranges children top to bottom in columns as wide as the widest child, aiming for columns of
' about equal height, then sets the panel's Height to its tallest column. Arrange derives the
' column count from the final width and a target height from the summed child heights divided by
' that count.
Imports System.Windows
Imports System.Windows.Controls



Public Class GarmeNixWrapPanel
    Inherits Panel

    Shared Sub New()
        FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(GetType(GarmeNixWrapPanel), New FrameworkPropertyMetadata(GetType(GarmeNixWrapPanel)))
    End Sub

    Protected Overrides Function MeasureOverride(availableSize As Size) As Size
        For Each child As UIElement In Me.Children
            child.Measure(availableSize)
        Next

        Return MyBase.MeasureOverride(availableSize)
    End Function
    Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
        Dim maxwidth As Integer = 1
        Dim totalHeight As Integer = 0
        Dim maxHeight As Integer = 0

        For Each child As UIElement In Me.InternalChildren
            If child.DesiredSize.Width > maxwidth Then
                maxwidth = child.DesiredSize.Width
            End If
            totalHeight += child.DesiredSize.Height

        Next

        ' For a width of 500 and a widest child of 120, Fix gives 4 columns. Starting maxwidth at
        ' 1 and using Math.Max keeps at least one column and avoids dividing by zero.
        Dim col As Integer = Math.Max(1, Fix(finalSize.Width / maxwidth))
        Dim columnHeight As Integer = totalHeight / col
        Dim i As Integer = 0

        Dim prev As Integer

        For d = 0 To Me.InternalChildren.Count - 1
            Dim child As UIElement = Me.InternalChildren(d)
            ' A child moves to the next column when it would reach the target and the overshoot is
            ' at least the room left. With a target of 100 and 70 used, a 40-high child (overshoot
            ' 10, room 30) stays; with 80 used, a 50-high child (overshoot 30, room 20) moves.
            ' When there are no more children than columns, each child after the first starts a
            ' new column.
            If d = 0 OrElse (col < Me.InternalChildren.Count _
                                 AndAlso Not (prev + child.DesiredSize.Height >= columnHeight _
                                              AndAlso (columnHeight - prev) <= prev + child.DesiredSize.Height - columnHeight)) Then

                child.Arrange(New Rect(i * maxwidth, prev, maxwidth, child.DesiredSize.Height))
                prev += child.DesiredSize.Height
            Else
                i += 1
                If i > col - 1 Then
                    i = col - 1
                Else
                    prev = 0
                End If

                child.Arrange(New Rect(i * maxwidth, prev, maxwidth, child.DesiredSize.Height))
                prev += child.DesiredSize.Height

            End If
            If prev > maxHeight Then
                maxHeight = prev
            End If
        Next
        Me.Height = maxHeight
        Return New Size(finalSize.Width, Height)
    End Function

 
End Class
