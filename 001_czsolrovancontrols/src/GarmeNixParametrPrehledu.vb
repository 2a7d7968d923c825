Imports System.Windows
Imports System.Windows.Controls
Imports cz.solrovan.sys

''' <summary>
''' A WPF user control that exposes a collection of terminals as a dependency property, so bindings
''' and styles can set it, and takes its look from a theme style keyed to its own type.
''' </summary>
Public Class GarmeNixParametrPrehledu
    Inherits UserControl

    ''' <summary>
    ''' DejVsechnyTerminaly is called once, when the type registers this property. Every instance
    ''' without its own value shares that single collection.
    ''' </summary>
    Public Shared ReadOnly TerminalyProperty As DependencyProperty = DependencyProperty.Register( _
                                            "Terminaly", _
                                            GetType(colTerminaly), _
                                            GetType(GarmeNixParametrPrehledu),
                                            New FrameworkPropertyMetadata( _
                                                colTerminaly.DejVsechnyTerminaly _
                                            )
                                        )

    Public Property Terminaly As colTerminaly
        Get
            ' The property system resolves the value, so a local, bound or styled value takes
            ' precedence over the shared default.
            Return GetValue(TerminalyProperty)
        End Get
        Set(ByVal value As colTerminaly)
            ' A local value set here replaces the shared default for this instance only.
            SetValue(TerminalyProperty, value)
        End Set
    End Property

    Shared Sub New()
        ' Without this override, the control would use the style looked up for the UserControl
        ' type.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(GarmeNixParametrPrehledu), New FrameworkPropertyMetadata(GetType(GarmeNixParametrPrehledu)))
    End Sub
End Class
