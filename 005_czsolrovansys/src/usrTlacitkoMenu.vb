' CheckBox subclass whose static constructor makes it use a default style keyed to this type.
Imports System.Windows.Controls
Imports System.Windows
Public Class usrTlacitkoMenu
    Inherits CheckBox

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(usrTlacitkoMenu), _
                                                 New FrameworkPropertyMetadata(GetType(usrTlacitkoMenu)))
    End Sub

End Class
