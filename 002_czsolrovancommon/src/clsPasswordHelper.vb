' Adds a bindable Password attached property to PasswordBox, whose own Password cannot be bound.
' Setting Attach to True subscribes the box's PasswordChanged event, which copies the typed text
' into the attached property. A change to the attached property writes into the box. The private
' IsUpdating flag marks changes that came from the box, so they are not written back into it.
Imports System.Windows

Public NotInheritable Class clsPasswordHelper

    #Region "Attached Properties"

    ' Password Attached Dependency Property
    Public Shared ReadOnly PasswordProperty As DependencyProperty = _
        DependencyProperty.RegisterAttached("Password", _
    GetType(String), GetType(clsPasswordHelper), _
        New FrameworkPropertyMetadata(String.Empty, _
        New PropertyChangedCallback(AddressOf OnPasswordPropertyChanged)))
    Public Shared Function GetPassword( _
       ByVal dp As DependencyObject) As String
        Return CType(dp.GetValue(PasswordProperty), String)
    End Function
    Public Shared Sub SetPassword( _
       ByVal dp As DependencyObject, ByVal value As String)
        dp.SetValue(PasswordProperty, value)
    End Sub

    Public Shared ReadOnly AttachProperty As DependencyProperty = _
        DependencyProperty.RegisterAttached("Attach", _
    GetType(Boolean), GetType(clsPasswordHelper), _
        New PropertyMetadata(False, AddressOf Attach))
    Public Shared Function GetAttach( _
       ByVal dp As DependencyObject) As Boolean
        Return CBool(dp.GetValue(AttachProperty))
    End Function
    Public Shared Sub SetAttach( _
       ByVal dp As DependencyObject, ByVal value As Boolean)
        dp.SetValue(AttachProperty, value)
    End Sub

    #End Region

    #Region "Private Attached Properties"

    Private Shared ReadOnly IsUpdatingProperty As DependencyProperty = _
        DependencyProperty.RegisterAttached("IsUpdating", _
    GetType(Boolean), GetType(clsPasswordHelper))
    Private Shared Function GetIsUpdating( _
       ByVal dp As DependencyObject) As Boolean
        Return CBool(dp.GetValue(IsUpdatingProperty))
    End Function
    Private Shared Sub SetIsUpdating( _
       ByVal dp As DependencyObject, ByVal value As Boolean)
        dp.SetValue(IsUpdatingProperty, value)
    End Sub

    #End Region

    #Region "Event Handling"

    ''' <summary>
    ''' The handler is removed before the box is assigned so that this assignment does not raise
    ''' PasswordChanged and echo the value back. It is then added again, which leaves one
    ''' subscription even if Attach was never set.
    ''' </summary>
    Private Shared Sub OnPasswordPropertyChanged( _
       ByVal sender As DependencyObject, _
       ByVal e As DependencyPropertyChangedEventArgs)
        Dim passwordBox As Controls.PasswordBox = _
            TryCast(sender, Controls.PasswordBox)
        RemoveHandler passwordBox.PasswordChanged, _
            AddressOf PasswordChanged
        ' When the change started in the box itself, writing the same text back is skipped.
        If Not (GetIsUpdating(passwordBox)) Then
            passwordBox.Password = DirectCast(e.NewValue, String)
        End If
        AddHandler passwordBox.PasswordChanged, _
            AddressOf PasswordChanged
    End Sub

    Private Shared Sub Attach( _
    ByVal sender As DependencyObject, _
        ByVal e As DependencyPropertyChangedEventArgs)
        Dim passwordBox As Controls.PasswordBox = TryCast(sender, Controls.PasswordBox)

        If (passwordBox Is Nothing) Then
            Return
        End If

        ' Removing the handler for the old value and adding it for the new one keeps at most one
        ' subscription when Attach is toggled.
        If (CBool(e.OldValue)) Then
            RemoveHandler passwordBox.PasswordChanged, AddressOf PasswordChanged
        End If

        If (CBool(e.NewValue)) Then
            AddHandler passwordBox.PasswordChanged, AddressOf PasswordChanged
        End If
    End Sub

    Private Shared Sub PasswordChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim passwordBox = (TryCast(sender, Controls.PasswordBox))
        ' The flag is raised only around SetPassword, so that OnPasswordPropertyChanged knows this
        ' value came from the box.
        SetIsUpdating(passwordBox, True)
        SetPassword(passwordBox, passwordBox.Password)
        SetIsUpdating(passwordBox, False)
    End Sub

    #End Region

    #Region "Constructor"

    ''' <summary>
    ''' Every member is Shared, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    #End Region
End Class
