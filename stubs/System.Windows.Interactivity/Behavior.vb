' Stand-in for System.Windows.Interactivity (Blend behaviours), which no registry serves.
' Behavior(Of T) attaches to one object, calls OnAttached/OnDetaching, and is attached from XAML
' through the attached collection Interaction.Behaviors.
Imports System.Collections.Specialized

Namespace System.Windows.Interactivity

    ''' <summary>A behaviour attached to one DependencyObject.</summary>
    Public MustInherit Class Behavior
        Inherits Freezable

        Private ReadOnly mTypOmezeni As Type
        Private mAssociatedObject As DependencyObject

        Protected Sub New(ByVal TypOmezeni As Type)
            mTypOmezeni = TypOmezeni
        End Sub

        Protected ReadOnly Property AssociatedObject As DependencyObject
            Get
                Return mAssociatedObject
            End Get
        End Property

        Public Sub Attach(ByVal DependencyObject As DependencyObject)
            If DependencyObject Is mAssociatedObject Then Return
            If mAssociatedObject IsNot Nothing Then Throw New InvalidOperationException("Behavior is already attached.")
            If DependencyObject IsNot Nothing AndAlso Not mTypOmezeni.IsInstanceOfType(DependencyObject) Then
                Throw New InvalidOperationException("Behavior cannot be attached to " & DependencyObject.GetType().Name & ".")
            End If
            mAssociatedObject = DependencyObject
            OnAttached()
        End Sub

        Public Sub Detach()
            If mAssociatedObject Is Nothing Then Return
            OnDetaching()
            mAssociatedObject = Nothing
        End Sub

        Protected Overridable Sub OnAttached()
        End Sub

        Protected Overridable Sub OnDetaching()
        End Sub

        Protected Overrides Function CreateInstanceCore() As Freezable
            Return DirectCast(Activator.CreateInstance(Me.GetType()), Freezable)
        End Function
    End Class

    ''' <summary>A behaviour for objects of type T.</summary>
    Public MustInherit Class Behavior(Of T As DependencyObject)
        Inherits Behavior

        Protected Sub New()
            MyBase.New(GetType(T))
        End Sub

        Protected Shadows ReadOnly Property AssociatedObject As T
            Get
                Return DirectCast(MyBase.AssociatedObject, T)
            End Get
        End Property
    End Class

    ''' <summary>The behaviours of one object: each added behaviour is attached to it, each removed one detached.</summary>
    Public NotInheritable Class BehaviorCollection
        Inherits FreezableCollection(Of Behavior)

        Private mAssociatedObject As DependencyObject
        Private ReadOnly mPripojene As New List(Of Behavior)

        Public Sub New()
            AddHandler DirectCast(Me, INotifyCollectionChanged).CollectionChanged, AddressOf ZmenaKolekce
        End Sub

        Public Sub Attach(ByVal DependencyObject As DependencyObject)
            ' Attaching to a second object just replaces it while the behaviours already attached
            ' stay with the first, whereas System.Windows.Interactivity throws when the collection
            ' is already attached to another object.
            mAssociatedObject = DependencyObject
            For Each B As Behavior In Me
                PripojJeden(B)
            Next
        End Sub

        Private Sub PripojJeden(ByVal B As Behavior)
            ' A behaviour added twice is attached once and without complaint, whereas
            ' System.Windows.Interactivity throws InvalidOperationException on the duplicate.
            If mAssociatedObject Is Nothing OrElse mPripojene.Contains(B) Then Return
            B.Attach(mAssociatedObject)
            mPripojene.Add(B)
        End Sub

        Private Sub ZmenaKolekce(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
            For Each B As Behavior In mPripojene.Where(Function(x) Not Me.Contains(x)).ToList()
                B.Detach()
                mPripojene.Remove(B)
            Next
            For Each B As Behavior In Me
                PripojJeden(B)
            Next
        End Sub

        Protected Overrides Function CreateInstanceCore() As Freezable
            Return New BehaviorCollection()
        End Function
    End Class

    ''' <summary>The attached property that XAML fills: &lt;i:Interaction.Behaviors&gt;.</summary>
    Public NotInheritable Class Interaction
        Private Sub New()
        End Sub

        Private Shared ReadOnly BehaviorsProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("ShadowBehaviors", GetType(BehaviorCollection), GetType(Interaction), New FrameworkPropertyMetadata(Nothing))

        Public Shared Function GetBehaviors(ByVal obj As DependencyObject) As BehaviorCollection
            Dim Kolekce As BehaviorCollection = DirectCast(obj.GetValue(BehaviorsProperty), BehaviorCollection)
            If Kolekce Is Nothing Then
                Kolekce = New BehaviorCollection()
                obj.SetValue(BehaviorsProperty, Kolekce)
                Kolekce.Attach(obj)
            End If
            Return Kolekce
        End Function
    End Class

End Namespace
