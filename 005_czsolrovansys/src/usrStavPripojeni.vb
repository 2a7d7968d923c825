' Exposes the database connection state as the SqlStavPripojeni dependency property on a templated
' control, with Connected as the default; the static constructor makes the control use the default
' style keyed to its own type.
Imports System.Windows.Controls
Imports cz.solrovan.common
Imports System.Windows
Public Class usrStavPripojeni
    Inherits Control


    ''' <summary>
    ''' DependencyProperty pro SqlStavPripojeni
    ''' </summary>
    Public Shared SqlStavPripojeniProperty As DependencyProperty = _
         DependencyProperty.Register("SqlStavPripojeni", GetType(clsSQLDatabase.States), _
         GetType(usrStavPripojeni), New PropertyMetadata(clsSQLDatabase.States.Connected))


    ''' <summary>
    ''' Stav DB připojení
    ''' </summary>
    Public Property SqlStavPripojeni() As clsSQLDatabase.States
        Get
            ' Reads the value through the dependency property, so values set by bindings, styles
            ' or animations are returned.
            Return DirectCast(GetValue(SqlStavPripojeniProperty), clsSQLDatabase.States)
        End Get
        Set(ByVal value As clsSQLDatabase.States)
            SetValue(SqlStavPripojeniProperty, value)
        End Set
    End Property

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(usrStavPripojeni), _
                                                 New FrameworkPropertyMetadata(GetType(usrStavPripojeni)))
    End Sub


End Class
