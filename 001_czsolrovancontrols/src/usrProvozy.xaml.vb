Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Panel pro výběr provozů.
''' </summary>
Partial Public Class usrProvozy : Inherits UserControl

    ''' <summary>
    ''' Seznam ID vybraných provozů odděleně čárkami (není nutně seřazen, podle pořadí zaškrtávání).
    ''' </summary>
    Public Shared ReadOnly CheckedIDsProperty As DependencyProperty = DependencyProperty.Register("CheckedIDs",
        GetType(String), GetType(usrProvozy), New FrameworkPropertyMetadata)
    ''' <summary>
    ''' Order follows checking order, so sort the IDs before comparing two lists.
    ''' </summary>
    Public Property CheckedIDs() As String
        Get
            ' The property has no default value, so this returns Nothing until something sets it.
            Return CStr(GetValue(CheckedIDsProperty))
        End Get
        Set(ByVal value As String)
            ' Bindings set the value without calling this setter, so keep logic out of it.
            SetValue(CheckedIDsProperty, value)
        End Set
    End Property

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Každé zaškrtnutí ve stromu předá výběr do CheckedIDs.
    ''' </summary>
    Private Sub Provoz_Click(sender As Object, e As RoutedEventArgs)
        CheckedIDs = CType(tvStruktura.DataContext, usrProvozyViewModel).CheckedID
    End Sub

End Class
