' Builds property metadata by reflection and reads property values by path. It lists the marked
' classes and collections in an assembly, and it builds a tree of property nodes (a root,
' expandable nodes and leaves) that is limited to the given namespaces. The filter in
' DejPropertyInfo is shared by the tree builder and by value lookup, so a property with a banned
' name, an enumerable type or the NenabizetDoMetadat attribute is hidden everywhere. Each node
' keeps a link to its predecessor, and paths are rebuilt by walking that chain up to the root.
Imports System.Reflection

''' <summary>
''' The NenabizetDoMetadat attribute keeps this class out of Tridy, even though its name starts with
''' "cls".
''' </summary>
<NenabizetDoMetadat()> Public Class clsVerejnePropertky
    ''' <summary>
    ''' Properties with these exact names (case-sensitive) are left out of every listing and cannot
    ''' be reached by VratHodnotu.
    ''' </summary>
    Private Shared ReadOnly mZakazanePropertky() As String = {"ID", "HasChanged", "IsNew", "LzeZrusit", _
                                          "MyID", "Item", _
                                          "URL", "Error", "HasErrors", "Item1", _
                                          "ToStringP", "ToStringPvP"}

    ''' <summary>
    ''' Reads one dot-separated segment per recursive call, so "Adresa.Mesto" reads Adresa and then
    ''' Mesto on the result. A null object at any level yields "" rather than Nothing. An unknown
    ''' segment makes GetProperty return Nothing, and the GetValue call then fails.
    ''' </summary>
    Public Shared Function DejHodnotuZCesty(ByVal Objekt As Object, ByVal Cesta As String) As Object
        If (Objekt Is Nothing) Then Return ""
        Dim d() As String = Cesta.Split("."c)
        If d.Length = 1 Then
            Return Objekt.GetType.GetProperty(d(0)).GetValue(Objekt, Nothing)
        Else
            Return DejHodnotuZCesty(Objekt.GetType.GetProperty(d(0)).GetValue(Objekt, Nothing), Cesta.Substring(Cesta.IndexOf(".") + 1))
        End If
    End Function

    ''' <summary>
    ''' Works like DejHodnotuZCesty but on types, so no instance is needed. It returns the declared
    ''' PropertyType of the last segment.
    ''' </summary>
    Public Shared Function DejTypHodnotyZCesty(ByVal TypObjektu As System.Type, ByVal Cesta As String) As Object
        If (TypObjektu Is Nothing) Then Return Nothing
        Dim d() As String = Cesta.Split("."c)
        If d.Length = 1 Then
            Return TypObjektu.GetProperty(d(0)).PropertyType
        Else
            Return DejTypHodnotyZCesty(TypObjektu.GetProperty(d(0)).PropertyType, Cesta.Substring(Cesta.IndexOf(".") + 1))
        End If
    End Function

    ''' <summary>
    ''' Selects types with a public constructor that takes exactly one DataTable, ordered by name.
    ''' </summary>
    Public Shared Function TableBasedCollections(ByVal Zdroj As Assembly) As Type()
        Return (From d As Type In Zdroj.GetTypes() Where Not d.GetConstructor(New System.Type() {GetType(System.Data.DataTable)}) Is Nothing Select d Order By d.Name).ToArray
    End Function
    Public Shared Function Tridy(ByVal Zdroj As Assembly) As Type()
        ' Only the attribute declared directly on the type counts, because GetCustomAttributes is
        ' called with False and the type is compared exactly.
        Return (From d As Type In Zdroj.GetTypes() Where d.Name.StartsWith("cls") AndAlso d.GetCustomAttributes(False).Where(Function(g) g.GetType = GetType(NenabizetDoMetadat)).Count() = 0 Select d Order By d.Name).ToArray
    End Function
    Public Shared Function Kolekce(ByVal Zdroj As Assembly) As Type()
        Return (From d As Type In Zdroj.GetTypes() Where d.Name.StartsWith("col") AndAlso d.GetCustomAttributes(False).Where(Function(g) g.GetType = GetType(NenabizetDoMetadat)).Count() = 0 Select d Order By d.Name).ToArray
    End Function
    ''' <summary>
    ''' Selects the collections named "col" plus an enum name, for enums in the same assembly. For
    ''' example, an enum Stav selects colStav. If two enums share that simple name, the count is 2
    ''' and the collection is dropped.
    ''' </summary>
    Public Shared Function SeznamIDkEnumu(ByVal Zdroj As Assembly) As Type()
        Dim s() As Type = (From d As Type In Zdroj.GetTypes() Where d.IsEnum).ToArray
        Return (From t As Type In Kolekce(Zdroj) Where s.Where(Function(f) t.Name = "col" & f.Name).Count = 1).ToArray
    End Function
    ''' <summary>
    ''' Concatenates the results per assembly in input order, without removing duplicates.
    ''' </summary>
    Public Shared Function SeznamIDkEnumu(ByVal Zdroje As Assembly()) As Type()
        Dim s As New List(Of Type)
        For Each d As Assembly In Zdroje
            s.AddRange(SeznamIDkEnumu(d))
        Next
        Return s.ToArray
    End Function
    Private Shared Function DejPropertyInfo(ByVal Typ As System.Type, ByVal JmennyProstor As String) As PropertyInfo()
        Return DejPropertyInfo(Typ, New String() {JmennyProstor})
    End Function
    ''' <summary>
    ''' An empty namespace list disables the namespace check in the main overload.
    ''' </summary>
    Private Shared Function DejPropertyInfo(ByVal Typ As System.Type) As PropertyInfo()
        Return DejPropertyInfo(Typ, New String() {})
    End Function
    Private Shared Function DejPropertyInfo(ByVal Typ As System.Type, ByVal JmenneProstory As String()) As PropertyInfo()
        ' A type outside the allowed namespaces gets no properties. This is what stops the tree
        ' from expanding into types such as System.DateTime.
        If JmenneProstory.Length > 0 AndAlso Not JmenneProstory.Contains(Typ.Namespace) Then Return New PropertyInfo() {}
        ' Enumerable property types are excluded, but String is kept even though it implements
        ' IEnumerable. The final Order By makes the parallel query return properties sorted by
        ' name.
        Return (From p As PropertyInfo In Typ.GetProperties(BindingFlags.GetProperty Or BindingFlags.Instance Or BindingFlags.Public).AsParallel()
                Where Not mZakazanePropertky.Contains(p.Name) AndAlso (Not p.PropertyType.GetInterfaces().Contains(GetType(System.Collections.IEnumerable)) OrElse (GetType(String) Is p.PropertyType)) AndAlso p.GetCustomAttributes(False).Where(Function(g) g.GetType = GetType(NenabizetDoMetadat)).Count() = 0
                Order By p.Name).ToArray
    End Function
    ''' <summary>
    ''' Concatenates the filtered properties of each type in input order.
    ''' </summary>
    Private Shared Function DejPropertyInfo(ByVal Typy As System.Type(), ByVal JmenneProstory As String()) As PropertyInfo()
        Dim s As New List(Of PropertyInfo)
        For Each d As Type In Typy
            s.AddRange(DejPropertyInfo(d, JmenneProstory))
        Next
        Return s.ToArray
    End Function
    ''' <summary>
    ''' Starts a tree from a new root for Typ. The returned list holds the root's direct children,
    ''' not the root itself.
    ''' </summary>
    Public Shared Function DejPropertky(ByVal Typ As System.Type, ByVal JmennyProstor As String) As List(Of ITypStrukturyPropertky)
        Return DejPropertky(New StrukturaPropertekKoren(Typ, New String() {JmennyProstor}), Typ, New String() {JmennyProstor})
    End Function
    Public Shared Function DejPropertky(ByVal Typ As System.Type, ByVal JmenneProstory As String()) As List(Of ITypStrukturyPropertky)
        Return DejPropertky(New StrukturaPropertekKoren(Typ, JmenneProstory), Typ, JmenneProstory)
    End Function

    Public Shared Function DejPropertky(ByVal Predchudce As ITypStrukturyPropertky, ByVal Typ As System.Type, ByVal JmennyProstor As String) As List(Of ITypStrukturyPropertky)
        Return DejPropertky(Predchudce, Typ, New String() {JmennyProstor})
    End Function
    ''' <summary>
    ''' Each filtered property of Typ becomes a child node whose predecessor is Predchudce.
    ''' </summary>
    Public Shared Function DejPropertky(ByVal Predchudce As ITypStrukturyPropertky, ByVal Typ As System.Type, ByVal JmenneProstory As String()) As List(Of ITypStrukturyPropertky)
        Dim d As New List(Of ITypStrukturyPropertky)
        For Each f As PropertyInfo In DejPropertyInfo(Typ, JmenneProstory)
            d.Add(DejPropertku(Predchudce, f, JmenneProstory))
        Next
        Return d
    End Function

    ''' <summary>
    ''' Decides between an expandable node and a leaf. If the property's type has any listable
    ''' properties within the allowed namespaces plus the parent's namespace, it becomes a node;
    ''' otherwise it becomes a leaf. For example, a property of a class from the same namespace
    ''' becomes a node, while a Date property becomes a leaf. Returns Nothing when Struktura is
    ''' Nothing.
    ''' </summary>
    Public Shared Function DejPropertku(ByVal Struktura As ITypStrukturyPropertky, ByVal MyPropertyInfo As System.Reflection.PropertyInfo, ByVal JmenneProstory As String()) As ITypStrukturyPropertky
        If Struktura Is Nothing Then Return Nothing
        ' Builds a copy when adding the namespace, so the caller's array is never modified.
        Dim jmenneProstory_ As String() = JmenneProstory
        If Not JmenneProstory.Contains(Struktura.JmennyProstor) Then
            Dim l As New List(Of String)
            l.AddRange(JmenneProstory)
            l.Add(Struktura.JmennyProstor)
            jmenneProstory_ = l.ToArray
        End If
        If (DejPropertyInfo(MyPropertyInfo.PropertyType, jmenneProstory_).Count > 0) Then
            Return New StrukturaPropertekItemUzel(Struktura, MyPropertyInfo)
        Else
            Return New StrukturaPropertekItemList(Struktura, MyPropertyInfo)
        End If
    End Function
    ''' <summary>
    ''' Takes a slash path in the format produced by Cesta, optionally wrapped in « ». For example,
    ''' "«Osoba/Adresa/Mesto»" on an Osoba instance reads Adresa and then Mesto. The first segment
    ''' must equal the object's runtime type name, otherwise an ArgumentException is thrown.
    ''' </summary>
    Public Shared Function VratHodnotu(ByVal Cesta As String, ByVal o As Object) As String
        If (o Is Nothing) Then Return ""
        Cesta = Cesta.Replace("«", "").Replace("»", "")
        Dim c() As String = Cesta.Split("/"c)
        If c.Length = 0 Then Return ""
        If Not (c(0) = o.GetType.Name) Then Throw New ArgumentException("Cesta se neshoduje s typem objektu.")
        ' A path with only the type name gives an empty array here, so dejHodnotu returns "".
        Dim d(c.Length - 2) As String
        Array.Copy(c, 1, d, 0, c.Length - 1)
        Return dejHodnotu(d, o)
    End Function
    ''' <summary>
    ''' Evaluates the path on the first object whose type name matches the first segment, and
    ''' returns "" when no object matches.
    ''' </summary>
    Public Shared Function VratHodnotu(ByVal Cesta As String, ByVal Objekty As Object()) As String
        Dim c() As String = Cesta.Replace("«", "").Replace("»", "").Split("/"c)
        If Not Objekty Is Nothing AndAlso c.Length > 0 Then
            Dim o As Object = Objekty.FirstOrDefault(Function(q) q.GetType.Name = c(0))
            If Not o Is Nothing Then Return VratHodnotu(Cesta, o)
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Only properties that pass DejPropertyInfo can be reached, with no namespace restriction. An
    ''' unknown segment throws, while a null value at any level yields "".
    ''' </summary>
    Private Shared Function dejHodnotu(ByVal Cesta As String(), ByVal o As Object) As String
        If (o Is Nothing) OrElse (Cesta.Length = 0) Then Return ""
        Dim p As PropertyInfo = DejPropertyInfo(o.GetType()).SingleOrDefault(Function(j) j.Name = Cesta(0))
        If p Is Nothing Then Throw New ArgumentException("Cesta nebyla nalezena: " & Cesta(0))
        If Cesta.Length > 1 Then
            Dim c(Cesta.Length - 2) As String
            Array.Copy(Cesta, 1, c, 0, Cesta.Length - 1)
            Return dejHodnotu(c, p.GetValue(o, Nothing))
        Else
            Dim o_ As Object = p.GetValue(o, Nothing)
            If o_ Is Nothing Then Return ""
            Dim t As Type = o_.GetType
            ' A Date at exactly midnight is printed without its time part. Any other time prints
            ' as day.month.year plus hours:minutes:seconds.
            If t Is GetType(Date) Then
                Dim d As Date = CDate(o_)
                If d.Hour = 0 AndAlso d.Minute = 0 AndAlso d.Second = 0 AndAlso d.Millisecond = 0 Then
                    Return d.ToString("dd.MM.yyyy")
                Else
                    Return d.ToString("dd.MM.yyyy HH:mm:ss")
                End If
            ElseIf t Is GetType(Decimal) Then
                Dim d As Decimal = CDec(p.GetValue(o, Nothing))
                ' Rounds to two decimals, so 3.456 gives "3.46". The decimal separator follows the
                ' current culture.
                Return d.ToString("0.00")
            Else
                Return p.GetValue(o, Nothing).ToString()
            End If
        End If
    End Function
End Class

''' <summary>
''' Root of the property tree. It has no predecessor and no PropertyInfo, and its name is the type
''' name, so every path starts with the type name as VratHodnotu expects.
''' </summary>
Public Class StrukturaPropertekKoren
    Implements ITypStrukturyPropertky

    Private ReadOnly mTyp As System.Type
    Private mJmenneProstory As String()

    Public Sub New(ByVal Typ As System.Type, ByVal JmenneProstory As String())
        mTyp = Typ
        mJmenneProstory = JmenneProstory
    End Sub

    Private ReadOnly Property Predchudce As ITypStrukturyPropertky Implements ITypStrukturyPropertky.Predchudce
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Cesta As String Implements ITypStrukturyPropertky.Cesta
        Get
            Return Nazev
        End Get
    End Property

    Public ReadOnly Property MyPropertyInfo As System.Reflection.PropertyInfo Implements ITypStrukturyPropertky.MyPropertyInfo
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Nazev As String Implements ITypStrukturyPropertky.Nazev
        Get
            Return mTyp.Name
        End Get
    End Property

    Public ReadOnly Property JmennyProstor As String Implements ITypStrukturyPropertky.JmennyProstor
        Get
            Return mTyp.Namespace
        End Get
    End Property

    Public ReadOnly Property JmenneProstory As String() Implements ITypStrukturyPropertky.JmenneProstory
        Get
            ' On the first read, stores a new array that includes the type's own namespace, so
            ' later reads return that same array.
            If Not mJmenneProstory.Contains(mTyp.Namespace) Then
                Dim l As New List(Of String)
                l.AddRange(mJmenneProstory)
                l.Add(mTyp.Namespace)
                mJmenneProstory = l.ToArray
            End If
            Return mJmenneProstory
        End Get
    End Property
End Class


''' <summary>
''' Leaf node for a single property. Its name comes from the PropertyInfo, and its paths and
''' namespaces come from the predecessor chain.
''' </summary>
Public Class StrukturaPropertekItemList
    Implements ITypStrukturyPropertky

    Private ReadOnly mMyPropertyInfo As System.Reflection.PropertyInfo
    Private ReadOnly mPredchudce As ITypStrukturyPropertky

    Private Sub New()
    End Sub
    Public Sub New(ByVal Predchudce As ITypStrukturyPropertky, ByVal MyPropertyInfo As System.Reflection.PropertyInfo)
        mPredchudce = Predchudce
        mMyPropertyInfo = MyPropertyInfo
    End Sub

    Protected ReadOnly Property Predchudce As ITypStrukturyPropertky Implements ITypStrukturyPropertky.Predchudce
        Get
            Return mPredchudce
        End Get
    End Property

    Public ReadOnly Property MyPropertyInfo As System.Reflection.PropertyInfo Implements ITypStrukturyPropertky.MyPropertyInfo
        Get
            Return mMyPropertyInfo
        End Get
    End Property
    Public ReadOnly Property Nazev As String Implements ITypStrukturyPropertky.Nazev
        Get
            Return MyPropertyInfo.Name
        End Get
    End Property

    ''' <summary>
    ''' Walks the chain up to the root. With a root Osoba, a node Adresa and a leaf Mesto, this
    ''' gives "Osoba/Adresa/Mesto".
    ''' </summary>
    Public ReadOnly Property Cesta As String Implements ITypStrukturyPropertky.Cesta
        Get
            Dim x As ITypStrukturyPropertky = mPredchudce
            Dim s As String = Nazev
            While Not x Is Nothing
                s = x.Nazev & "/" & s
                x = x.Predchudce
            End While
            Return s
        End Get
    End Property

    ''' <summary>
    ''' Stops before the root and joins with dots, so the same leaf gives "Adresa.Mesto", which is
    ''' the form DejHodnotuZCesty reads from an Osoba instance.
    ''' </summary>
    Public ReadOnly Property CestaObj As String
        Get
            Dim x As ITypStrukturyPropertky = mPredchudce
            Dim s As String = Nazev
            While Not x Is Nothing AndAlso Not x.Predchudce Is Nothing
                s = x.Nazev & "." & s
                x = x.Predchudce
            End While
            Return s
        End Get
    End Property

    ''' <summary>
    ''' Delegates up the chain until it reaches the root, which answers from its type.
    ''' </summary>
    Public ReadOnly Property JmennyProstor As String Implements ITypStrukturyPropertky.JmennyProstor
        Get
            Return Predchudce.JmennyProstor
        End Get
    End Property

    Public ReadOnly Property JmenneProstory As String() Implements ITypStrukturyPropertky.JmenneProstory
        Get
            Return Predchudce.JmenneProstory
        End Get
    End Property
End Class

''' <summary>
''' Expandable node for a property whose type has listable properties of its own.
''' </summary>
Public Class StrukturaPropertekItemUzel
    Inherits StrukturaPropertekItemList

    Private mMyPropertyInfo As System.Reflection.PropertyInfo

    Public Sub New(ByVal Predchudce As ITypStrukturyPropertky, ByVal MyPropertyInfo As System.Reflection.PropertyInfo)
        MyBase.New(Predchudce, MyPropertyInfo)
    End Sub
    ''' <summary>
    ''' Children are rebuilt by reflection on every read and never cached. Because of this, the tree
    ''' expands only on demand, even for types that refer to themselves.
    ''' </summary>
    Public ReadOnly Property Childs As List(Of ITypStrukturyPropertky)
        Get
            If (Not MyPropertyInfo Is Nothing) Then
                ' Passes itself as the predecessor so the children's paths extend this node's
                ' path, and uses the root's namespace list.
                Return clsVerejnePropertky.DejPropertky(Me, MyPropertyInfo.PropertyType, JmenneProstory)
            Else
                Return Nothing
            End If
        End Get
    End Property
End Class
