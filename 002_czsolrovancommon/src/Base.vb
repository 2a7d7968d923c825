' Keeps a registry of screen addresses, each identified by a module name, a dialog name and named
' string parameters, and describes those addresses in a submenu. AddURL creates each address and
' records it in a shared list. Callers then chain AddValue and AddToolTip to fill it in. A compact
' XML form built by XML and reversed by DeserializeXML is the address's identity: ToString,
' Equals, the operators and Copy all go through it. Display data (description, icon, tooltip,
' module, permission, redirect) starts unresolved and is requested from clsCommonSignaler on first
' read, mostly on a background thread. ZpracujURLInfo stores the answers and raises
' PropertyChanged. clsMenicko items add themselves to a clsPodmenu and compare importance within
' their group to size their icons.
Imports System.IO

''' <summary>
''' Objekt definující unikátní URL pro zobrazení dané položky ISKAMu
''' </summary>
''' <remarks>
''' URL jsou dynamické. Při vytváření se u nich definují volitelné parametry. Podmínkou je, aby tyto parametry pokryly celou množinu (vytvářený objekt na určité URL bude vždy jen jeden - nikdy nebude vytvořena další instance na stejnou URL)
''' </remarks>
<Serializable()> _
Public Class clsISKAMURL
    Inherits clsPropertyChangedBase


    ''' <summary>
    ''' Shared by every instance and filled only by AddURL. AddURL appends without looking for an
    ''' existing entry with the same names, so one address per name set depends on the callers.
    ''' </summary>
    Private Shared mSeznamURL As List(Of clsISKAMURL)

    ''' <summary>
    ''' Modul, kam objekt patří
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Xml.Serialization.XmlElement(elementname:="M")> _
    Public Property ModulName() As String
        Get
            Return mModulName
        End Get
        Set(ByVal value As String)
            mModulName = value
        End Set
    End Property
    Private mModulName As String
    ''' <summary>
    ''' Unikátní název URL. Slouží k zajištění unikátnosti
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Xml.Serialization.XmlElement(elementname:="D")> _
    Public Property DialogName() As String
        Get
            Return mDialogName
        End Get
        Set(ByVal value As String)
            mDialogName = value
        End Set
    End Property
    Private mDialogName As String
    ''' <summary>
    ''' Seznam parametrů na pojmenovaných klíčích
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Xml.Serialization.XmlElement(elementname:="V")> _
    Public Property Values() As SerializableDictionary(Of String, String)
        Get
            ' Created on first access, so AddValue and the indexer can use the dictionary without
            ' a separate initialisation step.
            If mValues Is Nothing Then mValues = New SerializableDictionary(Of String, String)()
            Return mValues
        End Get
        Set(ByVal value As SerializableDictionary(Of String, String))
            mValues = value
        End Set
    End Property
    Private mValues As SerializableDictionary(Of String, String)
    ''' <summary>
    ''' Nothing in these display fields means "not asked yet". ZjistiChybejiciVlastnosti replaces
    ''' Nothing with "" or DefaultIcon before it starts a lookup, so each lookup is requested once.
    ''' </summary>
    Private mPopis As String = Nothing
    Private mIconToolTip As String = Nothing
    Private mPodrobnyPopis As String = Nothing
    Private mIconGeometry As Windows.Media.Geometry = Nothing
    ''' <summary>
    ''' A negative value marks the module as unresolved; ModulISKAMu and ZjistiChybejiciVlastnosti
    ''' test for less than zero.
    ''' </summary>
    Private mModulISKAMu As clsPodmenu.StylyPodmenu = CType(-1, clsPodmenu.StylyPodmenu)
    ''' <summary>
    ''' Stays Nothing until the Opravneni getter fetches the permission synchronously.
    ''' </summary>
    Private mOpravneni As Boolean? = Nothing
    Private mRedirectURL As clsISKAMURL = Nothing
    ''' <summary>
    ''' Parsed once and shared. IconGeometry returns it while the real icon is unknown, and
    ''' ZjistiChybejiciVlastnosti stores it as the placeholder icon.
    ''' </summary>
    Private Shared ReadOnly DefaultIcon As Windows.Media.Geometry = Windows.Media.Geometry.Parse("F1 M 69.2581,66.2771L 54.7266,91.4465C 53.8108,93.033 51.5647,94.3303 49.7345,94.3303L 20.667,94.3303C 18.8365,94.3303 16.5906,93.033 15.6748,91.4465L 1.14331,66.2771C 0.22876,64.6909 0.22876,62.0974 1.14331,60.5125L 15.6748,35.3403C 16.5906,33.7554 18.8365,32.458 20.667,32.458L 49.7345,32.458C 51.5647,32.458 53.8108,33.7554 54.7266,35.3403L 69.2581,60.5125C 70.1738,62.0974 70.1738,64.6909 69.2581,66.2771 Z M 126.264,98.8423L 111.733,124.012C 110.817,125.598 108.571,126.896 106.741,126.896L 77.6733,126.896C 75.8429,126.896 73.5969,125.598 72.6812,124.012L 58.1497,98.8423C 57.2351,97.2561 57.2351,94.6626 58.1497,93.0776L 72.6812,67.9055C 73.5969,66.3206 75.8429,65.0232 77.6733,65.0232L 106.741,65.0232C 108.571,65.0232 110.817,66.3206 111.733,67.9055L 126.264,93.0776C 127.18,94.6626 127.18,97.2561 126.264,98.8423 Z M 126.258,34.0925L 111.726,59.262C 110.811,60.8484 108.564,62.1458 106.734,62.1458L 77.6666,62.1458C 75.8362,62.1458 73.5903,60.8484 72.6744,59.262L 58.1431,34.0925C 57.2285,32.5063 57.2285,29.9128 58.1431,28.3279L 72.6744,3.15576C 73.5903,1.5708 75.8362,0.273438 77.6666,0.273438L 106.734,0.273438C 108.564,0.273438 110.811,1.5708 111.726,3.15576L 126.258,28.3279C 127.173,29.9128 127.173,32.5063 126.258,34.0925 Z M 182.601,66.3711L 168.069,91.5408C 167.153,93.127 164.907,94.4243 163.077,94.4243L 134.01,94.4243C 132.179,94.4243 129.933,93.127 129.017,91.5408L 114.486,66.3711C 113.571,64.7849 113.571,62.1914 114.486,60.6064L 129.017,35.4343C 129.933,33.8494 132.179,32.552 134.01,32.552L 163.077,32.552C 164.907,32.552 167.153,33.8494 168.069,35.4343L 182.601,60.6064C 183.516,62.1914 183.516,64.7849 182.601,66.3711 Z M 147.884,77.8416L 154.245,77.8416L 154.245,71.478L 158.337,71.478L 158.337,66.0251L 154.245,66.0251L 154.245,45.571L 148.729,45.571L 134.704,66.0457L 134.704,71.478L 147.884,71.478L 147.884,77.8416 Z M 147.884,66.0251L 140.675,66.0251L 147.884,55.5134L 147.884,66.0251 Z")

    Private Sub New()
        MyBase.New()

    End Sub
    ''' <summary>
    ''' Private, so outside code gets instances only through AddURL, which records them, or through
    ''' DeserializeXML and Copy, which do not.
    ''' </summary>
    Private Sub New(ByVal ModulName As String, ByVal DialogName As String)
        mModulName = ModulName
        mDialogName = DialogName
    End Sub


    ''' <summary>
    ''' Vytvoří objekt struktury URL a přidá ho do seznamu všech URL. Vytvářený objekt bude vždy jedinečný na dané URL ($<see cref="ModulName"/>
    ''' </summary>
    ''' <param name="ModulName"></param>
    ''' <param name="DialogName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function AddURL(ByVal ModulName As String, ByVal DialogName As String) As clsISKAMURL
        ' Both AddURL and DejVsechnyPouziteURL create the list on demand, so either may be called
        ' first.
        If mSeznamURL Is Nothing Then mSeznamURL = New List(Of clsISKAMURL)
        ' Every call builds a new instance and returns it for chaining, for example
        ' AddURL("jadro", "klient").AddValue("ID", someGuid).
        Dim URL As New clsISKAMURL(ModulName, DialogName)
        mSeznamURL.Add(URL)
        Return URL
    End Function

    ''' <summary>
    ''' Přidá dodatečný parametr URL
    ''' </summary>
    ''' <param name="Nazev"></param>
    ''' <param name="Hodnota"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddValue(ByVal Nazev As String, ByVal Hodnota As String) As clsISKAMURL
        ' Returns the same instance so several parameters can be added in one expression.
        Values.Add(Nazev, Hodnota)
        Return Me
    End Function

    Public Function AddValue(ByVal Nazev As String, ByVal Hodnota As Guid) As clsISKAMURL
        ' Stored in the default Guid text form, which GetValue2 turns back into a Guid with the
        ' Guid constructor.
        Values.Add(Nazev, Hodnota.ToString)
        Return Me
    End Function

    Public Function AddValue(ByVal Nazev As String, ByVal Hodnota As Date) As clsISKAMURL
        ' Uses the full pattern that GetValueDate tries first, so dates round-trip through the
        ' string dictionary.
        Values.Add(Nazev, Hodnota.ToString("yyyyMMdd HH:mm:ss"))
        Return Me
    End Function

    ''' <summary>
    ''' Sets the tooltip directly, so later IconToolTip reads find a value and start no lookup.
    ''' </summary>
    Public Function AddToolTip(ByVal ToolTip As String) As clsISKAMURL
        mIconToolTip = ToolTip
        Return Me
    End Function

    Public Function Copy() As clsISKAMURL
        ' Deep copy through the compact XML. Only public read/write members are serialised, so the
        ' copy keeps ModulName, DialogName and Values. Its display data and VyznamOffset start
        ' unresolved, and the copy is not added to the shared list.
        Return DeserializeXML(XML(Me))
    End Function

    '''<summary>
    ''' Vrací hodnotu parametru
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Xml.Serialization.XmlIgnore()> _
    Default Public ReadOnly Property GetValue(ByVal ElementName As String) As String
        Get
            ' A missing key gives Nothing rather than an exception.
            If Values.ContainsKey(ElementName) Then
                Return Values(ElementName)
            Else
                Return Nothing
            End If
        End Get
    End Property


    ''' <summary>
    ''' A missing or empty value gives the default of T. Date goes through GetValueDate to accept
    ''' both stored formats. Guid uses its constructor because Convert.ChangeType cannot produce a
    ''' Guid. Every other type uses Convert.ChangeType, so "42" read as Integer gives 42.
    ''' </summary>
    Public Function GetValue2(Of T)(ByVal ElementName As String) As T
        Dim Hodnota As String = GetValue(ElementName)
        If String.IsNullOrEmpty(Hodnota) Then Return Nothing
        Dim TypT As Type = GetType(T)
        If TypT Is GetType(Date) Then
            Return CType(CObj(GetValueDate(ElementName)), T)
        ElseIf TypT Is GetType(Guid) Then
            Return CType(CObj(New Guid(Hodnota)), T)
        Else
            Return CType(Convert.ChangeType(Hodnota, TypT), T)
        End If
    End Function

    Public ReadOnly Property GetValueDate(ByVal ElementName As String) As Date
        Get
            If Values.ContainsKey(ElementName) Then
                Try
                    ' Tries the date-and-time pattern first and falls back to date only, so both
                    ' "yyyyMMdd HH:mm:ss" and "yyyyMMdd" are accepted. If both fail, the second
                    ' exception propagates. A missing key gives the default Date value.
                    Return Date.ParseExact(Values(ElementName), "yyyyMMdd HH:mm:ss", Nothing)
                Catch ex As Exception
                    Return Date.ParseExact(Values(ElementName), "yyyyMMdd", Nothing)
                End Try
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Vrací seznam všech aktuálních URL (včechny platné objekty)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property DejVsechnyPouziteURL() As ObjectModel.ReadOnlyCollection(Of clsISKAMURL)
        Get
            ' An instance property that exposes the shared list, so any instance returns the same
            ' collection. The read-only wrapper also shows addresses added later.
            If mSeznamURL Is Nothing Then mSeznamURL = New List(Of clsISKAMURL)
            Return mSeznamURL.AsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Vrací seznam existujících URL daného modulu
    ''' </summary>
    ''' <param name="ModulName"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property DejURLModulu(ByVal ModulName As String) As ObjectModel.ReadOnlyCollection(Of clsISKAMURL)
        Get
            ' ToList takes a snapshot, so addresses added after the call are not in the returned
            ' collection.
            Return DejVsechnyPouziteURL.Where(Function(x) x.ModulName = ModulName).ToList.AsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Serializovaný XML popis URL
    ''' </summary>
    ''' <param name="URL"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function XML(ByVal URL As clsISKAMURL) As String
        ' Serialises to a memory stream and reloads it into an XmlDocument, whose InnerXml gives
        ' the document as one string without indentation.
        Dim x As New Xml.Serialization.XmlSerializer(GetType(clsISKAMURL)) 'vytvoření serializátoru
        Dim m As New MemoryStream() 'vytvoření memory streamu (pro uložení serializovaného objektu)
        x.Serialize(m, URL) 'uložení serializovaného objektu
        If m Is Nothing OrElse m.Length = 0 Then Return "" 'stream je prázdný
        '''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''' konverze do výstupního typu ''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''
        'zapsání serializovaného objektu do dokumentu
        m.Flush()
        ' The stream must be rewound after Serialize, or Load would start reading at its end.
        m.Position = 0
        Dim xmlOut As New Xml.XmlDocument() 'nový dokument
        xmlOut.Load(m) 'načtení serializovaného streamu z memory streamu
        ' Drops the declaration and namespace attributes, in either attribute order, to leave a
        ' bare root element. It also shortens the dictionary wrappers: K/string becomes L,
        ' V/string becomes H and V/I becomes VI. The resulting string is the identity that
        ' ToString and Equals compare, and DeserializeXML must reverse exactly these replacements.
        Return xmlOut.InnerXml.Replace("<?xml version=" & Chr(34) & "1.0" & Chr(34) & "?><clsISKAMURL xmlns:xsi=" & Chr(34) & "http://www.w3.org/2001/XMLSchema-instance" & Chr(34) & " xmlns:xsd=" & Chr(34) & "http://www.w3.org/2001/XMLSchema" & Chr(34) & ">", "<clsISKAMURL>").Replace("<?xml version=" & Chr(34) & "1.0" & Chr(34) & "?><clsISKAMURL xmlns:xsd=" & Chr(34) & "http://www.w3.org/2001/XMLSchema" & Chr(34) & " xmlns:xsi=" & Chr(34) & "http://www.w3.org/2001/XMLSchema-instance" & Chr(34) & ">", "<clsISKAMURL>").Replace("<K><string>", "<L>").Replace("</string></K>", "</L>").Replace("<V><string>", "<H>").Replace("</string></V>", "</H>").Replace("<V><I>", "<VI>").Replace("</I></V>", "</VI>")
    End Function


    Public Shared Function DeserializeXML(ByVal XML As String) As clsISKAMURL
        ' Inside this function, XML names the string parameter, not the shared XML function. The
        ' replacements undo those made by XML, restoring the declaration, namespaces and full
        ' dictionary tags before the standard serializer reads the UTF-8 bytes.
        XML = XML.Replace("<clsISKAMURL>", "<?xml version=" & Chr(34) & "1.0" & Chr(34) & "?><clsISKAMURL xmlns:xsi=" & Chr(34) & "http://www.w3.org/2001/XMLSchema-instance" & Chr(34) & " xmlns:xsd=" & Chr(34) & "http://www.w3.org/2001/XMLSchema" & Chr(34) & ">").Replace("<L>", "<K><string>").Replace("</L>", "</string></K>").Replace("<H>", "<V><string>").Replace("</H>", "</string></V>").Replace("<VI>", "<V><I>").Replace("</VI>", "</I></V>")
        Dim x As New Xml.Serialization.XmlSerializer(GetType(clsISKAMURL))
        Dim m As New IO.MemoryStream(System.Text.Encoding.GetEncoding("utf-8").GetBytes(XML))
        Return x.Deserialize(m)
    End Function

    Public Overrides Function ToString() As String
        ' The text form is the compact XML, so it doubles as a key that identifies the address.
        Return XML(Me)
    End Function


    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then Return False
        If Not obj.GetType.Equals(Me.GetType) Then Return False
        ' Two addresses are equal when their compact XML matches, meaning the same module, dialog
        ' and serialised values. Description, icon and permission play no part in equality.
        Return obj.ToString = ToString()
    End Function

    Public Shared Operator =(ByVal operand1 As clsISKAMURL, ByVal operand2 As clsISKAMURL) As Boolean
        ' A Nothing left operand makes = return False even when the right operand is also Nothing.
        If Not operand1 Is Nothing Then Return operand1.Equals(operand2)
        Return False
    End Operator

    Public Shared Operator <>(ByVal operand1 As clsISKAMURL, ByVal operand2 As clsISKAMURL) As Boolean
        ' Mirrors =, so a Nothing left operand gives True.
        If Not operand1 Is Nothing Then Return Not operand1.Equals(operand2)
        Return True
    End Operator


    ''' <summary>
    ''' Added unchanged to the priority computed by VyznamProBlesk; it defaults to 0.
    ''' </summary>
    Friend Property VyznamOffset() As Integer


    ''' <summary>
    ''' Seznam a priority otevírání menu při spuštění ISKAMu. Řídící parametr je $<see cref="VyznamOffset"/>
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property VyznamProBlesk() As Integer
        Get
            ' Starts at 50 and overrides by lower-cased module and dialog name, then adds the
            ' offset. For example, jadro/klient with offset 5 gives 85, and an unknown module with
            ' offset 0 stays 50. Both names must be non-Nothing, because ToLower is called on
            ' them.
            Dim Result As Integer = 50
            Select Case mModulName.ToLower
                Case "jadro"
                    Select Case mDialogName.ToLower
                        Case "klient", "kontoklienta" : Result = 80
                        Case "objednavka" : Result = 75
                        Case "terminal", "uzivatel", "provoz" : Result = 10
                    End Select
                Case "hotel"
                    Select Case mDialogName.ToLower
                        Case "objednavkahotel" : Result = 70
                        Case "skupina" : Result = 70
                        Case "ubytovani" : Result = 60
                        Case "typosoby", "kapacita", "typpokoje", "cenovaskupina" : Result = 10
                    End Select
            End Select
            Result += VyznamOffset
            Return Result
        End Get
    End Property


    ''' <summary>
    ''' Popis, který by se měl nastavovat, ale nemusí
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Popis() As String
        Get
            ' Nothing starts a full lookup that includes the description. Both Nothing and the ""
            ' placeholder fall back to the tooltip, so the text shown updates once ZpracujURLInfo
            ' supplies a description.
            If mPopis Is Nothing Then
                ZjistiChybejiciVlastnosti(False)
                Return IconToolTip
            End If
            If mPopis = "" Then Return IconToolTip
            Return mPopis
        End Get
    End Property

    ''' <summary>
    ''' Geometrická znázornění ikony
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IconGeometry() As Windows.Media.Geometry
        Get
            ' Returns the default icon while the lookup runs. The lookup stores the same icon as a
            ' placeholder, so later reads return it directly until a real icon arrives.
            If mIconGeometry Is Nothing Then
                ZjistiChybejiciVlastnosti(True)
                Return DefaultIcon
            Else
                Return mIconGeometry
            End If
        End Get
    End Property

    ''' <summary>
    ''' Popis, který by se měl nastavovat, ale nemusí
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IconToolTip() As String
        Get
            ' Shows an empty tooltip until the background answer arrives; the placeholder "" stops
            ' repeated lookups.
            If mIconToolTip Is Nothing Then
                ZjistiChybejiciVlastnosti(True)
                Return ""
            Else
                Return mIconToolTip
            End If
        End Get
    End Property

    ''' <summary>
    ''' Podrobný popis je volitelný, značí se TRUE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PodrobnyPopis() As String
        Get
            ' Both unresolved and empty detail text are reported as Nothing, so callers test only
            ' for Nothing.
            If mPodrobnyPopis Is Nothing Then
                ZjistiChybejiciVlastnosti(False)
                Return Nothing
            End If
            If mPodrobnyPopis = "" Then Return Nothing
            Return mPodrobnyPopis
        End Get
    End Property


    ''' <summary>
    ''' Applies only the parts whose Nastavit flag is set. Text, icon and module are stored only
    ''' when they change, the icon only when it is not Nothing, and the module only when it is not
    ''' negative. Permission is stored whenever its flag is set. RedirectURL is overwritten on every
    ''' call. Popis and ToolTipSPopisem are raised once at the end, because both depend on the
    ''' description and the tooltip. When called from ZjistiChybejiciVlastnosti, this runs on the
    ''' background thread.
    ''' </summary>
    Private Sub ZpracujURLInfo(ByVal e As clsCommonSignaler.URLInfoEventArgs)
        Dim ToolTipZmenen As Boolean = False
        Dim PopisZmenen As Boolean = False
        If e.NastavitPopis Then
            If mPopis <> e.Popis Then
                mPopis = e.Popis
                PopisZmenen = True
                ToolTipZmenen = True
            End If
        End If
        If e.NastavitPodrobnyPopis Then
            If mPodrobnyPopis <> e.PodrobnyPopis Then
                mPodrobnyPopis = e.PodrobnyPopis
                OnPropertyChanged("PodrobnyPopis")
            End If
        End If
        If e.NastavitToolTip Then
            If mIconToolTip <> e.ToolTip Then
                mIconToolTip = e.ToolTip
                OnPropertyChanged("IconToolTip")
                ' A new tooltip changes Popis only when the description is empty, because Popis
                ' then falls back to the tooltip.
                If mPopis = "" Then PopisZmenen = True
                ToolTipZmenen = True
            End If
        End If
        If e.NastavitIcon Then
            If e.Icon IsNot Nothing AndAlso Not (mIconGeometry IsNot Nothing AndAlso mIconGeometry.Equals(e.Icon)) Then
                mIconGeometry = e.Icon
                OnPropertyChanged("IconGeometry")
            End If
        End If
        If e.NastavitModulISKAMu Then
            If e.ModulISKAMu >= 0 Then
                mModulISKAMu = e.ModulISKAMu
                OnPropertyChanged("ModulISKAMu")
            End If
        End If
        If e.NastavitOpravneni Then
            mOpravneni = e.Opravneni
            OnPropertyChanged("Opravneni")
        End If
        mRedirectURL = e.RedirectURL
        If PopisZmenen Then OnPropertyChanged("Popis")
        If ToolTipZmenen Then OnPropertyChanged("ToolTipSPopisem")
    End Sub


    ''' <summary>
    ''' Rychle limits the request to cheap data and leaves out the description. A slow call with no
    ''' description first makes a quick pass, which sets the icon and tooltip placeholders, and then
    ''' asks only for what is still missing. The result is two background requests.
    ''' </summary>
    Private Sub ZjistiChybejiciVlastnosti(ByVal Rychle As Boolean)
        Try
            If Not Rychle And mPopis Is Nothing Then ZjistiChybejiciVlastnosti(True)
            Dim URLInfo As New clsCommonSignaler.URLInfoEventArgs(Me)
            ' The flags mark each part that is still unresolved. The description is requested only
            ' on a slow call, and the permission flag is always set.
            URLInfo.Nastavit(False, mIconGeometry Is Nothing, mIconToolTip Is Nothing, Not Rychle And mPopis Is Nothing, mModulISKAMu < 0, True, mPodrobnyPopis Is Nothing)
            ' Placeholders are set before the background thread starts, so getters read in the
            ' meantime see a value and do not start another lookup.
            If URLInfo.NastavitIcon Then mIconGeometry = DefaultIcon
            If URLInfo.NastavitToolTip Then mIconToolTip = ""
            If URLInfo.NastavitPopis Then mPopis = ""
            If URLInfo.NastavitPodrobnyPopis Then mPodrobnyPopis = ""
            ' The signaler fills URLInfo off the calling thread, and ZpracujURLInfo then applies
            ' it and raises the change notifications.
            clsLogError.RunAsLoggedBackgroundThread(Sub()
                                                        clsCommonSignaler.GetSignaler.OnDejURLInfo(Me, URLInfo)
                                                        ZpracujURLInfo(URLInfo)
                                                    End Sub)
        Catch ex As Exception
            ' Failures while preparing the request are logged, not thrown, so a getter still
            ' returns its fallback.
            clsLogError.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Popis, který by se měl nastavovat, ale nemusí
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ToolTipSPopisem() As String
        Get
            ' For example, tooltip "Klient" with description "Detail" gives "Klient | Detail". IIf
            ' evaluates both branches, so Popis is read, and may start a lookup, even when no
            ' suffix is added. A Nothing mPopis compares equal to "" here.
            Return IconToolTip & IIf(mPopis <> "", " | " & Popis, "")
        End Get
    End Property


    Public ReadOnly Property RedirectURL() As clsISKAMURL
        Get
            ' Set only by ZpracujURLInfo, so it is Nothing until a lookup has answered.
            Return mRedirectURL
        End Get
    End Property

    Public ReadOnly Property ZobrazCommand() As Windows.Input.ICommand
        Get
            ' A Static local in an instance property is kept per instance, so each address creates
            ' one command on first read, which passes this address to ZobrazOkno.
            Static Command As New clsGenericCommand(Sub() clsChildWindow.JadroISKAM.ZobrazOkno(Me))
            Return Command
        End Get
    End Property

    Public ReadOnly Property ModulISKAMu() As clsPodmenu.StylyPodmenu
        Get
            If mModulISKAMu < 0 Then
                ZjistiChybejiciVlastnosti(True)
                ' Reports Sprava while the module is unresolved; the background lookup may replace
                ' it later.
                Return clsPodmenu.StylyPodmenu.Sprava
            End If
            Return mModulISKAMu
        End Get
    End Property

    Public ReadOnly Property Opravneni() As Boolean
        Get
            If Not mOpravneni.HasValue Then
                ' Unlike the other lazy properties, this asks the signaler on the caller's thread
                ' and applies the answer before returning.
                Dim ZiskatInfo As New clsCommonSignaler.URLInfoEventArgs(Me, True)
                clsCommonSignaler.GetSignaler.OnDejURLInfo(Me, ZiskatInfo)
                ZpracujURLInfo(ZiskatInfo)
            End If
            Return mOpravneni
        End Get
    End Property

End Class


''' <summary>
''' Objekt, který vykresluje položku podmenu a odkazuje na konkrétní okno ISKAMu
''' </summary>
''' <remarks></remarks>
Public Class clsMenicko
    Inherits clsPropertyChangedBase


    ''' <summary>
    ''' U položek s nejvyšší důležitostí budou ikonky zvětšené
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MaximalniDulezitostSkupiny() As Integer
        Get
            ' Gives the highest importance among items of the same group in the owning submenu,
            ' this one included; it is 0 with no submenu or when no importance is positive. When
            ' this item raises the maximum, the others are notified so they re-read it. For
            ' example, with others at 0 and 2 and this item at 5, the result is 5 and both others
            ' are notified. With this item at 1, the result is 2 and nobody is notified.
            If mPodMenu Is Nothing Then Return 0
            Dim Result As Integer = 0
            Dim Zmenicka As clsMenicko() = mPodMenu.Menicka.Where(Function(x As clsMenicko) x.Skupina = Skupina And Not x Is Me).ToArray
            For Each Menicko As clsMenicko In Zmenicka
                If Result < Menicko.DulezitostMenicka Then Result = Menicko.DulezitostMenicka
            Next
            If Result < DulezitostMenicka Then
                Result = DulezitostMenicka
                For Each Menicko As clsMenicko In Zmenicka
                    Menicko.OnPropertyChanged("MaximalniDulezitostSkupiny")
                Next
            End If
            Return Result
        End Get
    End Property

    Private ReadOnly Property DulezitostMenicka() As Integer
        Get
            Return mDulezitostMenicka
        End Get
    End Property
    ''' <summary>
    ''' Fixed at construction; the three-argument constructor passes 0.
    ''' </summary>
    Private ReadOnly mDulezitostMenicka As Integer


    Public ReadOnly Property Skupina() As String
        Get
            Return mSkupina
        End Get
    End Property
    Private ReadOnly mSkupina As String

    Public ReadOnly Property StylPodmenu() As clsPodmenu.StylyPodmenu
        Get
            ' Taken from the owning submenu, so this needs a non-Nothing PodMenu.
            Return mPodMenu.StylPodmenu
        End Get
    End Property

    Public ReadOnly Property URL() As clsISKAMURL
        Get
            Return mURL
        End Get
    End Property
    Private ReadOnly mURL As clsISKAMURL
    Private ReadOnly mPodMenu As clsPodmenu


    Public Sub New(ByVal PodMenu As clsPodmenu, ByVal Skupina As String, ByVal URL As clsISKAMURL)
        Me.New(PodMenu, Skupina, URL, 0)
    End Sub

    ''' <summary>
    ''' The fields are set before the item adds itself to PodMenu.Menicka, so anything reading the
    ''' collection finds the new item complete. Constructing an item is enough to register it, and
    ''' PodMenu must not be Nothing.
    ''' </summary>
    Public Sub New(ByVal PodMenu As clsPodmenu, ByVal Skupina As String, ByVal URL As clsISKAMURL, ByVal Dulezitost As Integer)
        mSkupina = Skupina
        mPodMenu = PodMenu
        mURL = URL
        mDulezitostMenicka = Dulezitost
        PodMenu.Menicka.Add(Me)
    End Sub
End Class
