' Builds a color picker whose offered brushes live in the read-only SeznamBarev property and whose
' chosen brush is VybranaBarva. KolekceBarev selects where SeznamBarev comes from: the Brushes set
' read by reflection and cached in a shared field, one of two fixed per-instance lists, or the
' caller's VlastniBarvy. nastavBarvy recomputes SeznamBarev and is run from the constructor and
' from the change callbacks of both KolekceBarev and VlastniBarvy. VybranaBarvaCommand lets a
' template set VybranaBarva through a command.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class GarmeNixColorPicker
    Inherits UserControl

    ''' <summary>
    ''' Values start at 0 and run consecutively; nastavBarvy has one case per member, so a new
    ''' member needs its own case there or SeznamBarev is left unchanged when it is chosen.
    ''' </summary>
    Public Enum SeznamBarevEnum As Integer
        ZBrushes = 0
        Definovane
        KontrastniTmave
        Vlastni
    End Enum

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(GarmeNixColorPicker), New FrameworkPropertyMetadata(GetType(GarmeNixColorPicker)))
    End Sub

    ''' <summary>
    ''' Defaults to ZBrushes; its callback reruns nastavBarvy so SeznamBarev switches whenever the
    ''' mode changes.
    ''' </summary>
    Public Shared ReadOnly KolekceBarevProperty As DependencyProperty = DependencyProperty.Register("KolekceBarev", GetType(SeznamBarevEnum), GetType(GarmeNixColorPicker), New FrameworkPropertyMetadata(SeznamBarevEnum.ZBrushes, AddressOf KolekceBarev_PropertyChanged))
    ''' <summary>
    ''' The change callback fires only when a different list reference is assigned; adding items to
    ''' the same list object does not refresh SeznamBarev.
    ''' </summary>
    Public Shared ReadOnly VlastniBarvyProperty As DependencyProperty = DependencyProperty.Register("VlastniBarvy", GetType(List(Of Brush)), GetType(GarmeNixColorPicker), New FrameworkPropertyMetadata(Nothing, AddressOf VlastniBarvy_PropertyChanged))
    ''' <summary>
    ''' Registered read-only, so only this class, which holds the key, can assign it; its default is
    ''' the shared reflected list, and calling DejSeznamBarev here also fills the cache.
    ''' </summary>
    Private Shared ReadOnly SeznamBarevPropertyKey As DependencyPropertyKey = DependencyProperty.RegisterReadOnly("SeznamBarev", GetType(List(Of Brush)), GetType(GarmeNixColorPicker), New FrameworkPropertyMetadata(DejSeznamBarev()))
    Public Shared ReadOnly SeznamBarevProperty As DependencyProperty = SeznamBarevPropertyKey.DependencyProperty
    ''' <summary>
    ''' Defaults to the first reflected Brushes entry and binds two-way unless a binding says
    ''' otherwise, so a bound source receives the pick.
    ''' </summary>
    Public Shared ReadOnly VybranaBarvaProperty As DependencyProperty = DependencyProperty.Register("VybranaBarva", GetType(Brush), GetType(GarmeNixColorPicker), New FrameworkPropertyMetadata(DejSeznamBarev()(0), FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    Private ReadOnly mDefinovane As New List(Of Brush) From {Brushes.Maroon, Brushes.DarkRed, Brushes.Firebrick, Brushes.Brown, Brushes.IndianRed, Brushes.Sienna,
                                                              Brushes.Chocolate, Brushes.Goldenrod, Brushes.Orange, Brushes.DarkSalmon, Brushes.Salmon,
                                                              Brushes.Tomato, Brushes.OrangeRed, Brushes.Red, Brushes.Crimson, Brushes.MediumVioletRed,
                                                              Brushes.DeepPink, Brushes.HotPink, Brushes.PaleVioletRed, Brushes.Orchid, Brushes.MediumOrchid,
                                                              Brushes.DarkOrchid, Brushes.DarkMagenta, Brushes.Purple, Brushes.DarkViolet, Brushes.MediumPurple,
                                                              Brushes.BlueViolet, Brushes.Indigo, Brushes.Navy, Brushes.DarkSlateBlue, Brushes.SlateBlue,
                                                              Brushes.MediumSlateBlue, Brushes.RoyalBlue, Brushes.DodgerBlue, Brushes.SteelBlue, Brushes.CornflowerBlue,
                                                              Brushes.SkyBlue, Brushes.DarkTurquoise, Brushes.LightSeaGreen, Brushes.CadetBlue, Brushes.DarkCyan,
                                                              Brushes.Teal, Brushes.DarkGreen, Brushes.DarkOliveGreen, Brushes.OliveDrab, Brushes.LimeGreen,
                                                              Brushes.ForestGreen, Brushes.SeaGreen, Brushes.MediumSeaGreen, Brushes.DarkSeaGreen, Brushes.LightSlateGray,
                                                              Brushes.SlateGray, Brushes.DarkSlateGray, Brushes.Black}

    ''' <summary>
    ''' The hex strings are parsed by BrushConverter each time a picker is created, and the Object
    ''' results are converted to Brush as they are added.
    ''' </summary>
    Private ReadOnly mKontrastniTmave As New List(Of Brush) From {New BrushConverter().ConvertFrom("#5C0000"), New BrushConverter().ConvertFrom("#9C0505"),
                                                                  Brushes.Crimson, Brushes.MediumVioletRed, Brushes.Purple, Brushes.Indigo,
                                                                  Brushes.Navy, New BrushConverter().ConvertFrom("#0059AE"), Brushes.Teal, Brushes.SeaGreen,
                                                                  Brushes.DarkGreen, New BrushConverter().ConvertFrom("#005757")}

    ''' <summary>
    ''' Has no initializer, so the list cached during the registrations above is not reset when
    ''' shared fields initialize in declaration order; adding one would split the metadata default
    ''' from later DejSeznamBarev results.
    ''' </summary>
    Private Shared mSeznamBarev As List(Of Brush)

    Public Sub New()
        ' Instance fields are initialized before this runs, so the fixed lists already exist;
        ' KolekceBarev still holds its default here, giving the reflected list until the mode is
        ' set.
        nastavBarvy(Me)
    End Sub

    <System.ComponentModel.Category("GarmeNix")>
    Public Property KolekceBarev As SeznamBarevEnum
        Get
            Return CType(GetValue(KolekceBarevProperty), SeznamBarevEnum)
        End Get
        Set(value As SeznamBarevEnum)
            SetValue(KolekceBarevProperty, value)
        End Set
    End Property

    <System.ComponentModel.Category("GarmeNix")>
    Public Property VlastniBarvy As List(Of Brush)
        Get
            Return CType(GetValue(VlastniBarvyProperty), List(Of Brush))
        End Get
        Set(value As List(Of Brush))
            SetValue(VlastniBarvyProperty, value)
        End Set
    End Property

    <System.ComponentModel.Category("GarmeNix")>
    Public Property VybranaBarva As Brush
        Get
            Return CType(GetValue(VybranaBarvaProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(VybranaBarvaProperty, value)
        End Set
    End Property

    <System.ComponentModel.Category("GarmeNix")>
    Public Property SeznamBarev As List(Of Brush)
        Get
            Return CType(GetValue(SeznamBarevProperty), List(Of Brush))
        End Get
        Private Set(value As List(Of Brush))
            SetValue(SeznamBarevPropertyKey, value)
        End Set
    End Property

    ''' <summary>
    ''' Builds the list on first call from the public static properties of Brushes, then hands the
    ''' same list object to every caller, so a change to it shows in every picker in ZBrushes mode.
    ''' </summary>
    Public Shared Function DejSeznamBarev() As List(Of Brush)
        If mSeznamBarev Is Nothing Then
            Dim lBrusheInfo = GetType(Brushes).GetProperties(BindingFlags.Public Or BindingFlags.Static)
            ' GetValue ignores its target argument for static properties; Cast(Of Brush) turns the
            ' Object values into brushes.
            Dim lBrushe = (From lItem In lBrusheInfo Where lItem.ReflectedType Is GetType(Brushes) Select lItem.GetValue(lItem, Nothing)).Cast(Of Brush)()

            mSeznamBarev = lBrushe.ToList
        End If

        Return mSeznamBarev
    End Function

    Private Shared Sub KolekceBarev_PropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim lMe = CType(d, GarmeNixColorPicker)
        nastavBarvy(lMe)
    End Sub

    ''' <summary>
    ''' Assigns a list reference, not a copy; in Vlastni mode a VlastniBarvy of Nothing leaves
    ''' SeznamBarev as Nothing.
    ''' </summary>
    Private Shared Sub nastavBarvy(lMe As GarmeNixColorPicker)
        Select Case lMe.KolekceBarev
            Case SeznamBarevEnum.Definovane
                lMe.SeznamBarev = lMe.mDefinovane

            Case SeznamBarevEnum.Vlastni
                lMe.SeznamBarev = lMe.VlastniBarvy

            Case SeznamBarevEnum.KontrastniTmave
                lMe.SeznamBarev = lMe.mKontrastniTmave

            Case SeznamBarevEnum.ZBrushes
                lMe.SeznamBarev = GarmeNixColorPicker.DejSeznamBarev()

        End Select
    End Sub

    Private Shared Sub VlastniBarvy_PropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim lMe = CType(d, GarmeNixColorPicker)
        nastavBarvy(lMe)
    End Sub

    ''' <summary>
    ''' Each read returns a new command object whose lambda stores its Brush argument in
    ''' VybranaBarva, which the two-way default then pushes to a bound source.
    ''' </summary>
    Public ReadOnly Property VybranaBarvaCommand() As System.Windows.Input.ICommand
        Get
            Return New cz.solrovan.common.clsGenericCommand(Sub(Barva As Brush)
                                                                VybranaBarva = Barva
                                                            End Sub)
        End Get
    End Property


End Class
