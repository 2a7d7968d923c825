' A CheckBox kept in step with whether Objekt is in the list Kolekce. Changes to Objekt, to
' Kolekce, or inside an observable Kolekce set IsChecked. Toggling IsChecked adds Objekt to the
' list or removes it. The CollectionChanged subscription is made when Kolekce is set and on
' Loaded. It is dropped on Unloaded and when Kolekce is replaced. The IsChecked comparisons and
' the Contains check before Add stop the two directions from looping or duplicating entries.
Imports System.Collections.Specialized    ' .NET Framework
Imports System.ComponentModel
Imports System.Windows

Public Class GarmeNixMultiCheckBox
    Inherits System.Windows.Controls.CheckBox

    Public Shared ReadOnly ObjektProperty As DependencyProperty = _
DependencyProperty.Register("Objekt", GetType(Object), GetType(GarmeNixMultiCheckBox), _
New FrameworkPropertyMetadata(AddressOf Objekt_Changed))

    Public Shared ReadOnly KolekceProperty As DependencyProperty = _
DependencyProperty.Register("Kolekce", GetType(System.Collections.IList), GetType(GarmeNixMultiCheckBox), _
New FrameworkPropertyMetadata(AddressOf Kolekce_Changed))
    Shared Sub New()

        DefaultStyleKeyProperty.OverrideMetadata(GetType(GarmeNixMultiCheckBox), _
                New FrameworkPropertyMetadata(GetType(GarmeNixMultiCheckBox)))
    End Sub

    Public Sub New()
        AddHandler Loaded, AddressOf GarmeNixMultiCheckBox_Loaded
        AddHandler Unloaded, AddressOf GarmeNixMultiCheckBox_Unloaded
    End Sub

    ''' <summary>
    ''' Re-subscribes after an Unloaded, and removing first avoids a double handler when
    ''' Kolekce_Changed already subscribed. IsChecked is synced only for observable lists.
    ''' </summary>
    Private Sub GarmeNixMultiCheckBox_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim notify As INotifyCollectionChanged = TryCast(Kolekce, INotifyCollectionChanged)
        If notify IsNot Nothing Then
            RemoveHandler notify.CollectionChanged, AddressOf CollectionChanged
            AddHandler notify.CollectionChanged, AddressOf CollectionChanged
            If Objekt IsNot Nothing Then
                Dim isChecked As Boolean = Kolekce.Contains(Objekt)
                ' When IsChecked is Nothing, the nullable comparison is not True, so an
                ' indeterminate state is left as it is.
                If Me.IsChecked <> isChecked Then
                    Me.IsChecked = isChecked
                End If
            End If
        End If
    End Sub

    Private Sub GarmeNixMultiCheckBox_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim notify As INotifyCollectionChanged = TryCast(Kolekce, INotifyCollectionChanged)
        If notify IsNot Nothing Then
            RemoveHandler notify.CollectionChanged, AddressOf CollectionChanged
        End If
    End Sub

    <Category("GarmeNix")> _
    Public Property Objekt() As Object
        Get
            Return GetValue(ObjektProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(ObjektProperty, value)
        End Set
    End Property
    <Category("GarmeNix")> _
    Public Property Kolekce() As System.Collections.IList
        Get
            Return DirectCast(GetValue(KolekceProperty), System.Collections.IList)
        End Get
        Set(ByVal value As System.Collections.IList)
            SetValue(KolekceProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' A new Objekt sets IsChecked directly. Through OnPropertyChanged, this may add or remove the
    ''' item in Kolekce. When Objekt becomes Nothing, IsChecked is left unchanged.
    ''' </summary>
    Private Shared Sub Objekt_Changed(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim multi As GarmeNixMultiCheckBox = CType(d, GarmeNixMultiCheckBox)
        If multi.Kolekce IsNot Nothing AndAlso e.NewValue IsNot Nothing Then
            multi.IsChecked = multi.Kolekce.Contains(e.NewValue)
        End If
    End Sub

    Private Shared Sub Kolekce_Changed(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim multi As GarmeNixMultiCheckBox = CType(d, GarmeNixMultiCheckBox)
        Dim ColNew As System.Collections.IList = CType(e.NewValue, System.Collections.IList)
        If multi.Objekt IsNot Nothing AndAlso ColNew IsNot Nothing Then
            Dim isChecked As Boolean = ColNew.Contains(multi.Objekt)
            If multi.IsChecked <> isChecked Then
                multi.IsChecked = isChecked
            End If
        End If

        ' Moves the subscription from the old list to the new one, so only the current Kolekce
        ' drives IsChecked.
        If TypeOf e.OldValue Is INotifyCollectionChanged Then
            RemoveHandler TryCast(e.OldValue, INotifyCollectionChanged).CollectionChanged, _
                AddressOf multi.CollectionChanged
        End If
        If TypeOf e.NewValue Is INotifyCollectionChanged Then
            AddHandler TryCast(e.NewValue, INotifyCollectionChanged).CollectionChanged, _
            AddressOf multi.CollectionChanged
        End If
    End Sub

    ''' <summary>
    ''' For example, with Kolekce {A, B} and Objekt B, removing B elsewhere unchecks the box. That
    ''' uncheck calls Remove again, which finds nothing to remove.
    ''' </summary>
    Private Sub CollectionChanged(ByVal sender As Object, _
      ByVal e As NotifyCollectionChangedEventArgs)

        Dim isChecked As Boolean = Kolekce.Contains(Objekt)
        If Me.IsChecked <> isChecked Then
            Me.IsChecked = isChecked
        End If
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal e As _
      System.Windows.DependencyPropertyChangedEventArgs)

        MyBase.OnPropertyChanged(e)
        ' Any IsChecked change, including one set by the sync code above, is written back to
        ' Kolekce.
        If e.Property.Name = "IsChecked" AndAlso Kolekce IsNot Nothing AndAlso Objekt IsNot Nothing Then
            ' CBool of Nothing is False, so a change to the indeterminate state removes Objekt.
            If CBool(e.NewValue) Then
                ' Contains and Add run under a lock on the list object, so the check and the add
                ' happen as one step for other code that locks the same list.
                SyncLock Kolekce
                    If Not Kolekce.Contains(Objekt) Then
                        Kolekce.Add(Objekt)
                    End If
                End SyncLock
            Else
                Kolekce.Remove(Objekt)
            End If
        End If
    End Sub

End Class
