Option Explicit On
Imports cz.solrovan.common
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml
Imports System.Windows.Markup
Imports System.IO

''' <summary>
''' Základní funkce dodávané jádrem pro každý modul
''' </summary>
Public MustInherit Class clsJadroModulu
    Implements cz.solrovan.common.IModul
    ''' <summary> Rozhraní na jádro iSKAMu </summary>
    Protected ReadOnly Property JadroISKAM() As clsJadroISKAM
        Get
            Static _JadroISKAM As clsJadroISKAM = clsJadroISKAM.GetJadro
            Return _JadroISKAM
        End Get
    End Property
    ''' <summary>
    ''' Název modulu
    ''' </summary>
    Public MustOverride ReadOnly Property Nazev() As String Implements IModul.Nazev
    ''' <summary>
    ''' Název DLL modulu
    ''' </summary>
    Public MustOverride ReadOnly Property DLL() As String Implements IModul.DLL
    ''' <summary>
    ''' Vlastnosti modulu
    ''' </summary>
    Public MustOverride Property VlastnostiModulu() As clsModulyDLL.Plugin Implements IModul.VlastnostiModulu

    Private Sub signaler_DejURLInfo(ByVal sender As Object, ByVal e As cz.solrovan.common.clsCommonSignaler.URLInfoEventArgs)
        Try
            ' Every module subscribes to the same signaler event, so each one answers only links
            ' whose ModulName equals its own DLL.
            If e.Co IsNot Nothing AndAlso e.Co.ModulName IsNot Nothing AndAlso e.Co.ModulName = DLL Then
                DejURLInfo(e)
            End If
        Catch ex As Exception
            ' A failure in one module is logged here and is not passed back to the code that
            ' raised the event.
            clsLogError.LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Inicializace modulu - pokud je potřeba, inicializují se naplánované úlohy. Třída může měnit chování
    ''' ale může volat i obecný kód v této podtřídě
    ''' </summary>
    Public Overridable Sub Inicializace() Implements IModul.Inicializace
        clsTypeInfo.RegistrujKolekce(Me.GetType.Assembly, DLL)
        ' Each call adds another subscription. Calling Inicializace twice makes DejURLInfo run
        ' twice per event.
        AddHandler clsCommonSignaler.GetSignaler.DejURLInfo, AddressOf signaler_DejURLInfo

        ' Scheduled jobs start only with permission to the scheduled job module or for a jobworker
        ' user.
        If clsOpravneni.NaplanovaneUlohy.Modul OrElse clsJadroISKAM.GetJadro.PrihlasenyUzivatel.IsJobworker Then
            InicializaceNaplanovanychUloh()
        End If
    End Sub
    ''' <summary>
    ''' Inicializace naplánovaných úloh modulu
    ''' </summary>
    Protected Overridable Sub InicializaceNaplanovanychUloh()

    End Sub
    ''' <summary>
    ''' Uzavření modulu
    ''' </summary>
    Public Overridable Sub Konec() Implements IModul.Konec

    End Sub
    ''' <summary>
    ''' Součást protokolu modulu iSKAM pro ukončení
    ''' </summary>
    Public Overridable Function SmimSkoncit() As Boolean Implements IModul.SmimSkoncit
        ' By default the module never blocks the application from closing.
        Return True
    End Function
    ''' <summary>
    ''' Slouží k tomu, aby modul mohl určit, zda daný uživatel může používat modul (plugin)
    ''' </summary>
    Public Overridable Function MaUzivatelPravoKModulu() As Boolean Implements IModul.MaUzivatelPravoKModulu
        ' By default every user may use the module.
        Return True
    End Function
    ''' <summary>
    ''' Vytvoří clsChildWindow pro zobrazení objektu
    ''' </summary>
    ''' <param name="Item">Objekt </param>
    Protected Function DejChildWindow(ByVal Item As Object) As clsChildWindow
        Dim _Ti As clsTypeInfo = clsTypeInfo.GetTypeInfo(Item.GetType)
        Dim _Dr As DataRowBasedObject = TryCast(Item, DataRowBasedObject)
        ' Only DataRowBasedObject items get a child window. Anything else returns Nothing.
        If _Dr Is Nothing Then Return Nothing
        Dim _Where As String = ""
        If Not _Dr.IsNew Then
            If _Ti.NazevTabulky <> "" And _Dr IsNot Nothing Then
                ' For example, table name Osoba with ID 5 gives the filter IDOsoba=5. New
                ' records keep an empty filter.
                _Where = "ID" & _Ti.NazevTabulky & "=" & _Dr.ID.ToString
            End If
        End If
        Dim _ChildWindow As New clsChildWindow(DirectCast(_Ti.DejUserControl(Item), FrameworkElement), _Where)
        ' Quick links are set only for saved records, which are the ones with a filter.
        If _ChildWindow.SearchEngine IsNot Nothing AndAlso _Where <> "" Then
            _ChildWindow.SearchEngine.ObjektProRychleOdkazy = Item
        End If
        Return _ChildWindow
    End Function

    ''' <summary>
    ''' Metoda otevře nový panel, který umožňuje prohlížet, editovat, nebo zakládat objekty daného typu
    ''' </summary>
    ''' <param name="TCol">Typ, který má být zobrazován</param>
    ''' <param name="Co">Objekt url objektu, obsahující parametry obsahu </param>
    ''' <param name="Okno">Zda se má objekt zobrazit jako okno</param>
    ''' <param name="PopisNovy">Slouží k popisu objektu, který se otevře. Zatím nepoužíváno</param>
    Protected Function OtevriNovyPanel(Of TObj As {DataRowBasedObject}, TUsr As {UserControl, New}, TUsrVM As {clsViewModelBase})(ByVal TCol As Type, _
                                                                                               ByVal Co As cz.solrovan.common.clsISKAMURL, _
                                                                                               ByVal Okno As Boolean, ByVal PopisNovy As Integer) As clsChildWindow
        Dim _Obj As TObj = Nothing
        If Co.Values.ContainsKey("ID") Then
            Dim i As Object = Co.GetValue("ID")
            Dim ii As Integer = i
            ' IDs below Byte.MaxValue are passed to GetItem boxed as Byte.
            If ii < Byte.MaxValue Then
                i = CByte(i)
            ElseIf ii >= Byte.MaxValue And ii < Short.MaxValue Then
                i = CShort(i)
            Else
                i = CInt(i)
            End If
            ' GetItem must be a public Shared method on TCol or a base type. If there is none,
            ' _Met is Nothing and Invoke throws.
            Dim _Met As System.Reflection.MethodInfo = TCol.GetMethod("GetItem", Reflection.BindingFlags.FlattenHierarchy Or _
                                                            Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
            _Obj = CType(_Met.Invoke(Nothing, New Object() {i}), TObj)
        End If
        ' With no ID, or when GetItem returns Nothing, a new object from GetNewItem is shown
        ' instead.
        If _Obj Is Nothing Then
            _Obj = CType(TCol.GetMethod("GetNewItem", Reflection.BindingFlags.FlattenHierarchy Or _
                                                            Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static).Invoke(Nothing, Nothing), TObj)
        End If
        Dim _Usr As New TUsr
        ' TUsrVM needs a public constructor taking exactly one TObj. Without it, _VMConstructor is
        ' Nothing and Invoke throws.
        Dim _VMConstructor = GetType(TUsrVM).GetConstructor(New Type() {GetType(TObj)})
        _Usr.DataContext = CType(_VMConstructor.Invoke(New Object() {_Obj}), TUsrVM)
        Dim _ChildWindow As clsChildWindow
        ' When a window is requested, this method returns Nothing and the prepared control is not
        ' used.
        If Okno Then
            _ChildWindow = Nothing
        Else
            _ChildWindow = New clsChildWindow(_Usr)
        End If
        Return _ChildWindow
    End Function
    ''' <summary>
    ''' Obsahuje jednotlivé styly používané pro zobrazení panelu a jeho
    ''' částí
    ''' </summary>
    Protected ReadOnly Property DataTemplates(ByVal DataTemplatesResource As String) As ResourceDictionary
        Get
            ' This cache is per instance and ignores the argument after the first load. Later
            ' calls return the first dictionary, whatever resource string is passed.
            Static _DataTemplates As ResourceDictionary = Nothing
            If _DataTemplates Is Nothing Then
                Dim stringReader As New StringReader(DataTemplatesResource)
                Dim xmlReader As XmlReader = XmlReader.Create(stringReader)
                _DataTemplates = CType(XamlReader.Load(xmlReader), ResourceDictionary)
            End If
            Return _DataTemplates
        End Get
    End Property

    ''' <summary>
    ''' Slouží k doplnění informací pro zobrazit URL, pro některé moduly je možné doplnit atributy, specifické pro 
    ''' modul
    ''' </summary>
    Protected Overridable Sub DejURLInfo(ByVal e As clsCommonSignaler.URLInfoEventArgs)
        If e.Co.ModulName <> DLL Then
            Exit Sub
        End If
        For Each _Ti As clsTypeInfo In clsTypeInfo.GetAllInfos
            ' Dialog names are matched case-insensitively. Only the first matching type info is
            ' used, because of the Exit For below.
            If _Ti.NazevObjektuProUrl.ToLower = e.Co.DialogName.ToLower Then
                If e.NastavitIcon Then
                    e.Icon = _Ti.Icon
                End If
                If e.NastavitToolTip Then
                    e.ToolTip = _Ti.NazevObjektu
                End If
                If e.NastavitOpravneni Then
                    e.Opravneni = _Ti.OpravneniZobrazit.Invoke(e.Co)
                End If
                If e.NastavitModulISKAMu Then
                    ' Module names that are not listed here fall back to the Sprava submenu
                    ' style.
                    Select Case e.Co.ModulName.ToLower
                        Case "hotel"
                            e.ModulISKAMu = clsPodmenu.StylyPodmenu.Ubytovani
                        Case "stravovani"
                            e.ModulISKAMu = clsPodmenu.StylyPodmenu.Stravovani
                        Case "sklady"
                            e.ModulISKAMu = clsPodmenu.StylyPodmenu.Sklady
                        Case Else
                            e.ModulISKAMu = clsPodmenu.StylyPodmenu.Sprava
                    End Select
                End If
                If e.NastavitPopis Or e.NastavitChildWindow Then
                    Dim _Hledany As String = e.Co.GetValue("ID")
                    Dim _O As Object = Nothing
                    ' An empty or missing ID asks for a new item. If DejNewItem is Nothing, no
                    ' description or child window is filled in.
                    If _Hledany <> "" Then
                        _O = _Ti.DejItem.Invoke(_Hledany)
                    ElseIf _Ti.DejNewItem IsNot Nothing Then
                        _O = _Ti.DejNewItem.Invoke
                    End If
                    If _O IsNot Nothing Then
                        Dim _Dr As DataRowBasedObject = TryCast(_O, DataRowBasedObject)
                        If e.NastavitPopis Then
                            If _Dr IsNot Nothing Then
                                ' Records use ToStringP for the description. Other objects use
                                ' ToString.
                                e.Popis = _Dr.ToStringP
                            Else
                                e.Popis = _O.ToString
                            End If
                        End If
                        If e.NastavitChildWindow Then
                            e.ChildWindow = DejChildWindow(_O)
                        End If
                    End If
                End If
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Vrací resource pro šablony používané v modulu,
    ''' jejich obsah je definován v následující metodě 
    ''' <see cref="DataTemplatesResource">DataTemplatesResource</see>
    ''' </summary>
    Public Overridable ReadOnly Property DataTemplates() As ResourceDictionary
        Get
            Static _DataTemplates As ResourceDictionary = Nothing
            Dim _Resource As String = DataTemplatesResource
            ' An empty resource string gives Nothing and is read again on every call. A loaded
            ' dictionary is kept for the life of this instance.
            If _DataTemplates Is Nothing AndAlso _Resource <> "" Then
                ' XAML objects belong to the thread that creates them, so the dictionary is loaded
                ' on the core's Dispatcher. Invoke is synchronous, so the value is already set
                ' when it returns.
                clsJadroISKAM.GetJadro.Dispatcher.Invoke(
                        Sub()
                            Dim stringReader As New StringReader(_Resource)
                            Dim xmlReader As XmlReader = XmlReader.Create(stringReader)
                            _DataTemplates = CType(XamlReader.Load(xmlReader), ResourceDictionary)
                        End Sub)
            End If
            Return _DataTemplates
        End Get
    End Property

    ''' <summary>
    ''' Obsahuje data, obsahující XAML kódy pro definice zobrazení objektů 
    ''' modulu.
    ''' </summary>
    Protected MustOverride ReadOnly Property DataTemplatesResource() As String

    ''' <summary>
    ''' Obsahuje vlastnosti daného modulu dll
    ''' </summary>
    Public Class clsVlastnostiModulu
        ''' <summary>
        ''' Pokud je nastaveno na true, modul bude zaveden při startu iSKAM
        ''' </summary>
        Public Property AlwaysLoad As Object = False
    End Class
End Class
