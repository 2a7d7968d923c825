' Two template-based pickers, one choosing a clsProvoz and the other a clsTerminal, each showing
' the tree from colProvozy.ProvozyRoot inside a popup. OnApplyTemplate fetches the PART_TreeView
' and PART_Popup parts from the applied template. Selecting a tree item then writes the chosen
' object into the Provoz or Terminal dependency property and closes the popup. Items of any other
' type clear the property and leave the popup open.
Imports System.Windows
Imports System.Windows.Controls
Imports cz.solrovan.sys
Imports System.ComponentModel

''' <summary>
''' Declares the named parts the template must supply, and OnApplyTemplate looks them up by these
''' names.
''' </summary>
<System.Windows.TemplatePart(Name:="PART_TreeView", Type:=GetType(System.Windows.Controls.TreeView)), _
System.Windows.TemplatePart(Name:="PART_Popup", Type:=GetType(System.Windows.Controls.Primitives.Popup))> _
Public Class usrVyberProvoz
    Inherits System.Windows.Controls.UserControl
    Implements System.ComponentModel.INotifyPropertyChanged
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Sub OnNeDPPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    ''' <summary>
    ''' WithEvents ties mTreeView_SelectedItemChanged to whatever TreeView this field currently
    ''' holds.
    ''' </summary>
    Private WithEvents mTreeView As TreeView
    Private mPopup As Primitives.Popup

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Has no default value and no callback, so Provoz changes only through tree selection or
    ''' outside assignment and binding.
    ''' </summary>
    Public Shared ReadOnly ProvozProperty As DependencyProperty = DependencyProperty.Register(
        "Provoz",
        GetType(sys.clsProvoz),
        GetType(usrVyberProvoz),
        New FrameworkPropertyMetadata()
    )

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(usrVyberProvoz), New FrameworkPropertyMetadata(GetType(usrVyberProvoz)))
    End Sub

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        ' Because mTreeView is WithEvents, reassigning it on each template application moves the
        ' handler from the old tree to the new one. If a template lacks the part, the field stays
        ' Nothing and no selection is handled.
        mTreeView = Me.GetTemplateChild("PART_TreeView")
        mPopup = Me.GetTemplateChild("PART_Popup")
    End Sub

    <System.ComponentModel.Category("GarmeNix"), DisplayName("Provoz")>
    Public Property Provoz As sys.clsProvoz
        Get
            Return Me.GetValue(ProvozProperty)
        End Get
        Set(value As sys.clsProvoz)
            Me.SetValue(ProvozProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Exposes the root collection so the template's tree can bind to it.
    ''' </summary>
    Public ReadOnly Property Provozy As vcolProvozy
        Get
            Return colProvozy.ProvozyRoot
        End Get
    End Property

    Private Sub mTreeView_SelectedItemChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles mTreeView.SelectedItemChanged
        ' TryCast yields Nothing for items that are not clsProvoz, so selecting such an item
        ' clears Provoz rather than keeping the previous choice.
        Provoz = TryCast(e.NewValue, clsProvoz)
        ' The popup closes only after a real clsProvoz has been picked.
        If Provoz IsNot Nothing Then mPopup.IsOpen = False
    End Sub

End Class

<System.Windows.TemplatePart(Name:="PART_Popup", Type:=GetType(System.Windows.Controls.Primitives.Popup)), _
System.Windows.TemplatePart(Name:="PART_TreeView", Type:=GetType(System.Windows.Controls.TreeView))> _
Public Class usrVyberTerminal
    Inherits System.Windows.Controls.UserControl
    Implements System.ComponentModel.INotifyPropertyChanged
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Sub OnNeDPPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    Private WithEvents mTreeView As TreeView
    Private mPopup As Primitives.Popup

    Public Sub New()

    End Sub

    Public Shared ReadOnly TerminalProperty As DependencyProperty = DependencyProperty.Register( _
        "Terminal", _
        GetType(sys.clsTerminal), _
        GetType(usrVyberTerminal), _
        New FrameworkPropertyMetadata() _
    )

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(usrVyberTerminal), New FrameworkPropertyMetadata(GetType(usrVyberTerminal)))
    End Sub

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        ' Same part lookup and WithEvents rewiring as in usrVyberProvoz.
        mTreeView = Me.GetTemplateChild("PART_TreeView")
        mPopup = Me.GetTemplateChild("PART_Popup")
    End Sub

    <System.ComponentModel.Category("GarmeNix"), DisplayName("Terminal")> _
    Public Property Terminal() As sys.clsTerminal
        Get
            Return GetValue(TerminalProperty)
        End Get
        Set(value As sys.clsTerminal)
            SetValue(TerminalProperty, value)
        End Set
    End Property

    Public ReadOnly Property Provozy As vcolProvozy
        Get
            Return colProvozy.ProvozyRoot
        End Get
    End Property

    Private Sub mTreeView_SelectedItemChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles mTreeView.SelectedItemChanged
        ' As in usrVyberProvoz, items that are not clsTerminal clear Terminal and keep the popup
        ' open for further browsing.
        Terminal = TryCast(e.NewValue, clsTerminal)
        If Terminal IsNot Nothing Then mPopup.IsOpen = False
    End Sub

End Class
