Imports System.Windows

''' <summary>
''' Per-type registry of display names, template, icon and navigation delegates, shared across the
''' application.
''' </summary>
Public Class clsTypeInfo
    ''' <summary>
    ''' Holds one entry per type. Entries are created on first request and never removed.
    ''' </summary>
    Private Shared ReadOnly mCol As New Generic.Dictionary(Of Type, clsTypeInfo)
    Public Property NazevObjektuProUrl As String
    Public Property NazevTabulky As String
    Public ReadOnly Property Typ As Type
        Get
            Return mTyp
        End Get
    End Property
    Public Property NazevObjektu As String
    Public Property NazevKolekce As String
    Public Property DataTemplate As DataTemplate
        Get
            Return CType(mDataTemplate, DataTemplate)
        End Get
        Set(value As DataTemplate)
            mDataTemplate = value
        End Set
    End Property
    Public Property Icon As Media.Geometry
        Get
            Return CType(mIcon, Media.Geometry)
        End Get
        Set(value As Media.Geometry)
            mIcon = value
        End Set
    End Property

    ''' <summary>
    ''' By default every URL may be shown.
    ''' </summary>
    Public Property OpravneniZobrazit As Func(Of clsISKAMURL, Boolean) = Function(x) True
    Public Property DejUserControl As Func(Of Object, Controls.UserControl) ' funkce pro získání UserControl k dané instanci dané položky
        Get
            Return CType(mDejUserControl, Func(Of Object, Controls.UserControl))
        End Get
        Set(value As Func(Of Object, Controls.UserControl))
            mDejUserControl = value
        End Set
    End Property
    Public Property DejURL As Func(Of Object, clsISKAMURL)
    ' funkce pro získání objektu pro daný ID (např. ID uživatele)
    Public Property DejItem As Func(Of String, Object)
    ' funkce pro získání objektu pro vytvoření nového objektu
    Public Property DejNewItem As Func(Of Object)
    Private ReadOnly mTyp As Type
    ' Pole s typy z WPF jsou Object, aby se třída dala načíst i tam, kde WPF není (testy pod Mono).
    Private mDataTemplate As Object
    Private mIcon As Object
    Private mDejUserControl As Object
    Private Sub New(Typ As Type)
        mTyp = Typ
        NazevObjektu = Typ.Name
        NazevKolekce = Typ.Name & "s"
        ' A leading "cls" is dropped, so clsUser gets NazevObjektu "clsUser", NazevKolekce
        ' "clsUsers" and NazevObjektuProUrl "User".
        NazevObjektuProUrl = IIf(NazevObjektu.StartsWith("cls"), NazevObjektu.Substring(3), NazevObjektu)
    End Sub
    ''' <summary>
    ''' Overwrites the constructor defaults for the two names; NazevObjektuProUrl is left unchanged.
    ''' </summary>
    Public Sub NastavNazvy(NazevObjektuRoos As Integer, NazevKolekceRoos As Integer)
        NazevObjektu = Roos.GRS(NazevObjektuRoos)
        NazevKolekce = Roos.GRS(NazevKolekceRoos)
    End Sub

    ''' <summary>
    ''' Always returns the same instance for a given type, creating it if needed.
    ''' </summary>
    Public Shared Function GetTypeInfo(Typ As Type) As clsTypeInfo
        SyncLock mCol
            If Not mCol.ContainsKey(Typ) Then
                mCol.Add(Typ, New clsTypeInfo(Typ))
            End If
            Return mCol(Typ)
        End SyncLock
    End Function
    ''' <summary>
    ''' Zaregistruje položky kolekcí, které assembly modulu sama deklaruje
    ''' (TableBasedCollection.RegistrujTypeInfo s DLL modulu pro adresy oken).
    ''' </summary>
    Public Shared Sub RegistrujKolekce(ByVal Modul As Reflection.Assembly, ByVal DLL As String)
        Dim Typy As Type()
        Try
            Typy = Modul.GetTypes
        Catch ex As Reflection.ReflectionTypeLoadException
            ' Typy, které nejdou načíst (bez WPF), kolekcemi nejsou.
            Typy = ex.Types.Where(Function(t) t IsNot Nothing).ToArray
        End Try
        ' Každý typ položky jednou, z kolekce své tabulky: pohledy (ViewBasedCollection) až za kolekcemi tabulek.
        Dim Zaregistrovane As New HashSet(Of Type)
        For Each Typ As Type In Typy.OrderBy(Function(t) t.BaseType IsNot Nothing AndAlso t.BaseType.IsGenericType AndAlso t.BaseType.GetGenericTypeDefinition Is GetType(ViewBasedCollection(Of ,)))
            Dim Kolekce As Type = Typ.BaseType
            Do While Kolekce IsNot Nothing AndAlso Not (Kolekce.IsGenericType AndAlso Kolekce.GetGenericTypeDefinition Is GetType(TableBasedCollection(Of ,)))
                Kolekce = Kolekce.BaseType
            Loop
            If Kolekce IsNot Nothing AndAlso Not Kolekce.ContainsGenericParameters AndAlso Kolekce.GetGenericArguments(0).Assembly Is Modul AndAlso Zaregistrovane.Add(Kolekce.GetGenericArguments(0)) Then
                Try
                    Kolekce.GetMethod("RegistrujTypeInfo").Invoke(Nothing, New Object() {DLL})
                Catch ex As Exception
                    ' Typ, který teď nejde zaregistrovat (např. jeho parametry načítání), nebrání ostatním.
                    clsLogError.LogError(ex)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only reports registration; unlike GetTypeInfo it never creates an entry.
    ''' </summary>
    Public Shared Function Contains(Typ As Type) As Boolean
        Return mCol.ContainsKey(Typ)
    End Function

    Public Shared ReadOnly Property GetAllInfos As IEnumerable
        Get
            SyncLock mCol
                ' Returns a copy taken under the lock, so callers may enumerate it while other
                ' threads register types.
                Return mCol.Values.ToList()
            End SyncLock
        End Get
    End Property
End Class
