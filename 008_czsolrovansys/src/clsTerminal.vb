' Wraps one row of the Terminaly table from the "System" connection as a bindable object. Each
' property reads or writes a column through the base indexer. Most setters first ask
' MenimHodnotuPropertky whether to proceed, and string setters then cut the value to the lengths
' also published by DelkyRetezcu. GetLoadParams describes how rows are queried and then passes the
' result through UpravLoadParams. The PropertyChanged handler keeps UbytovaniProBlokyKolekce in
' step with the UbytovaniProBloky string. TranslateColumnNameToProperty tells the base which
' property names a changed column affects.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports cz.solrovan.common
Public Class clsTerminal
    Inherits cz.solrovan.common.DataRowBasedObject
    Implements IProvozTerminal


    ''' <summary>
    ''' Hook that GetLoadParams calls with its filled-in parameters, so this override can adjust
    ''' them before they are returned.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As common.DataRowBasedObject.LoadParams)
        ' This runs last in GetLoadParams, so its SmallStatic replaces the value set
        ' there. Moving that call or this line changes how the shared collection is loaded.
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
    End Sub


#Region " IProvozTerminal "

    ''' <summary>
    ''' Interface callers get the same text as Nazev, through a private member so it does not show
    ''' as a second public name.
    ''' </summary>
    Private ReadOnly Property Nazev_IProvozTerminal() As String Implements IProvozTerminal.Nazev
        Get
            Return Nazev
        End Get
    End Property

    Public ReadOnly Property TerminalAktivni() As clsTerminalAktivni
        Get
            If IsNothing(ID) Then Return Nothing
            ' Looks up the active-terminal record for this instance in colTerminalyAktivni, keyed
            ' by passing the whole object.
            Return colTerminalyAktivni.DejTerminalAktivni(Me)
        End Get
    End Property

#End Region

#Region "IDkKasy "
    Public ReadOnly Property UbytovaniProBlokyKolekce As ObservableCollection(Of clsProvoz)
        Get
            ' A Static local in an instance property lives once per object, so the collection is
            ' parsed from UbytovaniProBloky only on first access. After that the same instance is
            ' returned, and only the PropertyChanged handler updates it.
            Static _UbytovaniProBlokyKolekce As ObservableCollection(Of clsProvoz) = clsGlobalTools.NactiObjektyZRetezce(Of clsProvoz)(Me.UbytovaniProBloky)
            Return _UbytovaniProBlokyKolekce
        End Get
    End Property
#End Region


#Region "Zobrazeni"
    Public Overrides ReadOnly Property ToStringP() As String
        Get
            Return Nazev
        End Get
    End Property

    Public Overrides ReadOnly Property ToStringPvP() As String
        Get
            ' The display text is the string returned by GRS(72, ": ") followed directly by the
            ' name.
            Return GRS(72, ": ") & Nazev
        End Get
    End Property

#End Region

    Public ReadOnly Property PodprovozyATerminaly() As ObservableCollection(Of IProvozTerminal)

        Get
            ' Every get builds a new empty collection, so a terminal reports no children and
            ' anything added to the result is lost.
            Return New ObservableCollection(Of IProvozTerminal)
        End Get
    End Property

#Region " Nové návrhové vzory "

    Public ReadOnly Property ZobrazPokladnuCommand() As System.Windows.Input.ICommand
        Get
            ' A new command is built on every get, and the action ignores its parameter. It opens
            ' the "Jadro"/"Pokladna" window and passes this terminal's ID as the "Terminal" value.
            Dim ZobrazPokladnu As New Action(Of Object)(
                Sub()
                    Dim Jadro As clsJadroISKAM = clsJadroISKAM.GetJadro
                    Jadro.ZobrazOkno(clsISKAMURL.AddURL("Jadro", "Pokladna").AddValue("Terminal", Me.ID))
                End Sub)
            Return New common.clsGenericCommand(ZobrazPokladnu)
        End Get

    End Property

#End Region

#Region "VytvořNovýTerminál"
    ''' <summary>
    ''' Creates a terminal row for the computer this code runs on and stores it immediately. The
    ''' Nazev setter cuts the host name to 20 characters, so a 25-character host name is saved as
    ''' its first 20.
    ''' </summary>
    Public Shared Function VytvorNovyTerminal() As clsTerminal
        Dim ret As clsTerminal
        ret = TableBasedCollection(Of clsTerminal, Int16).GetNewItem()
        With clsComputer.ThisComputer
            ret.SID = .ComputerSID
            ret.Nazev = .HostName
        End With
        ' Saving here means the returned object already has its row persisted, so callers need not
        ' call SaveMe themselves.
        ret.SaveMe()

        Return ret
    End Function
#End Region

#Region "Handlers"
    ''' <summary>
    ''' Reconciles the cached collection with a new UbytovaniProBloky string in place, rather than
    ''' replacing it, so anything bound to that collection instance keeps seeing the changes.
    ''' </summary>
    Private Sub clsTerminal_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles MyBase.PropertyChanged
        Select Case e.PropertyName
            Case "UbytovaniProBloky"

                ' Abychom vychytali, když hodota UbytovaniProBloky je nastaveno v konstruktoru dříve než objekt
                ' požádá vyvolávajícího o collection pro tento sloupeček, tj. v objektu je nastavena hodnota 
                ' UbytovaniProBlokyKolekce, pak by se nenaplnila kolekce z UbytovaniProBloky a nikdy se už nesynchronizovala
                If Me.UbytovaniProBlokyKolekce Is Nothing Then Return
                ' Parses the current string into a fresh list to compare against. The existing
                ' collection is then edited only by the differences.
                Dim uProBloky As ObservableCollection(Of clsProvoz) = clsGlobalTools.NactiObjektyZRetezce(Of clsProvoz)(Me.UbytovaniProBloky)
                ' Adds items the string now lists but the collection lacks. Existing items keep
                ' their positions, and new ones go to the end.
                For Each Provoz As clsProvoz In uProBloky
                    If Not Me.UbytovaniProBlokyKolekce.Contains(Provoz) Then Me.UbytovaniProBlokyKolekce.Add(Provoz)
                Next

                ' Removals are collected first, because removing from the collection while a For
                ' Each walks it would throw an exception. For example, a collection {A, B} and a
                ' string listing {B, C} become {A, B, C} after the adds, ToRemove is {A}, and the
                ' result is {B, C}.
                Dim ToRemove As New List(Of clsProvoz)
                For Each Provoz As clsProvoz In Me.UbytovaniProBlokyKolekce
                    If Not uProBloky.Contains(Provoz) Then
                        ToRemove.Add(Provoz)
                    End If
                Next
                For Each Provoz As DataRowBasedObject In ToRemove
                    Me.UbytovaniProBlokyKolekce.Remove(Provoz)
                Next
        End Select
    End Sub
#End Region

#Region "LoadParams"
    ''' <summary>
    ''' Shared, so every terminal returns the same limits object through MaximalniDelka.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LoadParams As New DataRowBasedObject.LoadParams

        With LoadParams
            ' The WHERE 1=1 condition is always true, so further conditions can be appended as
            ' "AND ..." without checking whether a WHERE already exists.
            .LoadCommandForAllMembers = "SELECT * FROM Terminaly WHERE 1=1"
            ' TOP 0 returns no rows, only the table's column layout.
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Terminaly"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic

            .ConnectionName = "System"
            .TableName = "Terminaly"

            ' These flags declare which optional columns the Terminaly table has.
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True

            .CollectionName = "colTerminaly"
        End With

        UpravLoadParams(LoadParams)

        Return LoadParams
    End Function
#End Region

#Region "Konstruktory"

    ''' <summary>
    ''' The attribute makes the compiler warn at any direct New call, while the parameterless
    ''' constructor still exists for the collection to use.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Publishes the column limits that the string setters below enforce with Left. A limit changed
    ''' here without the matching setter, or the reverse, makes the two disagree.
    ''' </summary>
    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public Class DelkyRetezcu
        ''' <summary>
        ''' Friend keeps construction inside this assembly, where the single shared instance is
        ''' created.
        ''' </summary>
        Friend Sub New()
        End Sub
        Public ReadOnly Property Nazev() As Integer
            Get
                Return 20
            End Get
        End Property
        Public ReadOnly Property SID() As Integer
            Get
                Return 100
            End Get
        End Property
        Public ReadOnly Property DNSNazev() As Integer
            Get
                Return 1000
            End Get
        End Property
        Public ReadOnly Property IDkTypyTerminalu() As Integer
            Get
                ' One character, because IDkTypyTerminalu stores the enum value as a single Chr
                ' character.
                Return 1
            End Get
        End Property
        Public ReadOnly Property PortCteckyKaret() As Integer
            Get
                Return 20
            End Get
        End Property
        Public ReadOnly Property UvodniZnakCteckyKaret() As Integer
            Get
                Return 10
            End Get
        End Property
        Public ReadOnly Property UkoncovaciZnakCteckyKaret() As Integer
            Get
                Return 10
            End Get
        End Property
        Public ReadOnly Property PortEuroSupliku() As Integer
            Get
                Return 20
            End Get
        End Property
        Public ReadOnly Property PortDispleje() As Integer
            Get
                Return 20
            End Get
        End Property
        Public ReadOnly Property UbytovaniProBloky() As Integer
            Get
                Return 100
            End Get
        End Property
        Public ReadOnly Property FiskalniModul() As Integer
            Get
                Return 20
            End Get
        End Property
        Public ReadOnly Property PortCteckyCary() As Integer
            Get
                Return 20
            End Get
        End Property
        Public ReadOnly Property PortCteckyDokladu() As Integer
            Get
                Return 20
            End Get
        End Property
        Public ReadOnly Property KodDoCiselneRady() As Integer
            Get
                ' Matches the Left(value, 3) cut in the KodDoCiselneRady setter.
                Return 3
            End Get
        End Property
    End Class

#End Region

#Region "Properties"

#Region "Audit"
    Public Property Audit() As Boolean
        Get
            Return CBool(Me("Audit"))
        End Get
        Set(ByVal value As Boolean)
            ' When MenimHodnotuPropertky returns False, the column is left untouched. Every
            ' guarded setter below follows this pattern.
            If Not MenimHodnotuPropertky("Audit", value) Then Exit Property
            Me("Audit") = value
        End Set
    End Property
#End Region

#Region "CteckaCarKodu"
    Public Property CteckaCarKodu() As Boolean
        Get
            Return CBool(Me("CteckaCarKodu"))
        End Get
        Set(ByVal value As Boolean)
            If Not MenimHodnotuPropertky("CteckaCarKodu", value) Then Exit Property
            Me("CteckaCarKodu") = value
        End Set
    End Property
#End Region

#Region "DNSNazev"
    Public Property DNSNazev() As String
        Get
            Return CStr(Me("DNSNazev"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("DNSNazev", value) Then Exit Property
            ' Left returns the whole string when it is shorter than the limit. The IsNothing guard
            ' keeps Nothing as Nothing, because VB's Left would turn it into an empty string.
            If Not IsNothing(value) Then value = Left(value, 1000)
            Me("DNSNazev") = value
        End Set
    End Property
#End Region

#Region "FiskalniModul"
    Public Property FiskalniModul() As String
        Get
            Return CStr(Me("FiskalniModul"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("FiskalniModul", value) Then Exit Property
            If Not IsNothing(value) Then value = Left(value, 20)
            Me("FiskalniModul") = value
        End Set
    End Property
#End Region

#Region "HandleCteckyKaret"
    Public Property HandleCteckyKaret() As System.Nullable(Of Int32)
        Get
            ' A missing value comes back as Nothing instead of failing the nullable conversion
            ' below.
            Dim d As Object = Me("HandleCteckyKaret")
            If d Is Nothing Then
                Return Nothing
            End If
            Return CType(d, Int32?)
        End Get
        Set(ByVal value As System.Nullable(Of Int32))
            If Not MenimHodnotuPropertky("HandleCteckyKaret", value) Then Exit Property
            Me("HandleCteckyKaret") = value
        End Set
    End Property
#End Region

#Region "ID"
    ''' <summary>
    ''' Read-only, because the key is assigned when the row is created (see GetNewItem in
    ''' VytvorNovyTerminal).
    ''' </summary>
    Public ReadOnly Property ID() As Int16
        Get
            Return CShort(Me("ID"))
        End Get
    End Property
#End Region

#Region "IDkTypyTerminalu"

    Public ReadOnly Property kTypyTerminalu As Collections.ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of TypyTerminalu))
        Get
            Return colTypyTerminalu.DejKolekci
        End Get
    End Property
    Public ReadOnly Property TypyTerminaluPopis As String
        Get
            ' SingleOrDefault gives Nothing when no entry has this ID, which yields the empty
            ' string below. It throws if two entries share the same ID.
            Dim t As clsPopisEnumu(Of TypyTerminalu) = (From CiselnikKarty In Me.kTypyTerminalu Where CiselnikKarty.ID = Me.IDkTypyTerminalu Select CiselnikKarty).SingleOrDefault
            If Not t Is Nothing Then
                Return t.Popis
            End If
            Return ""
        End Get
    End Property
    Public Property IDkTypyTerminalu() As TypyTerminalu
        Get
            ' The column holds one character, and Asc returns its code as the enum value. For
            ' example, a stored "A" gives 65.
            Return Asc(Me("IDkTypyTerminalu"))
        End Get
        Set(ByVal Value As TypyTerminalu)
            ' Unlike the guarded setters, this one writes without asking MenimHodnotuPropertky.
            ' Chr(65) is stored as "A".
            Me("IDkTypyTerminalu") = Chr(Value)
        End Set
    End Property

#End Region

#Region "IDProvozovny"

    <PopisParametru(547)>
    Public Property Provoz() As clsProvoz
        Get
            ' A missing provoz ID maps to no provoz, so GetItem is never asked for an empty key.
            If Me("IDProvozy") Is Nothing Then
                Return Nothing
            End If
            Return TableBasedCollection(Of clsProvoz, Int16).GetItem(CShort(Me("IDProvozy")))
        End Get
        Set(ByVal value As clsProvoz)
            If value Is Nothing Then
                ' Clearing the provoz writes DBNull.Value to the column, which the getter then
                ' reports as Nothing. TranslateColumnNameToProperty reports changes to IDProvozy
                ' as Provoz.
                Me("IDProvozy") = DBNull.Value
            Else
                Me("IDProvozy") = value.ID
            End If
        End Set
    End Property

#End Region

#Region "IDUzivateleZrusil"

    <PopisParametru(1430)>
    Public Property UzivatelZrusil() As clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then
                Return Nothing
            End If
            ' Resolves the stored user ID through the shared clsUzivatel collection.
            Return TableBasedCollection(Of clsUzivatel, Int16).GetItem(CShort(Me("IDUzivateleZrusil")))
        End Get
        Set(ByVal value As clsUzivatel)
            If value Is Nothing Then
                ' A Nothing user is written as DBNull.Value, and no MenimHodnotuPropertky check is
                ' made.
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

#End Region

#Region "KodDoCiselneRady"
    Public Property KodDoCiselneRady() As String
        Get
            Return CStr(Me("KodDoCiselneRady"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("KodDoCiselneRady", value) Then Exit Property
            If Not IsNothing(value) Then value = Left(value, 3)
            Me("KodDoCiselneRady") = value
        End Set
    End Property
#End Region

#Region "LocalDB"
    Public Property LocalDB() As Boolean
        Get
            Return CBool(Me("LocalDB"))
        End Get
        Set(ByVal value As Boolean)
            If Not MenimHodnotuPropertky("LocalDB", value) Then Exit Property
            Me("LocalDB") = value
        End Set
    End Property
#End Region

#Region "Nazev"
    Public Property Nazev() As String
        Get
            Return CStr(Me("Nazev"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("Nazev", value) Then Exit Property
            If Not IsNothing(value) Then value = Left(value, 20)
            Me("Nazev") = value
        End Set
    End Property
#End Region

#Region "OdebiratObjednavky"
    Public Property OdebiratObjednavky() As System.Nullable(Of Boolean)
        Get
            ' Nullable, so a missing value stays distinct from False.
            Dim d As Object = Me("OdebiratObjednavky")
            If d Is Nothing Then
                Return Nothing
            End If
            Return CType(d, Boolean?)
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            If Not MenimHodnotuPropertky("OdebiratObjednavky", value) Then Exit Property
            Me("OdebiratObjednavky") = value
        End Set
    End Property
#End Region

#Region "PortCteckyCary"
    Public Property PortCteckyCary() As String
        Get
            Return CStr(Me("PortCteckyCary"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("PortCteckyCary", value) Then Exit Property
            If Not IsNothing(value) Then value = Left(value, 20)
            Me("PortCteckyCary") = value
        End Set
    End Property
#End Region

#Region "PortCteckyDokladu"
    Public Property PortCteckyDokladu() As String
        Get
            Return CStr(Me("PortCteckyDokladu"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("PortCteckyDokladu", value) Then Exit Property
            If Not IsNothing(value) Then value = Left(value, 20)
            Me("PortCteckyDokladu") = value
        End Set
    End Property
#End Region

#Region "PortCteckyKaret"
    Public Property PortCteckyKaret() As String
        Get
            Return CStr(Me("PortCteckyKaret"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("PortCteckyKaret", value) Then Exit Property
            If Not IsNothing(value) Then value = Left(value, 20)
            Me("PortCteckyKaret") = value
        End Set
    End Property
#End Region

#Region "PortDispleje"
    Public Property PortDispleje() As String
        Get
            Return CStr(Me("PortDispleje"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("PortDispleje", value) Then Exit Property
            If Not IsNothing(value) Then value = Left(value, 20)
            Me("PortDispleje") = value
        End Set
    End Property
#End Region

#Region "PortEuroSupliku"
    Public Property PortEuroSupliku() As String
        Get
            Return CStr(Me("PortEuroSupliku"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("PortEuroSupliku", value) Then Exit Property
            If Not IsNothing(value) Then value = Left(value, 20)
            Me("PortEuroSupliku") = value
        End Set
    End Property
#End Region

#Region "PouzeUctenkovaTiskarna"
    Public Property PouzeUctenkovaTiskarna() As Boolean
        Get
            Return CBool(Me("PouzeUctenkovaTiskarna"))
        End Get
        Set(ByVal value As Boolean)
            If Not MenimHodnotuPropertky("PouzeUctenkovaTiskarna", value) Then Exit Property
            Me("PouzeUctenkovaTiskarna") = value
        End Set
    End Property
#End Region

#Region "PovolitSmenarnu"
    Public Property PovolitSmenarnu() As Boolean
        Get
            Return CBool(Me("PovolitSmenarnu"))
        End Get
        Set(ByVal value As Boolean)
            If Not MenimHodnotuPropertky("PovolitSmenarnu", value) Then Exit Property
            Me("PovolitSmenarnu") = value
        End Set
    End Property
#End Region

#Region "PripojenPlatebniTerminal"
    Public Property PripojenPlatebniTerminal() As Boolean
        Get
            Return CBool(Me("PripojenPlatebniTerminal"))
        End Get
        Set(ByVal value As Boolean)
            If Not MenimHodnotuPropertky("PripojenPlatebniTerminal", value) Then Exit Property
            Me("PripojenPlatebniTerminal") = value
        End Set
    End Property
#End Region

#Region "RefreshLocalDB"
    Public Property RefreshLocalDB() As Boolean
        Get
            Return CBool(Me("RefreshLocalDB"))
        End Get
        Set(ByVal value As Boolean)
            If Not MenimHodnotuPropertky("RefreshLocalDB", value) Then Exit Property
            Me("RefreshLocalDB") = value
        End Set
    End Property
#End Region

#Region "SID"
    Public Property SID() As String
        Get
            Return CStr(Me("SID"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("SID", value) Then Exit Property
            If Not IsNothing(value) Then value = Left(value, 100)
            Me("SID") = value
        End Set
    End Property
#End Region

#Region "TouchScreen"
    Public Property TouchScreen() As Boolean
        Get
            Return CBool(Me("TouchScreen"))
        End Get
        Set(ByVal value As Boolean)
            If Not MenimHodnotuPropertky("TouchScreen", value) Then Exit Property
            Me("TouchScreen") = value
        End Set
    End Property
#End Region

#Region "UbytovaniProBloky"
    Public Property UbytovaniProBloky() As String
        Get
            ' A comma-free description of the format is not given here. The string is parsed by
            ' clsGlobalTools.NactiObjektyZRetezce into the clsProvoz items of
            ' UbytovaniProBlokyKolekce.
            Return CStr(Me("UbytovaniProBloky"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("UbytovaniProBloky", value) Then Exit Property
            ' Cut to 100 characters, the same limit DelkyRetezcu.UbytovaniProBloky reports. The
            ' PropertyChanged handler above resyncs the collection when a change named
            ' UbytovaniProBloky arrives.
            If Not IsNothing(value) Then value = Left(value, 100)
            Me("UbytovaniProBloky") = value
        End Set
    End Property
#End Region

#Region "UkoncovaciZnakCteckyKaret"
    Public Property UkoncovaciZnakCteckyKaret() As String
        Get
            Return CStr(Me("UkoncovaciZnakCteckyKaret"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("UkoncovaciZnakCteckyKaret", value) Then Exit Property
            ' The start and end characters of the card reader are both limited to 10 characters.
            If Not IsNothing(value) Then value = Left(value, 10)
            Me("UkoncovaciZnakCteckyKaret") = value
        End Set
    End Property
#End Region

#Region "UmoznitPlatbyStravenkami"
    Public Property UmoznitPlatbyStravenkami() As Boolean
        Get
            Return CBool(Me("UmoznitPlatbyStravenkami"))
        End Get
        Set(ByVal value As Boolean)
            If Not MenimHodnotuPropertky("UmoznitPlatbyStravenkami", value) Then Exit Property
            Me("UmoznitPlatbyStravenkami") = value
        End Set
    End Property
#End Region

#Region "UvodniZnakCteckyKaret"
    Public Property UvodniZnakCteckyKaret() As String
        Get
            Return CStr(Me("UvodniZnakCteckyKaret"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("UvodniZnakCteckyKaret", value) Then Exit Property
            If Not IsNothing(value) Then value = Left(value, 10)
            Me("UvodniZnakCteckyKaret") = value
        End Set
    End Property
#End Region

#Region "VydejStravyNaVratnici"
    Public Property VydejStravyNaVratnici() As Boolean
        Get
            Return CBool(Me("VydejStravyNaVratnici"))
        End Get
        Set(ByVal value As Boolean)
            If Not MenimHodnotuPropertky("VydejStravyNaVratnici", value) Then Exit Property
            Me("VydejStravyNaVratnici") = value
        End Set
    End Property
#End Region

#Region "ZakazatSyncNahoru"
    Public Property ZakazatSyncNahoru() As System.Nullable(Of Boolean)
        Get
            ' Nullable, so a missing value stays distinct from False.
            Dim d As Object = Me("ZakazatSyncNahoru")
            If d Is Nothing Then
                Return Nothing
            End If
            Return CType(d, Boolean?)
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            If Not MenimHodnotuPropertky("ZakazatSyncNahoru", value) Then Exit Property
            Me("ZakazatSyncNahoru") = value
        End Set
    End Property
#End Region

#Region "Zmeneno"
    Public ReadOnly Property Zmeneno() As Date
        Get
            ' Set through the change-tracking column declared by HasColumnZmeneno, so it has no
            ' setter here.
            Return CDate(Me("Zmeneno"))
        End Get
    End Property
#End Region
    <PopisParametru(102)>
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            ' CShort is applied to the stored value with no check for a missing value, unlike
            ' Provoz and UzivatelZrusil.
            Return TableBasedCollection(Of clsUzivatel, Int16).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

#Region "ZpozdeniPlanovace"
    Public Property ZpozdeniPlanovace() As Int32
        Get
            Return CInt(Me("ZpozdeniPlanovace"))
        End Get
        Set(ByVal value As Int32)
            If Not MenimHodnotuPropertky("ZpozdeniPlanovace", value) Then Exit Property
            ' Stored as a plain Int32, with no range limit applied here.
            Me("ZpozdeniPlanovace") = value
        End Set
    End Property
#End Region

#Region "Zruseno"
    Public Property Zruseno() As System.Nullable(Of Date)
        Get
            Dim d As Object = Me("Zruseno")
            ' A missing value means the terminal has no cancellation date.
            If d Is Nothing Then
                Return Nothing
            End If
            Return CType(d, Date?)
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            If Not MenimHodnotuPropertky("Zruseno", value) Then Exit Property
            Me("Zruseno") = value
        End Set
    End Property
#End Region

#End Region

#Region "ColumName To Property Name Mapping"
    ''' <summary>
    ''' Lets a change to one column notify every property built on it. For example, a change to
    ''' IDkTypyTerminalu yields both "IDkTypyTerminalu" and "TypyTerminaluPopis", because the
    ''' description is looked up from that ID.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        'Pokud sloupecek NEni sloupecek, tak vratim nazvy Property, ktere s timto sloupcem koresponduji. Vetsinou vratim totez.

        Select Case ColumnName
            Case "IDkTypyTerminalu"
                Return New String() {"IDkTypyTerminalu", "TypyTerminaluPopis"}
            Case "IDProvozy"
                Return New String() {"Provoz"}
            Case "IDUzivateleZrusil"
                Return New String() {"UzivatelZrusil"}
            Case Else
                ' Columns whose property has the same name map to themselves.
                Return New String() {ColumnName}
        End Select

    End Function
#End Region

End Class
