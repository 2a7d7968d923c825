' Makes this ButtonBase subclass look up a default style keyed by its own type.
Imports System.Windows
Imports System.Windows.Controls.Primitives

Public Class GarmeNixButtonLuzko
    Inherits ButtonBase

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(GarmeNixButtonLuzko), New FrameworkPropertyMetadata(GetType(GarmeNixButtonLuzko)))
    End Sub

End Class
