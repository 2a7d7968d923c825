' Shows a clsPrehledVysledek report result and exposes its display options as dependency
' properties that templates and bindings can set. Prehled, ZobrazovatParametry and ZobrazitFiltry
' share one change callback. That callback pushes the control's filter flag into the current
' report, turns off parameter display when the report has no parameters, turns off the record
' count for SQL aggregation reports, and then recomputes the read-only ParametryExpanded flag.
' ZobrazitPocetZaznamu, IsInGroupBox and RozbalitParametry have no callback, so changing one of
' them alone triggers none of these corrections. The control's look comes from a default style
' keyed by its own type.
Imports System.Windows
Imports System.Windows.Controls
Imports cz.solrovan.sys

Public Class GarmeNixZobrazeniPrehledu
    Inherits UserControl

    ''' <summary>
    ''' Binds two-way by default, so a binding on Prehled writes back to its source. Changing it
    ''' back to Nothing makes the callback only clear ParametryExpanded.
    ''' </summary>
    Public Shared ReadOnly PrehledProperty As DependencyProperty = DependencyProperty.Register( _
                                            "Prehled", _
                                            GetType(clsPrehledVysledek), _
                                            GetType(GarmeNixZobrazeniPrehledu),
                                            New FrameworkPropertyMetadata( _
                                                Nothing,
                                                FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                                New PropertyChangedCallback(AddressOf PrehledNeboParametryNeboFiltry_Changed) _
                                            )
                                        )

    ''' <summary>
    ''' Nastaveni konkretniho prehledu pro zobrazeni
    ''' </summary>
    <System.ComponentModel.Category("GarmeNix")> _
    Public Property Prehled As clsPrehledVysledek
        Get
            Return GetValue(PrehledProperty)
        End Get
        Set(ByVal value As clsPrehledVysledek)
            ' A changed value runs PrehledNeboParametryNeboFiltry_Changed, which copies
            ' ZobrazitFiltry into the new report and may reset ZobrazovatParametry and
            ' ZobrazitPocetZaznamu.
            SetValue(PrehledProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Shares the Prehled callback, so toggling it recomputes ParametryExpanded, and the callback
    ''' may set it straight back to False when the report has no parameters.
    ''' </summary>
    Public Shared ReadOnly ZobrazovatParametryProperty As DependencyProperty = DependencyProperty.Register( _
                                            "ZobrazovatParametry", _
                                            GetType(Boolean), _
                                            GetType(GarmeNixZobrazeniPrehledu),
                                            New FrameworkPropertyMetadata( _
                                                False,
                                                New PropertyChangedCallback(AddressOf PrehledNeboParametryNeboFiltry_Changed) _
                                            )
                                        )
    ''' <summary>
    ''' Nastaveni, zda se budou zobrazovat parametry principalniho prehledu
    ''' </summary>
    ''' <remarks>Default = false</remarks>
    <System.ComponentModel.Category("GarmeNix")> _
    Public Property ZobrazovatParametry As Boolean
        Get
            Return GetValue(ZobrazovatParametryProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ZobrazovatParametryProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Registered read-only, so only code holding this private key can write the value, and within
    ''' this class it is written only at the end of the change callback.
    ''' </summary>
    Private Shared ReadOnly ParametryExpandedPropertyKey As DependencyPropertyKey = DependencyProperty.RegisterReadOnly( _
        "ParametryExpanded", _
        GetType(Boolean), _
        GetType(GarmeNixZobrazeniPrehledu), _
        New FrameworkPropertyMetadata(Nothing) _
    )

    ''' <summary>
    ''' Public identifier of the read-only property, for bindings and triggers that only read it.
    ''' </summary>
    Public Shared ReadOnly ParametryExpandedProperty As DependencyProperty = ParametryExpandedPropertyKey.DependencyProperty


    Public Property ParametryExpanded As Boolean
        Get
            Return GetValue(ParametryExpandedProperty)
        End Get
        Private Set(ByVal value As Boolean)
            SetValue(ParametryExpandedPropertyKey, value)
        End Set
    End Property


    ''' <summary>
    ''' Has no change callback. The callback clears this flag for SQL aggregation reports only when
    ''' Prehled, ZobrazovatParametry or ZobrazitFiltry changes, so setting it to True afterwards is
    ''' not checked again.
    ''' </summary>
    Public Shared ReadOnly ZobrazitPocetZaznamuProperty As DependencyProperty = DependencyProperty.Register( _
                                            "ZobrazitPocetZaznamu", _
                                            GetType(Boolean), _
                                            GetType(GarmeNixZobrazeniPrehledu),
                                            New FrameworkPropertyMetadata( _
                                                False _
                                            )
                                        )
    ''' <summary>
    ''' Nastaveni, zda se budou vedle polozky prehledu zobrazovat pocet zaznamu v tzv. (...)
    ''' </summary>
    ''' <remarks>V pripade, ze polozka neni typu prehled, pak se pocet nezobrazuje.
    ''' Default = false 
    ''' </remarks>
    <System.ComponentModel.Category("GarmeNix")> _
    Public Property ZobrazitPocetZaznamu As Boolean
        Get
            Return GetValue(ZobrazitPocetZaznamuProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ZobrazitPocetZaznamuProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsInGroupBoxProperty As DependencyProperty = DependencyProperty.Register( _
                                            "IsInGroupBox", _
                                            GetType(Boolean), _
                                            GetType(GarmeNixZobrazeniPrehledu),
                                            New FrameworkPropertyMetadata( _
                                                False _
                                            )
                                        )
    <System.ComponentModel.Category("GarmeNix")> _
    Public Property IsInGroupBox As Boolean
        Get
            Return GetValue(IsInGroupBoxProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsInGroupBoxProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Each change of this value, or of Prehled or ZobrazovatParametry, copies it into
    ''' Prehled.ZobrazitFiltry, so the control's setting overrides the report's own.
    ''' </summary>
    Public Shared ReadOnly ZobrazitFiltryProperty As DependencyProperty = DependencyProperty.Register( _
                                            "ZobrazitFiltry", _
                                            GetType(Boolean), _
                                            GetType(GarmeNixZobrazeniPrehledu),
                                            New FrameworkPropertyMetadata( _
                                                False,
                                                New PropertyChangedCallback(AddressOf PrehledNeboParametryNeboFiltry_Changed) _
                                            )
                                        )
    ''' <summary>
    ''' Nastaveni, zda se budou zobrazovat filtry prehledu
    ''' </summary>
    ''' <remarks>Default = false 
    ''' </remarks>
    <System.ComponentModel.Category("GarmeNix")> _
    Public Property ZobrazitFiltry As Boolean
        Get
            Return GetValue(ZobrazitFiltryProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ZobrazitFiltryProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The callback never reads this value, and it does not feed ParametryExpanded. Unlike the
    ''' other flags, it defaults to True.
    ''' </summary>
    Public Shared ReadOnly RozbalitParametryProperty As DependencyProperty = DependencyProperty.Register( _
                                            "RozbalitParametry", _
                                            GetType(Boolean), _
                                            GetType(GarmeNixZobrazeniPrehledu),
                                            New FrameworkPropertyMetadata( _
                                                True _
                                            )
                                        )
    ''' <summary>
    ''' Ovlada zda se bude skupina parametru rozbalovat na viceradkovy record
    ''' </summary>
    ''' <remarks>Default je 'True'</remarks>
    <System.ComponentModel.Category("GarmeNix")> _
    Public Property RozbalitParametry As Boolean
        Get
            Return GetValue(RozbalitParametryProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(RozbalitParametryProperty, value)
        End Set
    End Property

    Shared Sub New()
        ' Makes WPF look up the default style keyed by this type, so the control takes its
        ' template from that style.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(GarmeNixZobrazeniPrehledu), New FrameworkPropertyMetadata(GetType(GarmeNixZobrazeniPrehledu)))
    End Sub

    Private Shared Sub PrehledNeboParametryNeboFiltry_Changed(ByVal d As Windows.DependencyObject, ByVal e As Windows.DependencyPropertyChangedEventArgs)
        ' The cast holds because the callback is registered only on properties that this class
        ' owns.
        Dim app As GarmeNixZobrazeniPrehledu = DirectCast(d, GarmeNixZobrazeniPrehledu)

        'Jestlize se vymeni prehled, pak prekopiruji hodnotu ZobrazitFiltry prehledu
        If app.Prehled IsNot Nothing Then
            app.Prehled.ZobrazitFiltry = app.ZobrazitFiltry
            'Pokud se nezobrazuji parametry, pak nastavim i ParametryExpanded = false
            If app.ZobrazovatParametry AndAlso app.Prehled.Parametry.Count = 0 Then
                app.ZobrazovatParametry = False
            End If

            '+ Pokud se zobrazuje pocet zaznamu, pak to vynuluji
            If app.ZobrazitPocetZaznamu AndAlso app.Prehled.Prehled IsNot Nothing AndAlso app.Prehled.Prehled.TypPrehledu = clsPrehled.TypyPrehledu.AgregaceSQL Then
                app.ZobrazitPocetZaznamu = False
            End If

        End If
        ' Computed even when Prehled is Nothing. For example, ZobrazovatParametry True with 2
        ' parameters gives True. With 0 parameters the flag was already reset above, giving False.
        ' With no Prehled the result is False.
        app.ParametryExpanded = (app.ZobrazovatParametry AndAlso app.Prehled IsNot Nothing AndAlso app.Prehled.Parametry.Count > 0)
    End Sub
End Class
