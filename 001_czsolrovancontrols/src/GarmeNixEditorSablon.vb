' A WPF user control that builds a list of property descriptions (Struktura) for a chosen type and
' offers the candidate types (Tridy) from the assembly of another type. Setting PredvybranaTrida
' sets ProTridu and then VybranaTrida. A ProTridu change refills Tridy through
' clsVerejnePropertky.Tridy. A change to VybranaTrida or PropertkyZNamespacu rebuilds Struktura in
' nastavStrukturu, which also reads ProTridu's namespace. Struktura and Tridy are read-only
' outside the class and are written only through private keys. Sablona and FlagProReloadObjektu
' just hold values and have no callbacks here.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows
Imports System.Reflection

Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class GarmeNixEditorSablon
    Inherits UserControl

#Region " vlastnosti "

#Region " kompozice pro layout "

    ''' <summary>
    ''' The key is private, so bindings can only read Struktura; only the private setter used by
    ''' nastavStrukturu can write it.
    ''' </summary>
    Private Shared ReadOnly StrukturaPropertyKey As DependencyPropertyKey = _
        DependencyProperty.RegisterReadOnly("Struktura", _
            GetType(List(Of cz.solrovan.common.ITypStrukturyPropertky)), GetType(GarmeNixEditorSablon), New FrameworkPropertyMetadata)

    Public Shared ReadOnly StrukturaProperty As DependencyProperty = StrukturaPropertyKey.DependencyProperty


    Public Shared ReadOnly SablonaProperty As DependencyProperty = _
        DependencyProperty.Register("Sablona", GetType(String), _
        GetType(GarmeNixEditorSablon), New FrameworkPropertyMetadata(""))


    Public Shared ReadOnly VybranaTridaProperty As DependencyProperty = _
    DependencyProperty.Register("VybranaTrida", GetType(Type), GetType(GarmeNixEditorSablon), _
    New FrameworkPropertyMetadata(AddressOf VybranaTrida_Changed))

    ''' <summary>
    ''' Tridy is read-only in the same way, and only ProTridu_Changed writes it.
    ''' </summary>
    Private Shared ReadOnly TridyPropertyKey As DependencyPropertyKey = _
        DependencyProperty.RegisterReadOnly("Tridy", GetType(Type()), GetType(GarmeNixEditorSablon), New FrameworkPropertyMetadata)

    Public Shared ReadOnly TridyProperty As DependencyProperty = TridyPropertyKey.DependencyProperty

    ''' <summary>
    ''' The default is clsViewModelBase. A callback fires only when the effective value changes, so
    ''' Tridy stays unset until ProTridu is given a different type.
    ''' </summary>
    Public Shared ReadOnly ProTriduProperty As DependencyProperty = _
        DependencyProperty.Register("ProTridu", GetType(Type), GetType(GarmeNixEditorSablon), _
        New FrameworkPropertyMetadata(GetType(clsViewModelBase), AddressOf ProTridu_Changed))

    Public Shared ReadOnly PropertkyZNamespacuProperty As DependencyProperty = DependencyProperty.Register("PropertkyZNamespacu", GetType(String()), GetType(GarmeNixEditorSablon), New FrameworkPropertyMetadata(AddressOf PropertkyZNamespacu_Changed))

    Public Shared ReadOnly PredvybranaTridaProperty As DependencyProperty = DependencyProperty.Register("PredvybranaTrida", GetType(Type), GetType(GarmeNixEditorSablon), New FrameworkPropertyMetadata(Nothing, AddressOf PredvybranaTrida_Changed))

    Public Shared ReadOnly FlagProReloadObjektuProperty As DependencyProperty = DependencyProperty.Register("FlagProReloadObjektu", GetType(Boolean), GetType(GarmeNixEditorSablon), New FrameworkPropertyMetadata(False))


    ''' <summary>
    ''' Overriding DefaultStyleKey makes WPF look up the style keyed by this type instead of the
    ''' UserControl style.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(GarmeNixEditorSablon), _
                New FrameworkPropertyMetadata(GetType(GarmeNixEditorSablon)))
    End Sub

    <Category("GarmeNix")> _
    Public Property PredvybranaTrida As Type
        Get
            Return GetValue(PredvybranaTridaProperty)
        End Get
        Set(value As Type)
            SetValue(PredvybranaTridaProperty, value)
        End Set
    End Property

    <Category("GarmeNix")> _
    Public Property PropertkyZNamespacu As String()
        Get
            Return GetValue(PropertkyZNamespacuProperty)
        End Get
        Set(value As String())
            SetValue(PropertkyZNamespacuProperty, value)
        End Set
    End Property

    <Category("GarmeNix")> _
    Public Property ProTridu As Type
        Get
            Return GetValue(ProTriduProperty)
        End Get
        Set(value As Type)
            SetValue(ProTriduProperty, value)
        End Set
    End Property

    <Category("GarmeNix")> _
    Public Property Tridy As Type()
        Get
            Return CType(GetValue(TridyProperty), Type())
        End Get
        Private Set(value As Type())
            SetValue(TridyPropertyKey, value)
        End Set
    End Property

    <Category("GarmeNix")> _
    Public Property VybranaTrida As Type
        Get
            Return CType(GetValue(VybranaTridaProperty), Type)
        End Get
        Set(value As Type)
            SetValue(VybranaTridaProperty, value)
        End Set
    End Property

    <Category("GarmeNix")> _
    Public Property FlagProReloadObjektu As Boolean
        Get
            Return CBool(GetValue(FlagProReloadObjektuProperty))
        End Get
        Set(value As Boolean)
            SetValue(FlagProReloadObjektuProperty, value)
        End Set
    End Property


    <Category("GarmeNix")> _
    Public Property Sablona As String
        Get
            Return CStr(GetValue(SablonaProperty))
        End Get
        Set(value As String)
            SetValue(SablonaProperty, value)
        End Set
    End Property

    <Category("GarmeNix")> _
    Public Property Struktura As List(Of ITypStrukturyPropertky)
        Get
            Return CType(GetValue(StrukturaProperty), List(Of cz.solrovan.common.ITypStrukturyPropertky))
        End Get
        Private Set(value As List(Of cz.solrovan.common.ITypStrukturyPropertky))
            SetValue(StrukturaPropertyKey, value)
        End Set
    End Property

    Private Shared Sub PropertkyZNamespacu_Changed(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim Editor As GarmeNixEditorSablon = CType(d, GarmeNixEditorSablon)
        nastavStrukturu(Editor)
    End Sub

    ''' <summary>
    ''' Rebuilds Struktura from VybranaTrida, searching the given namespaces plus ProTridu's
    ''' namespace. A ProTridu change alone does not trigger it.
    ''' </summary>
    Private Shared Sub nastavStrukturu(Editor As GarmeNixEditorSablon)
        'Nastavení struktury pro generickou třídu
        Dim Propertky As List(Of ITypStrukturyPropertky)
        ' With no selected type, Struktura keeps its previous value instead of being cleared.
        If Editor.VybranaTrida Is Nothing Then Return

        Dim zns As New List(Of String)

        If Editor.PropertkyZNamespacu IsNot Nothing Then
            zns.AddRange(Editor.PropertkyZNamespacu)
        End If

        ' ProTridu's namespace, when ProTridu is set, is searched but never listed twice. With {"A"} given and
        ' ProTridu in "B", the search uses {"A","B"}. If ProTridu is in "A", it uses just
        ' {"A"}.
        If Editor.ProTridu IsNot Nothing AndAlso Not zns.Contains(Editor.ProTridu.Namespace) Then
            zns.Add(Editor.ProTridu.Namespace)
        End If

        Propertky = clsVerejnePropertky.DejPropertky(Editor.VybranaTrida, zns.ToArray)

        ' The clsVlastnostiProSablony properties are appended only when the selected type produced
        ' at least one entry. An empty list is stored as it is, so the template properties never
        ' appear alone.
        If Propertky IsNot Nothing AndAlso
           Propertky.Count > 0 Then
            Propertky.AddRange(clsVerejnePropertky.DejPropertky(GetType(clsVlastnostiProSablony), zns.ToArray))
        End If

        Editor.Struktura = Propertky
    End Sub

    Private Shared Sub VybranaTrida_Changed(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim Editor As GarmeNixEditorSablon = CType(d, GarmeNixEditorSablon)
        nastavStrukturu(Editor)
    End Sub

    Private Shared Sub ProTridu_Changed(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If e.NewValue Is Nothing Then
            Return
        End If
        Dim Editor As GarmeNixEditorSablon = CType(d, GarmeNixEditorSablon)
        Editor.Tridy = clsVerejnePropertky.Tridy(Assembly.GetAssembly(Editor.ProTridu))
    End Sub

    ''' <summary>
    ''' ProTridu is set before VybranaTrida. The rebuild triggered by VybranaTrida then already sees
    ''' the new ProTridu namespace. With Nothing, ProTridu_Changed returns early and nastavStrukturu
    ''' exits, so Tridy and Struktura keep their old values.
    ''' </summary>
    Private Shared Sub PredvybranaTrida_Changed(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim Editor As GarmeNixEditorSablon = CType(d, GarmeNixEditorSablon)
        Editor.ProTridu = CType(e.NewValue, Type)
        Editor.VybranaTrida = CType(e.NewValue, Type)
    End Sub
#End Region

#End Region
End Class
