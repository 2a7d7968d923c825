' Offers a list of classes taken from the assembly of a chosen base type, and builds a property
' structure for the selected class. Setting ProTridu fills the read-only Tridy from
' clsVerejnePropertky.Tridy for that type's assembly. Setting VybranaTrida or PropertkyZNamespacu
' rebuilds the read-only Struktura from the selected class and a namespace list that always
' includes ProTridu's namespace. PredvybranaTrida drives both at once: it sets ProTridu before
' VybranaTrida, so the structure is built with the new type's namespace.
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel

#Region "Tridy"

''' <summary>
''' Control pro editaci struktury views
''' </summary>
''' <remarks></remarks>
Public Class GarmeNixEditorPrehledu : Inherits UserControl

   ''' <summary>
   ''' A type set here becomes both ProTridu and VybranaTrida. Setting Nothing clears only
   ''' VybranaTrida and leaves ProTridu as it was.
   ''' </summary>
   <Category("GarmeNix")>
   Public Property PredvybranaTrida As Type
      Get
         Return GetValue(PredvybranaTridaProperty)
      End Get
      Set(value As Type)
         SetValue(PredvybranaTridaProperty, value)
      End Set
   End Property
   Public Shared ReadOnly PredvybranaTridaProperty As DependencyProperty = _
            DependencyProperty.Register("PredvybranaTrida", GetType(Type), GetType(GarmeNixEditorPrehledu),
                                       New FrameworkPropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf PredvybranaTrida_Changed)))

   ''' <summary>
   ''' These extra namespaces are passed on when Struktura is built. When this is Nothing, only
   ''' ProTridu's namespace is used.
   ''' </summary>
   <Category("GarmeNix")>
   Public Property PropertkyZNamespacu As String()
      Get
         Return GetValue(PropertkyZNamespacuProperty)
      End Get
      Set(value As String())
         SetValue(PropertkyZNamespacuProperty, value)
      End Set
   End Property
   Public Shared ReadOnly PropertkyZNamespacuProperty As DependencyProperty = _
            DependencyProperty.Register("PropertkyZNamespacu", GetType(String()), GetType(GarmeNixEditorPrehledu),
                                       New FrameworkPropertyMetadata(New PropertyChangedCallback(AddressOf PropertkyZNamespacu_Changed)))

   <Category("GarmeNix")>
   Public Property ProTridu As Type
      Get
         Return GetValue(ProTriduProperty)
      End Get
      Set(value As Type)
         SetValue(ProTriduProperty, value)
      End Set
   End Property
   ''' <summary>
   ''' The callback does not run for the default type, so Tridy stays Nothing until ProTridu is set.
   ''' A new value of Nothing is ignored and leaves Tridy unchanged. Changing ProTridu alone does
   ''' not rebuild Struktura.
   ''' </summary>
   Public Shared ReadOnly ProTriduProperty As DependencyProperty = _
             DependencyProperty.Register("ProTridu", GetType(Type), GetType(GarmeNixEditorPrehledu),
                                        New FrameworkPropertyMetadata(GetType(common.clsViewModelBase), New PropertyChangedCallback(AddressOf ProTridu_Changed)))

   <Category("GarmeNix")>
   Public Property Tridy As Type()
      Get
         Return GetValue(TridyProperty)
      End Get
      Private Set(value As Type())
         SetValue(TridyPropertyKey, value)
      End Set
   End Property
   ''' <summary>
   ''' Tridy and Struktura are read-only dependency properties, and only this class holds the keys
   ''' that can write them.
   ''' </summary>
   Private Shared ReadOnly TridyPropertyKey As DependencyPropertyKey = _
            DependencyProperty.RegisterReadOnly("Tridy", GetType(Type()), GetType(GarmeNixEditorPrehledu), New FrameworkPropertyMetadata(Nothing))
   Public Shared ReadOnly TridyProperty As DependencyProperty = TridyPropertyKey.DependencyProperty

   <Category("GarmeNix")>
   Public Property VybranaTrida As Type
      Get
         Return GetValue(VybranaTridaProperty)
      End Get
      Set(value As Type)
         SetValue(VybranaTridaProperty, value)
      End Set
   End Property
   Public Shared ReadOnly VybranaTridaProperty As DependencyProperty = _
             DependencyProperty.Register("VybranaTrida", GetType(Type), GetType(GarmeNixEditorPrehledu), _
                                         New FrameworkPropertyMetadata(New PropertyChangedCallback(AddressOf VybranaTrida_Changed)))

   <Category("GarmeNix")>
   Public Property Sablona As String
      Get
         Return GetValue(SablonaProperty)
      End Get
      Set(value As String)
         SetValue(SablonaProperty, value)
      End Set
   End Property
   Public Shared ReadOnly SablonaProperty As DependencyProperty = _
            DependencyProperty.Register("Sablona", GetType(String), GetType(GarmeNixEditorPrehledu), New FrameworkPropertyMetadata(""))

   <Category("GarmeNix")>
   Public Property Struktura As List(Of cz.solrovan.common.ITypStrukturyPropertky)
      Get
         Return GetValue(StrukturaProperty)
      End Get
      Private Set(value As List(Of cz.solrovan.common.ITypStrukturyPropertky))
         SetValue(StrukturaPropertyKey, value)
      End Set
   End Property
   Private Shared ReadOnly StrukturaPropertyKey As DependencyPropertyKey = _
                DependencyProperty.RegisterReadOnly("Struktura", GetType(List(Of cz.solrovan.common.ITypStrukturyPropertky)), GetType(GarmeNixEditorPrehledu), New FrameworkPropertyMetadata(Nothing))
   Public Shared ReadOnly StrukturaProperty As DependencyProperty = StrukturaPropertyKey.DependencyProperty

   <Category("GarmeNix")>
   Public Property VybranyUzel As cz.solrovan.common.StrukturaPropertekItemUzel
      Get
         Return GetValue(VybranyUzelProperty)
      End Get
      Set(value As cz.solrovan.common.StrukturaPropertekItemUzel)
         SetValue(VybranyUzelProperty, value)
      End Set
   End Property
   Public Shared ReadOnly VybranyUzelProperty As DependencyProperty = _
             DependencyProperty.Register("VybranyUzel", GetType(cz.solrovan.common.StrukturaPropertekItemUzel), GetType(GarmeNixEditorPrehledu),
                                         New FrameworkPropertyMetadata(Nothing))

   ''' <summary>
   ''' Maps the default style key to this type, so the theme style keyed to it supplies the
   ''' template.
   ''' </summary>
   Shared Sub New()
      DefaultStyleKeyProperty.OverrideMetadata(GetType(GarmeNixEditorPrehledu), New FrameworkPropertyMetadata(GetType(GarmeNixEditorPrehledu)))
   End Sub

   Private Shared Sub PropertkyZNamespacu_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
      Dim EDP As GarmeNixEditorPrehledu = CType(d, GarmeNixEditorPrehledu)
      nastavStrukturu(EDP)
   End Sub
   ''' <summary>
   ''' Struktura keeps its last value while no class is selected. Example: PropertkyZNamespacu
   ''' {"A.B"} with ProTridu in namespace A.C gives {"A.B", "A.C"}. With ProTridu in A.B the list
   ''' stays {"A.B"}, so no namespace is passed twice.
   ''' </summary>
   Private Shared Sub nastavStrukturu(Editor As GarmeNixEditorPrehledu)
      If Editor.VybranaTrida Is Nothing Then Exit Sub
      Dim NamespacesList As New List(Of String)
      If Not Editor.PropertkyZNamespacu Is Nothing Then NamespacesList.AddRange(Editor.PropertkyZNamespacu)
      If Not NamespacesList.Contains(Editor.ProTridu.Namespace) Then NamespacesList.Add(Editor.ProTridu.Namespace)
      ' Struktura is replaced whole by the result; nothing is merged with the previous structure.
      Editor.Struktura = common.clsVerejnePropertky.DejPropertky(Editor.VybranaTrida, NamespacesList.ToArray)

   End Sub

   Private Shared Sub VybranaTrida_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
      Dim EDP As GarmeNixEditorPrehledu = CType(d, GarmeNixEditorPrehledu)
      nastavStrukturu(EDP)
   End Sub

   Private Shared Sub ProTridu_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
      If Not e.NewValue Is Nothing Then
         Dim EDP As GarmeNixEditorPrehledu = CType(d, GarmeNixEditorPrehledu)

         ' EDP.ProTridu already holds the new value here, so GetAssembly returns the assembly that
         ' defines the newly set type.
         EDP.Tridy = common.clsVerejnePropertky.Tridy(System.Reflection.Assembly.GetAssembly(EDP.ProTridu))
      End If
   End Sub
   ''' <summary>
   ''' The order matters: nastavStrukturu runs from the second write and reads ProTridu's namespace,
   ''' so ProTridu has to be updated first. A write that leaves a value unchanged runs no callback.
   ''' </summary>
   Private Shared Sub PredvybranaTrida_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
      Dim EDP As GarmeNixEditorPrehledu = CType(d, GarmeNixEditorPrehledu)
      If Not e.NewValue Is Nothing Then EDP.ProTridu = e.NewValue
      EDP.VybranaTrida = e.NewValue
   End Sub
End Class
#End Region
