' Wraps one stored report definition, a row of the Prehledy table in the System connection, on top
' of the DataRowBasedObject row wrapper. Plain columns are read and written through the row
' indexer. Most of the definition lives as XML in the Data column: DataXML parses it on each read,
' InfoFromXML and InfoToXML read or replace single child elements, and the parameter,
' row-aggregation, column-aggregation and data-field lists are rebuilt lazily from their sections
' and written back when their collections change. Rows with negative IDs can come from the
' embedded Prehledy resource, coordinated by SaveMe, ReloadMe and the unknown-row hook.
Imports cz.solrovan.common

Public Class clsPrehled
    Inherits cz.solrovan.common.DataRowBasedObject


#Region "Přepisy vlastností"

#Region "Připojení DB, názvy tabulek, sloupců, kolekcí, sloupcové protokolování"

    ''' <summary>
    ''' Builds the loading configuration the base class works from. WHERE 1=1 keeps the all-members
    ''' query valid if further AND conditions are appended to it, and TOP 0 returns only the column
    ''' schema for the initial load. The table is held as a small static shared collection named
    ''' colPrehledy, with the Zmenil and Zmeneno change-tracking columns declared present.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
        Dim LoadParams As New cz.solrovan.common.DataRowBasedObject.LoadParams

        LoadParams.LoadCommandForAllMembers = "SELECT * FROM Prehledy WHERE 1=1"
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Prehledy"
        LoadParams.PrimaryKeyNameForQuery = "ID"
        LoadParams.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic

        LoadParams.ConnectionName = "System"
        LoadParams.TableName = "Prehledy"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True
        LoadParams.CollectionName = "colPrehledy"

        ' Runs last so the overridden UpravLoadParams in this class can replace the defaults above
        ' and register the factory for unknown rows.
        UpravLoadParams(LoadParams)
        Return LoadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Column length limits for callers such as input fields. They match the truncation lengths in
    ''' the Nazev and Popis setters (100 and 500), so a change here needs the same change there.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property Nazev As Integer
            Get
                Return 100
            End Get

        End Property

        Public ReadOnly Property Popis As Integer
            Get
                Return 500
            End Get

        End Property

    End Class

    ''' <summary>
    ''' One shared instance, so every clsPrehled returns the same object from MaximalniDelka.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property


#End Region

#Region "properties"

    ''' <summary>
    ''' The full XML definition. Every XML-backed property further down parses this string and
    ''' writes the whole document back into it.
    ''' </summary>
    Public Property Data() As String
        Get
            Return Me("Data")
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("Data", value) Then Exit Property
            Me("Data") = value
        End Set
    End Property


    Public ReadOnly Property ID As Short
        Get
            Return Me("ID")
        End Get
    End Property

    ''' <summary>
    ''' Resolves the stored user ID through the shared clsUzivatel collection and returns Nothing
    ''' when the indexer yields Nothing. Assigning Nothing stores DBNull rather than an ID. This
    ''' setter does not go through MenimHodnotuPropertky.
    ''' </summary>
    <common.PopisParametru(517)> _
    Public Property UzivatelVytvoril As clsUzivatel
        Get
            If Me("IDUzivateleVytvoril") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(Me("IDUzivateleVytvoril"))
        End Get
        Set(ByVal value As clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleVytvoril") = System.DBNull.Value
            Else
                Me("IDUzivateleVytvoril") = value.ID
            End If
        End Set
    End Property


    Public Property Interni() As Boolean
        Get
            Return Me("Interni")
        End Get
        Set(ByVal value As Boolean)
            If Not MenimHodnotuPropertky("Interni", value) Then Exit Property
            Me("Interni") = value
        End Set
    End Property

    Public Property Nazev() As String
        Get
            Return Me("Nazev")
        End Get
        Set(ByVal value As String)


            ' The change check sees the value before it is truncated.
            If Not MenimHodnotuPropertky("Nazev", value) Then Exit Property


            ' Keeps the first 100 characters, so a 120-character name is stored as its first 100
            ' characters. A Nothing value passes through as it is.
            If Not value Is Nothing Then value = Left(value, 100)

            Me("Nazev") = value
        End Set
    End Property

    Public Property Popis() As String
        Get
            Return Me("Popis")
        End Get
        Set(ByVal value As String)


            If Not MenimHodnotuPropertky("Popis", value) Then Exit Property

            ' The same rule with a 500-character limit, matching DelkyRetezcu.Popis.
            If Not value Is Nothing Then value = Left(value, 500)
            Me("Popis") = value
        End Set
    End Property

    Public Property TiskNaSirku() As Boolean
        Get
            Return Me("TiskNaSirku")
        End Get
        Set(ByVal value As Boolean)
            If Not MenimHodnotuPropertky("TiskNaSirku", value) Then Exit Property
            Me("TiskNaSirku") = value
        End Set
    End Property

    Public Property VelikostPisma() As Short
        Get
            Return Me("VelikostPisma")
        End Get
        Set(ByVal value As Short)
            If Not MenimHodnotuPropertky("VelikostPisma", value) Then Exit Property
            Me("VelikostPisma") = value
        End Set
    End Property

    Public Property Vytvoreno() As Date
        Get
            Return Me("Vytvoreno")
        End Get
        Set(ByVal value As Date)
            If Not MenimHodnotuPropertky("Vytvoreno", value) Then Exit Property
            Me("Vytvoreno") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property

    ''' <summary>
    ''' Passes the stored Zmenil ID straight to the shared user collection, with no Nothing check of
    ''' its own.
    ''' </summary>
    <common.PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(Me("Zmenil"))
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Maps a changed column to the property names that must be refreshed. IDUzivateleVytvoril is
    ''' reported as UzivatelVytvoril. Any other column is returned as a one-element array holding
    ''' its own name, so a change to Nazev yields {"Nazev"}.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            ' COLUMNS THAT DOESN'T HAVE PROPERTY, BUT IT SHOULD CAUSE RELOADING OTHER PROPERTY
            Case "IDUzivateleVytvoril"
                Return New String() {"UzivatelVytvoril"}

                ' COLUMNS THAT EXACTLY MATCHES PROPERTY NAME
            Case Else
                Return New String() {ColumnName}

        End Select
    End Function


#End Region

#Region "Tvoje specifické přepisy"


    ''' <summary>
    ''' Registered as CreateRowForUnknownItemMethod and acts only on negative IDs. It reads the
    ''' embedded Prehledy resource into an empty copy of the shared table's schema and picks the row
    ''' with the requested ID. It adds that row to the passed table, then merges the table into the
    ''' shared one. Non-negative IDs are ignored. A negative ID that the resource lacks raises
    ''' ArgumentException.
    ''' </summary>
    Private Shared Sub VytvorZaznamPokudNeexistuje(ByVal DT As DataTable, ByVal ID As Integer)
        If ID < 0 Then
            ' Clone copies only the schema, so after ReadXml the table holds just the rows from
            ' the resource.
            Dim DTP As DataTable = colPrehledy.MySharedDataTable.Clone
            Dim SR = New IO.StringReader(My.Resources.Prehledy)
            ' ReadXml matches row elements by the table name, so the name must be PREHLED.
            ' DefinicePrehleduXML writes under the same name.
            DTP.TableName = "PREHLED"
            DTP.ReadXml(SR)
            ' For ID -3 the filter is "ID=-3"; the first match is used.
            Dim DR() = DTP.Select("ID=" & ID, "")
            If DR.Length > 0 Then
                DT.Rows.Add(DR(0).ItemArray)
                colPrehledy.MySharedDataTable.Merge(DT)

                '   Mě nezajímá vrácená hodnota, 
                '   ale přesto tu kontrola musí probíhat
                TableBasedCollection(Of clsPrehled, Int16).GetItem(CShort(ID))
            Else
                Throw New ArgumentException("Přehled s ID=" & ID & " není v resource souboru.")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Handles an existing item with a negative ID specially. If the database has no row with that
    ''' ID, the item is marked new so the base save inserts it instead of updating a row that does
    ''' not exist. For example, an item with ID -2 that came from the resource is inserted on its
    ''' first save. New items and non-negative IDs go straight to the base save.
    ''' </summary>
    Public Overrides Sub SaveMe()
        If (Me.IsNew OrElse Me.ID >= 0) = False Then
            Dim DT As DataTable = clsSQLDatabase.GetDatabase("System").SQL("SELECT ID FROM Prehledy WHERE ID=" & Me.ID)
            Me.SetIsNew(DT.Rows.Count = 0)
        End If
        MyBase.SaveMe()
    End Sub

    ''' <summary>
    ''' The copy is created by SystemDB.VytvorKopiiPrehledu. Its new ID is then resolved through the
    ''' shared collection, so the caller gets the collection's instance.
    ''' </summary>
    Public Function VytvorKopii() As clsPrehled
        Dim IDPrehledu As Int16 = SystemDB.VytvorKopiiPrehledu(Me.ID)
        Return TableBasedCollection(Of clsPrehled, Int16).GetItem(IDPrehledu)
    End Function


    ''' <summary>
    ''' Uses the same negative-ID rule as SaveMe. If the row is missing from the database, its
    ''' values are refreshed from the embedded resource instead of through the base reload. The
    ''' method then returns early and skips the list resets below. If the resource also lacks the
    ''' ID, nothing changes.
    ''' </summary>
    Public Overrides Sub ReloadMe()
        If (Me.IsNew OrElse Me.ID >= 0) = False Then
            '   Hledám, zda existuje nějaký přehled s tímto ID a nejen v načteném datatable:
            Dim DT As DataTable = clsSQLDatabase.GetDatabase("System").SQL("SELECT ID FROM Prehledy WHERE ID=" & Me.ID)
            If DT.Rows.Count = 0 Then

                DT = colPrehledy.MySharedDataTable.Clone
                Dim SR = New IO.StringReader(My.Resources.Prehledy)
                DT.TableName = "PREHLED"
                DT.ReadXml(SR)
                Dim DR() As DataRow = DT.Select("ID=" & Me.ID, "")
                If DR.Length > 0 Then
                    ' A second empty clone ensures that only the single matching row is merged,
                    ' not the whole resource.
                    DT = colPrehledy.MySharedDataTable.Clone
                    DT.Rows.Add(DR(0).ItemArray)
                    ' AcceptChanges marks the row as unchanged, so the merge does not carry it
                    ' into the shared table as a newly added row.
                    DT.AcceptChanges()
                    ' Merge matches rows by primary key. Without the key, the resource row would
                    ' be appended as a duplicate instead of overwriting the shared row with the
                    ' same ID.
                    DT.PrimaryKey = New DataColumn() {DT.Columns("ID")}
                    ClearChangesCollection()
                    colPrehledy.MySharedDataTable.Merge(DT)
                End If
                Exit Sub
            End If
        End If


        MyBase.ReloadMe()
        ' The fresh list starts empty, so the ParametryPrehledu getter fills it from the reloaded
        ' XML and attaches its handler on the next read.
        Me.mParametryPrehledu = New ObjectModel.ObservableCollection(Of ParametrPrehledu)
        ' The parameter, aggregation and data-field lists are dropped so the next read rebuilds
        ' them from the reloaded Data.
        RemoveHandler mRadkoveAgregace.CollectionChanged, AddressOf mRadkoveAgregace_CollectionChanged
        ' The CollectionChanged handler is detached around Clear. Otherwise the Reset event would
        ' run ZapisRadkoveAgregaceDoXML and overwrite the freshly reloaded RADKOVEAGREGACE section
        ' with an empty one. The column-aggregation and data-field lists below follow the same
        ' pattern.
        SyncLock mRadkoveAgregace
            mRadkoveAgregace.Clear()
        End SyncLock
        AddHandler mRadkoveAgregace.CollectionChanged, AddressOf mRadkoveAgregace_CollectionChanged
        RemoveHandler mSloupcoveAgregace.CollectionChanged, AddressOf mSloupcoveAgregace_CollectionChanged
        SyncLock mSloupcoveAgregace
            mSloupcoveAgregace.Clear()
        End SyncLock
        AddHandler mSloupcoveAgregace.CollectionChanged, AddressOf mSloupcoveAgregace_CollectionChanged
        RemoveHandler mDatovaPole.CollectionChanged, AddressOf mDatovaPole_CollectionChanged
        SyncLock mDatovaPole
            mDatovaPole.Clear()
        End SyncLock
        AddHandler mDatovaPole.CollectionChanged, AddressOf mDatovaPole_CollectionChanged
        ' These notifications make bindings read the getters again, and the getters refill the now
        ' empty lists from the reloaded Data.
        OnPropertyChanged("ParametryPrehledu")
        OnPropertyChanged("RadkoveAgregace")
        OnPropertyChanged("SloupcoveAgregace")
        OnPropertyChanged("DatovaPole")
    End Sub

    ''' <summary>
    ''' Vytvoří DT a z něj pak XML. Nemá uložné ID uživatele, ale nový ID neudává (přepisuje na -1)
    ''' </summary>
    Friend Function DefinicePrehleduXML() As String
        Dim DT = colPrehledy.MySharedDataTable.Clone
        ' Lifts the not-null constraints that Clone copied, so the row's values and the -1
        ' placeholders below are accepted into the copy.
        For Each DC As DataColumn In DT.Columns
            DC.AllowDBNull = True
        Next
        DT.Rows.Add(MyBase.mRow.ItemArray)
        DT.Rows(0).Item("IDUzivateleVytvoril") = -1
        DT.Rows(0).Item("Zmenil") = -1
        DT.TableName = "PREHLED"

        Dim SB As New Text.StringBuilder
        Dim SW As New IO.StringWriter(SB)
        ' IgnoreSchema writes only the row data, under the PREHLED element. This is the shape the
        ' resource ReadXml calls in this class expect.
        DT.WriteXml(SW, XmlWriteMode.IgnoreSchema, False)
        Return SB.ToString
    End Function
    Public Sub DefinitionToClipboardAsXML()
        ' The WPF and WinForms clipboard must be used from an STA thread, normally the UI thread.
        My.Computer.Clipboard.SetText(DefinicePrehleduXML)
    End Sub

    ''' <summary>
    ''' Seeds a new definition: collection type colKlienti, a sample query over up to 300 clients on
    ''' the System connection, a default grid, the logged-in user as creator, and Interni set to
    ''' False. Each setter here writes through InfoToXML into Data.
    ''' </summary>
    Protected Overrides Sub OnNewItem()
        DatovyTyp = GetType(colKlienti)
        SQLDotaz = "SELECT TOP 300 ID, Zmeneno FROM Klienti WHERE Prijmeni<>'' ORDER BY Prijmeni, Jmeno DESC"
        DataBase = "System"
        Dim SB As New Text.StringBuilder
        ' The grid binds to VysledekPrehledu. DejControlDleDefinice wraps this markup in a
        ' UserControl that declares the namespaces, and it names the grid PART_dgVysledek.
        SB.AppendLine("<DataGrid AutoGenerateColumns=""False"" ItemsSource=""{Binding Path=VysledekPrehledu}"" CanUserAddRows=""False"" IsReadOnly=""True"" >")
        SB.AppendLine("   <DataGrid.Columns>")
        SB.AppendLine("       <DataGridTextColumn Binding=""{Binding Path=Jmeno}"" Header=""Jméno"" />")
        SB.AppendLine("       <DataGridTextColumn Binding=""{Binding Path=Prijmeni}"" Header=""Příjmení"" />")
        SB.AppendLine("       <DataGridTextColumn Binding=""{Binding Path=IDIS}"" Header=""IDIS"" />")
        SB.AppendLine("   </DataGrid.Columns>")
        SB.AppendLine("</DataGrid>")
        DefiniceControlu = SB.ToString
        UzivatelVytvoril = clsJadroISKAM.GetJadro().PrihlasenyUzivatel
        Interni = False
    End Sub

    ''' <summary>
    ''' Not stored on the row. colPrehledy computes it per ID, and the collection can raise the
    ''' notification through OnPosledniPouzitiChanged.
    ''' </summary>
    Public ReadOnly Property PosledniPouziti As DateTime?
        Get
            Return colPrehledy.DejPosledniPouzitiPrehledu(Me.ID)
        End Get
    End Property

    Friend Sub OnPosledniPouzitiChanged()
        OnPropertyChanged("PosledniPouziti")
    End Sub

    ''' <summary>
    ''' Nazev must hold a non-whitespace character, otherwise the GRS(3749) text is returned. For
    ''' DefiniceControlu, any type other than AgregaceSQL must yield a control from its XAML,
    ''' otherwise the GRS(3751) text is returned. AgregaceSQL returns an empty string right away and
    ''' skips the base validation. Other properties, and checks that pass, fall through to the base.
    ''' </summary>
    Protected Overrides Function Validace(ByVal PropertyName As String) As String
        Select Case PropertyName
            Case "Nazev"
                If String.IsNullOrWhiteSpace(Me.Nazev) Then Return GRS(3749)
            Case "DefiniceControlu"
                If Me.TypPrehledu <> clsPrehled.TypyPrehledu.AgregaceSQL Then
                    Dim Ctrl = DejControlDleDefinice()
                    If Ctrl Is Nothing Then Return GRS(3751)
                Else
                    Return ""
                End If
        End Select
        Return MyBase.Validace(PropertyName)
    End Function

    ''' <summary>
    ''' Wraps the stored fragment in a UserControl root that declares the default WPF namespace, x,
    ''' and several CLR namespace prefixes, so the fragment can use those prefixes without declaring
    ''' them.
    ''' </summary>
    Private Function DejControlDleDefinice() As System.Windows.Controls.Control

        Dim SR As New IO.StringReader("<UserControl " & _
                                      "xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" " & _
                                      "xmlns:con=""clr-namespace:cz.solrovan.controls;assembly=GarmeNixControls"" " & _
                                      "xmlns:c=""clr-namespace:cz.solrovan.common;assembly=CommonObjects"" " & _
                                      "xmlns:sys=""clr-namespace:cz.solrovan.sys;assembly=SystemObjects"" " & _
                                      "xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"" " & _
                                      "xmlns:scm=""clr-namespace:System.ComponentModel;assembly=WindowsBase"" " & _
                                      "xmlns:dat=""clr-namespace:System.Windows.Data;assembly=PresentationFramework"" " & _
                                      "> " & Me.DefiniceControlu & "</UserControl>")
        Using SR
            Using XR As Xml.XmlReader = Xml.XmlReader.Create(SR)
                Try
                    ' The wrapper's Content must be a Control. A fragment whose root is a
                    ' TextBlock, which is not a Control, fails this cast, and the catch then leads
                    ' to Nothing.
                    Dim C = DirectCast(DirectCast(System.Windows.Markup.XamlReader.Load(XR), System.Windows.Controls.UserControl).Content, System.Windows.Controls.Control)
                    Dim DG = TryCast(C, System.Windows.Controls.DataGrid)
                    ' A DataGrid root gets the fixed name PART_dgVysledek. Other control types
                    ' keep whatever name they have.
                    If Not DG Is Nothing Then DG.Name = "PART_dgVysledek"
                    ' Daleko důležitější je ten přehled, ne to UserControl okolo něho.
                    DirectCast(C.Parent, System.Windows.Controls.UserControl).Content = Nothing
                    ' The control has already been removed from the wrapper's Content. WPF refuses
                    ' to place an element that still has a logical parent into another container.
                    Return C
                Catch ex As Exception

                End Try
            End Using
        End Using
        ' Any parse or cast failure ends here, and callers treat Nothing as an invalid definition,
        ' as Validace does.
        Return Nothing

    End Function

    ''' <summary>
    ''' Cache for the compiled control. Nothing in this class resets it, so it keeps the control
    ''' built from the definition that was current on its first successful read.
    ''' </summary>
    Private mControl As System.Windows.Controls.Control
    Private ReadOnly mControlSyncLock As New Object

    Public ReadOnly Property Control As System.Windows.Controls.Control
        Get
            ' Double-checked locking. The outer test avoids taking the lock once the control
            ' exists, and the inner test stops two threads from both compiling it. An invalid
            ' definition leaves the field Nothing, so each read tries again.
            If mControl Is Nothing Then
                SyncLock mControlSyncLock
                    If mControl Is Nothing Then
                        mControl = DejControlDleDefinice()
                    End If
                End SyncLock
            End If
            Return mControl
        End Get
    End Property

    Public ReadOnly Property EditCommand As System.Windows.Input.ICommand
        Get
            ' An unsaved item has no usable ID yet, so it gets no edit command.
            If Me.IsNew Then Return Nothing
            Return common.clsISKAMURL.AddURL("Prehledy", "EditorPrehledu").AddValue("ID", Me.ID).ZobrazCommand
        End Get
    End Property


    ''' <summary>
    ''' Each read creates a new command. Running it adds a parameter owned by this item through the
    ''' ParametryPrehledu property rather than the field, so the existing parameters are loaded from
    ''' XML first and are not lost. It then subscribes the parameter so a Typ change reaches
    ''' Parametr_Changed. The Add also raises CollectionChanged, which writes the XML. The explicit
    ''' write repeats this once the subscription is attached.
    ''' </summary>
    Public ReadOnly Property PridejParametr As System.Windows.Input.ICommand
        Get
            Return New common.clsGenericCommand(Sub()
                                                    Dim Parametr As New ParametrPrehledu(Me)
                                                    SyncLock mParametryPrehleduSyncLock
                                                        ParametryPrehledu.Add(Parametr)
                                                    End SyncLock
                                                    AddHandler DirectCast(Parametr, common.clsPropertyChangedBase).PropertyChanged, AddressOf Parametr_Changed
                                                    ZapisParametryPrehleduDoXML()
                                                End Sub)
        End Get
    End Property

    Public ReadOnly Property SmazParametr As System.Windows.Input.ICommand
        Get
            ' Unsubscribes first, so the removed parameter no longer triggers rewrites. Remove
            ' raises CollectionChanged on this thread while the lock is held. Monitor locks are
            ' re-entrant, so the handler's own SyncLock in ZapisParametryPrehleduDoXML does not
            ' block.
            Return New common.clsGenericCommand(Sub(parametr As ParametrPrehledu)
                                                    RemoveHandler DirectCast(parametr, common.clsPropertyChangedBase).PropertyChanged, AddressOf Parametr_Changed
                                                    SyncLock mParametryPrehleduSyncLock
                                                        mParametryPrehledu.Remove(parametr)
                                                    End SyncLock
                                                End Sub)
        End Get
    End Property

    ''' <summary>
    ''' Picks the icon for the collection type. If the type has a public static GetItemType member,
    ''' including an inherited one, the icon comes from clsTypeInfo for the type it returns. If that
    ''' yields nothing and the base type is generic with exactly two type arguments, the first
    ''' argument's type info supplies the icon. Any other case returns Nothing.
    ''' </summary>
    Public ReadOnly Property IkonaPrvku As System.Windows.Media.Geometry
        Get

            If Me.DatovyTyp Is Nothing Then Return Nothing

            Dim GetItemTypeMethods() = DatovyTyp.GetMember("GetItemType", Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or _
                                                  Reflection.BindingFlags.FlattenHierarchy Or Reflection.BindingFlags.GetProperty)
            If GetItemTypeMethods.Count > 0 Then
                ' GetItemType is read with GetProperty as a static member, so no target object or
                ' arguments are passed.
                Dim ObjectType As Type = DatovyTyp.InvokeMember("GetItemType", Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or _
                                                  Reflection.BindingFlags.FlattenHierarchy Or Reflection.BindingFlags.GetProperty, Nothing, Nothing, Nothing)
                Dim TypeInfo = clsTypeInfo.GetTypeInfo(ObjectType)
                If Not TypeInfo Is Nothing Then Return TypeInfo.Icon
            End If
            If Not DatovyTyp.BaseType Is Nothing AndAlso _
                 DatovyTyp.BaseType.IsGenericType AndAlso _
                  Not DatovyTyp.BaseType.GetGenericTypeDefinition Is Nothing Then
                If DatovyTyp.BaseType.GetGenericArguments.Count <> 2 Then Return Nothing
                Dim TypeInfo = clsTypeInfo.GetTypeInfo(DatovyTyp.BaseType.GetGenericArguments()(0))
                If TypeInfo Is Nothing Then Return Nothing Else Return TypeInfo.Icon
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Chooses the menu style. Without a collection type, the SQL-based report types map the
    ''' DataBase name (System, Hotel, Stravovani, Sklady) to a style. Unknown names and all other
    ''' types fall back to Sprava.
    ''' </summary>
    Public ReadOnly Property ModulISKAMu As common.clsPodmenu.StylyPodmenu
        Get
            If Me.DatovyTyp Is Nothing Then
                If Me.TypPrehledu = TypyPrehledu.SQLTabulka Or Me.TypPrehledu = TypyPrehledu.AgregaceSQL Then
                    Select Case Me.DataBase
                        Case "System"
                            Return common.clsPodmenu.StylyPodmenu.Sprava
                        Case "Hotel"
                            Return common.clsPodmenu.StylyPodmenu.Ubytovani
                        Case "Stravovani"
                            Return common.clsPodmenu.StylyPodmenu.Stravovani
                        Case "Sklady"
                            Return common.clsPodmenu.StylyPodmenu.Sklady
                    End Select
                End If
                Return common.clsPodmenu.StylyPodmenu.Sprava
            End If

            If DatovyTyp.Equals(GetType(colPrehledy)) Then Return common.clsPodmenu.StylyPodmenu.Sprava
            If DatovyTyp.Assembly.FullName.StartsWith("SystemObjects") Then Return common.clsPodmenu.StylyPodmenu.Sprava
            ' The trailing comma makes "Hotel" and "Stravovani" match only as the exact simple
            ' assembly name, for example "Hotel, Version=…". SystemObjects and SkladyObjects are
            ' matched as bare prefixes.
            If DatovyTyp.Assembly.FullName.StartsWith("Hotel,") Then Return common.clsPodmenu.StylyPodmenu.Ubytovani
            If DatovyTyp.Assembly.FullName.StartsWith("Stravovani,") Then Return common.clsPodmenu.StylyPodmenu.Stravovani
            If DatovyTyp.Assembly.FullName.StartsWith("SkladyObjects") Then Return common.clsPodmenu.StylyPodmenu.Sklady
            Return common.clsPodmenu.StylyPodmenu.Sprava
        End Get
    End Property

    ''' <summary>
    ''' Returns a new XmlDocument parsed from Data on each read, with an empty Data giving an empty
    ''' PREHLED root. Edits to the returned document persist only when it is assigned back or its
    ''' InnerXml is written into Data, as the helpers below do. Assigning Nothing clears Data.
    ''' </summary>
    Public Property DataXML As Xml.XmlDocument
        Get
            Dim Doc As New Xml.XmlDocument

            If Me.Data = "" Then Doc.LoadXml("<PREHLED />") Else Doc.LoadXml(Me.Data)
            Return Doc

        End Get
        Set(ByVal value As Xml.XmlDocument)
            If value Is Nothing Then Me.Data = "" Else Me.Data = value.InnerXml
        End Set
    End Property

    ''' <summary>
    ''' Label is evaluated relative to the root; every caller passes a plain element name. A missing
    ''' element reads as an empty string.
    ''' </summary>
    Private Function InfoFromXML(ByVal Label As String) As String
        Dim XN = DataXML.DocumentElement.SelectSingleNode(Label)
        If XN Is Nothing Then Return ""
        Return XN.InnerText
    End Function
    ''' <summary>
    ''' Creates the element when it is missing. If the text is unchanged it returns without touching
    ''' Data, so unchanged values cause no row change. Otherwise it replaces the text and serialises
    ''' the whole document back into Data.
    ''' </summary>
    Private Sub InfoToXML(ByVal Label As String, ByVal Value As String)
        Dim Doc = DataXML
        Dim XN = Doc.DocumentElement.SelectSingleNode(Label)
        If XN Is Nothing Then
            XN = Doc.DocumentElement.AppendChild(Doc.CreateElement(Label))
        Else
            If XN.InnerText = Value Then Exit Sub
        End If
        ' Clearing InnerText first removes the old content, so the appended text node becomes the
        ' only child.
        XN.InnerText = ""
        XN.AppendChild(Doc.CreateTextNode(Value))
        Me.Data = Doc.InnerXml
    End Sub

    ''' <summary>
    ''' Stored by member name in TYPPREHLEDU and read back with Enum.Parse. Renaming a member breaks
    ''' stored definitions; reordering members does not.
    ''' </summary>
    Public Enum TypyPrehledu
        KolekceObjektuSQL
        ' Podmínka (v Kód UserControl) dotaz, pokud tam je, udělá SQL select, je to rychlejší a pohodlnější.
        KolekceObjektuMetoda
        ' Pokud k nám přijde prvek, ve kterém v GetItemType je nějaký Table(Of ), vezme se tabulka 
        ' a ta se relaoujena SQL Dotazem v definici, ale dle implicitní vlastnosti, a existuje li DetailItem, i každý záznam v detailu.
        AgregaceSQL
        ' Využíváš agregace (SUM, COUNT...) a pracujeme čistě v GROUP BY.
        SQLTabulka
        ' Klasicky tabulka a SQL select.
    End Enum

    Public Property TypPrehledu As TypyPrehledu
        Get
            ' A missing element means KolekceObjektuSQL. An unknown stored name makes Enum.Parse
            ' throw.
            Dim txt = InfoFromXML("TYPPREHLEDU")
            If txt <> "" Then Return [Enum].Parse(GetType(TypyPrehledu), txt)
            Return TypyPrehledu.KolekceObjektuSQL
        End Get
        Set(ByVal value As TypyPrehledu)
            If value <> Me.TypPrehledu Then
                InfoToXML("TYPPREHLEDU", value.ToString)
                OnPropertyChanged("TypPrehledu")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored as the Boolean's text and converted back implicitly, so "False" reads as False and a
    ''' missing element reads as True. The setter raises its notification even when InfoToXML skips
    ''' an unchanged value.
    ''' </summary>
    Public Property AutomatickyNacitat As Boolean
        Get
            Dim txt = InfoFromXML("AUTOMATICKYNACITAT")
            If txt <> "" Then Return txt
            Return True
        End Get
        Set(ByVal value As Boolean)
            InfoToXML("AUTOMATICKYNACITAT", value)
            OnPropertyChanged("AutomatickyNacitat")
        End Set
    End Property

    ''' <summary>
    ''' Type.GetType returns Nothing for a name it cannot resolve. The setter raises no notification
    ''' itself; DatovyTyp is announced again from clsPrehled_PropertyChanged when Data changes.
    ''' </summary>
    Public Property DatovyTyp As Type
        Get
            Dim txt = InfoFromXML("DATOVYTYP")
            If txt <> "" Then Return Type.GetType(txt)
            Return Nothing
        End Get
        Set(ByVal value As Type)
            Dim txt As String = ""
            If Not value Is Nothing Then
                txt = value.AssemblyQualifiedName
                Dim pos = txt.IndexOf(",")
                txt = txt.Substring(0, txt.IndexOf(",", pos + 1))
            End If
            InfoToXML("DATOVYTYP", txt)
        End Set
    End Property

    ''' <summary>
    ''' The connection name. ModulISKAMu maps it to a menu style when no collection type is set.
    ''' </summary>
    Public Property DataBase As String
        Get
            Return InfoFromXML("DATABASE")
        End Get
        Set(ByVal value As String)
            InfoToXML("DATABASE", value)
        End Set
    End Property

    Public Property SQLDotaz As String
        Get
            Return InfoFromXML("SQLDOTAZ")
        End Get
        Set(ByVal value As String)
            InfoToXML("SQLDOTAZ", value)
        End Set
    End Property

    ''' <summary>
    ''' Stored under the HAVING element, whose name differs from the property name.
    ''' </summary>
    Public Property HavingFiltr As String
        Get
            Return InfoFromXML("HAVING")
        End Get
        Set(ByVal value As String)
            InfoToXML("HAVING", value)
        End Set
    End Property


    Public Property NazevMetody As String
        Get
            Return InfoFromXML("NAZEVMETODY")
        End Get
        Set(ByVal value As String)
            InfoToXML("NAZEVMETODY", value)
        End Set
    End Property

    ''' <summary>
    ''' The XAML fragment compiled by DejControlDleDefinice and checked in Validace. It is stored
    ''' under CONTROL.
    ''' </summary>
    Public Property DefiniceControlu As String
        Get
            Return InfoFromXML("CONTROL")
        End Get
        Set(ByVal value As String)
            InfoToXML("CONTROL", value)
            OnPropertyChanged("DefiniceControlu")
        End Set
    End Property


    ''' <summary>
    ''' A missing element reads as 0. The stored text is converted implicitly, so non-numeric text
    ''' throws on read.
    ''' </summary>
    Public Property IDPrehledyDetail As Integer
        Get
            Dim IDString As String = InfoFromXML("PREHLEDYDETAIL")
            If IDString = "" Then Return 0
            Return IDString
        End Get
        Set(ByVal value As Integer)
            InfoToXML("PREHLEDYDETAIL", value)
        End Set
    End Property

    Public Property PridanaURLs As String
        Get
            Return InfoFromXML("PRIDANAURLS")
        End Get
        Set(ByVal value As String)
            InfoToXML("PRIDANAURLS", value)
            OnPropertyChanged("PridanaURLs")
        End Set
    End Property
    ''' <summary>
    ''' The stored fragment can hold several sibling elements, so it is wrapped in a URLS root
    ''' before parsing. Each child is then deserialised separately. An empty value yields an empty
    ''' array, not Nothing.
    ''' </summary>
    Public ReadOnly Property URLs As common.clsISKAMURL()
        Get
            Dim Pridane As String = Me.PridanaURLs
            Dim Doc As Xml.XmlDocument
            Dim I As Integer
            Dim PoleURL() As common.clsISKAMURL
            Dim I0 As Integer

            If Pridane <> "" Then
                Doc = New Xml.XmlDocument
                Doc.LoadXml("<URLS />")
                Doc.DocumentElement.InnerXml = Pridane
                I = Doc.DocumentElement.ChildNodes.Count
                If I > 0 Then
                    ReDim PoleURL(I - 1)
                    For I0 = 0 To I - 1
                        PoleURL(I0) = common.clsISKAMURL.DeserializeXML(Doc.DocumentElement.ChildNodes(I0).OuterXml)
                    Next
                    Return PoleURL
                End If

            End If
            Return New common.clsISKAMURL() {}
        End Get
    End Property


#Region "Definice parametrů"

    ''' <summary>
    ''' Read-only text view: the outer XML of each child of PARAMETRY, one per line. A missing
    ''' section reads as an empty string.
    ''' </summary>
    Public ReadOnly Property DefiniceParametru As String
        Get
            Dim XN = DataXML.DocumentElement.SelectSingleNode("PARAMETRY")
            If XN Is Nothing Then Return ""
            Dim LOut As New List(Of String)
            For Each XNN As System.Xml.XmlNode In XN.ChildNodes
                LOut.Add(XNN.OuterXml)
            Next
            Return Join(LOut.ToArray, vbNewLine)
        End Get
    End Property

    ''' <summary>
    ''' An empty list means "not loaded yet". A definition with no parameters is therefore looked up
    ''' in the XML again on each read of ParametryPrehledu.
    ''' </summary>
    Private mParametryPrehledu As ObjectModel.ObservableCollection(Of ParametrPrehledu) = New ObjectModel.ObservableCollection(Of ParametrPrehledu)
    ''' <summary>
    ''' Friend, so other code in the assembly, such as the parameter objects, can lock on it as
    ''' well.
    ''' </summary>
    Friend ReadOnly mParametryPrehleduSyncLock As New Object

    ''' <summary>
    ''' Fills the list lazily from the PARAM elements under PARAMETRY. The CollectionChanged handler
    ''' is detached while filling, so each Add does not rewrite the XML it is being read from. Each
    ''' parameter is subscribed to Parametr_Changed.
    ''' </summary>
    Public Property ParametryPrehledu As ObjectModel.ObservableCollection(Of ParametrPrehledu)
        Get
            If mParametryPrehledu.Count = 0 Then

                RemoveHandler mParametryPrehledu.CollectionChanged, AddressOf mParametryPrehledu_CollectionChanged
                '   Toto zabrání situaci, kdy se kolekce naplňuje 2x, když 2 Vrstvy načítaly hodnotu co v kolekci 
                '   přesně jedním procesem, nemusela být aktuálně, ale mezi tím, kdy se podmínka vyhodnotila a
                '   začalo jí plnit, jiný proces ji načetl.
                SyncLock mParametryPrehleduSyncLock
                    If mParametryPrehledu.Count = 0 Then
                        Dim XN = DataXML.DocumentElement.SelectSingleNode("PARAMETRY")
                        If Not XN Is Nothing Then
                            For Each XmlParam As System.Xml.XmlNode In XN.SelectNodes("PARAM")
                                Dim param As New ParametrPrehledu(Me)
                                param.XML = XmlParam.OuterXml
                                Dim P As ParametrPrehledu = param
                                mParametryPrehledu.Add(P)
                                AddHandler DirectCast(P, cz.solrovan.common.clsPropertyChangedBase).PropertyChanged, AddressOf Parametr_Changed
                            Next
                        End If
                    End If
                End SyncLock

                AddHandler mParametryPrehledu.CollectionChanged, AddressOf mParametryPrehledu_CollectionChanged
            End If
            Return mParametryPrehledu
        End Get
        Set(ByVal value As ObjectModel.ObservableCollection(Of ParametrPrehledu))
            ' Replaces the list, re-attaches the handler to the new collection, and writes the new
            ' list into the XML straight away.
            RemoveHandler mParametryPrehledu.CollectionChanged, AddressOf mParametryPrehledu_CollectionChanged

            SyncLock mParametryPrehleduSyncLock
                mParametryPrehledu = value
            End SyncLock

            AddHandler mParametryPrehledu.CollectionChanged, AddressOf mParametryPrehledu_CollectionChanged
            ZapisParametryPrehleduDoXML()
        End Set
    End Property

    ''' <summary>
    ''' Only a Typ change matters here. The XML is written before the list is discarded, because
    ''' otherwise the change would be lost. The notification then makes the getter build new
    ''' ParametrPrehledu objects from that XML.
    ''' </summary>
    Private Sub Parametr_Changed(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "Typ"
                ZapisParametryPrehleduDoXML()
                ' Toto novým bindingem vyvolá provedení validace u všech parametrů...
                SyncLock mParametryPrehleduSyncLock
                    mParametryPrehledu = New ObjectModel.ObservableCollection(Of ParametrPrehledu)
                End SyncLock
                OnPropertyChanged("ParametryPrehledu")
        End Select

    End Sub

    ''' <summary>
    ''' Concatenates the XML of each parameter in list order under the lock and replaces the content
    ''' of PARAMETRY with it. For example, two parameters give a PARAMETRY element holding both
    ''' PARAM elements in that order. It then stores the document in Data and announces
    ''' DefiniceParametru.
    ''' </summary>
    Friend Sub ZapisParametryPrehleduDoXML()


        Dim XML As String = ""
        SyncLock mParametryPrehleduSyncLock
            For Each PP In mParametryPrehledu
                XML &= PP.XML
            Next
        End SyncLock

        Dim XD As Xml.XmlDocument = DataXML
        Dim XN = XD.DocumentElement.SelectSingleNode("PARAMETRY")

        If XN Is Nothing Then XN = XD.DocumentElement.AppendChild(XD.CreateElement("PARAMETRY"))
        XN.InnerXml = XML

        Me.Data = XD.InnerXml

        Me.OnPropertyChanged("DefiniceParametru")
    End Sub

    Private Sub mParametryPrehledu_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ZapisParametryPrehleduDoXML()
    End Sub
#End Region

#Region "Definice radkových agregací"
    ''' <summary>
    ''' The getter returns the outer XML of each child of RADKOVEAGREGACE, one per line. The setter
    ''' writes raw XML into that section, then empties the cached list with its handler detached, so
    ''' the Clear does not overwrite the section just written. The notification makes bindings
    ''' rebuild the list from the new XML.
    ''' </summary>
    Public Property DefiniceRadkovychAgregaci As String
        Get
            Dim XN = DataXML.DocumentElement.SelectSingleNode("RADKOVEAGREGACE")
            If XN Is Nothing Then Return ""
            Dim LOut As New List(Of String)
            For Each XNN As System.Xml.XmlNode In XN.ChildNodes
                LOut.Add(XNN.OuterXml)
            Next
            Return Join(LOut.ToArray, vbNewLine)
        End Get
        Set(ByVal value As String)
            Dim Doc As Xml.XmlDocument = DataXML
            Dim XN = Doc.DocumentElement.SelectSingleNode("RADKOVEAGREGACE")
            If XN Is Nothing Then XN = Doc.DocumentElement.AppendChild(Doc.CreateElement("RADKOVEAGREGACE"))
            XN.InnerXml = value
            Me.Data = Doc.InnerXml

            RemoveHandler mRadkoveAgregace.CollectionChanged, AddressOf mRadkoveAgregace_CollectionChanged
            SyncLock mRadkoveAgregace
                mRadkoveAgregace.Clear()
            End SyncLock
            AddHandler mRadkoveAgregace.CollectionChanged, AddressOf mRadkoveAgregace_CollectionChanged

            OnPropertyChanged("RadkoveAgregace")
        End Set
    End Property

    ''' <summary>
    ''' Cache of row aggregations, parsed from XML on demand. Locks in this class use the collection
    ''' object itself. An empty collection means it is not loaded yet.
    ''' </summary>
    Private WithEvents mRadkoveAgregace As New ObjectModel.ObservableCollection(Of AgregacniSloupec)
    Public Property RadkoveAgregace As ObjectModel.ObservableCollection(Of AgregacniSloupec)
        Get
            ' Fills the list from the AGREG elements with the handler detached, so the Adds do not
            ' rewrite the section while it is being read.
            If mRadkoveAgregace.Count = 0 Then

                RemoveHandler mRadkoveAgregace.CollectionChanged, AddressOf mRadkoveAgregace_CollectionChanged
                SyncLock mRadkoveAgregace
                    Dim XN = DataXML.DocumentElement.SelectSingleNode("RADKOVEAGREGACE")
                    If XN IsNot Nothing Then
                        For Each XmlAgreg As System.Xml.XmlNode In XN.SelectNodes("AGREG")
                            Dim Agreg As New AgregacniSloupec(Me)
                            Agreg.XML = XmlAgreg.OuterXml
                            mRadkoveAgregace.Add(Agreg)
                        Next
                    End If
                End SyncLock
                AddHandler mRadkoveAgregace.CollectionChanged, AddressOf mRadkoveAgregace_CollectionChanged
            End If
            Return mRadkoveAgregace
        End Get
        Set(ByVal value As ObjectModel.ObservableCollection(Of AgregacniSloupec))
            ' Swaps in the given collection and moves the handler to it. The XML is not written
            ' here; it is updated on the collection's next change.
            RemoveHandler mRadkoveAgregace.CollectionChanged, AddressOf mRadkoveAgregace_CollectionChanged
            mRadkoveAgregace = value
            AddHandler mRadkoveAgregace.CollectionChanged, AddressOf mRadkoveAgregace_CollectionChanged
        End Set
    End Property

    ''' <summary>
    ''' Concatenates each aggregation's XML in list order into RADKOVEAGREGACE, stores the document
    ''' in Data and announces RadkoveAgregace.
    ''' </summary>
    Friend Sub ZapisRadkoveAgregaceDoXML()
        Dim XML As String = ""
        SyncLock mRadkoveAgregace
            For Each AGG In mRadkoveAgregace
                XML &= AGG.XML
            Next
        End SyncLock
        Dim Doc = DataXML
        Dim XN = Doc.DocumentElement.SelectSingleNode("RADKOVEAGREGACE")
        If XN Is Nothing Then XN = Doc.DocumentElement.AppendChild(Doc.CreateElement("RADKOVEAGREGACE"))
        XN.InnerXml = XML
        Me.Data = Doc.InnerXml
        OnPropertyChanged("RadkoveAgregace")
    End Sub

    Private Sub mRadkoveAgregace_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ZapisRadkoveAgregaceDoXML()
    End Sub

#End Region


#Region "Definice sloupcových agregací"
    ''' <summary>
    ''' Uses the same scheme as the row aggregations, with the SLOUPCOVEAGREGACE section and the
    ''' mSloupcoveAgregace list.
    ''' </summary>
    Public Property DefiniceSloupcovychAgregaci As String
        Get
            Dim XN = DataXML.DocumentElement.SelectSingleNode("SLOUPCOVEAGREGACE")
            If XN Is Nothing Then Return ""
            Dim LOut As New List(Of String)
            For Each XNN As System.Xml.XmlNode In XN.ChildNodes
                LOut.Add(XNN.OuterXml)
            Next
            Return Join(LOut.ToArray, vbNewLine)
        End Get
        Set(ByVal value As String)
            Dim Doc As Xml.XmlDocument = DataXML
            Dim XN = Doc.DocumentElement.SelectSingleNode("SLOUPCOVEAGREGACE")
            If XN Is Nothing Then XN = Doc.DocumentElement.AppendChild(Doc.CreateElement("SLOUPCOVEAGREGACE"))
            XN.InnerXml = value
            Me.Data = Doc.InnerXml

            RemoveHandler mSloupcoveAgregace.CollectionChanged, AddressOf mSloupcoveAgregace_CollectionChanged
            SyncLock mSloupcoveAgregace
                mSloupcoveAgregace.Clear()
            End SyncLock

            AddHandler mSloupcoveAgregace.CollectionChanged, AddressOf mSloupcoveAgregace_CollectionChanged

            OnPropertyChanged("SloupcoveAgregace")
        End Set
    End Property

    Private WithEvents mSloupcoveAgregace As New ObjectModel.ObservableCollection(Of AgregacniSloupec)
    Public Property SloupcoveAgregace As ObjectModel.ObservableCollection(Of AgregacniSloupec)
        Get
            ' Lazy fill from the AGREG elements under SLOUPCOVEAGREGACE, with the handler detached
            ' so the Adds cause no writes.
            If mSloupcoveAgregace.Count = 0 Then
                RemoveHandler mSloupcoveAgregace.CollectionChanged, AddressOf mSloupcoveAgregace_CollectionChanged

                SyncLock mSloupcoveAgregace
                    Dim XN = DataXML.DocumentElement.SelectSingleNode("SLOUPCOVEAGREGACE")
                    If XN IsNot Nothing Then
                        For Each XmlAgreg As System.Xml.XmlNode In XN.SelectNodes("AGREG")
                            Dim Agreg As New AgregacniSloupec(Me)
                            Agreg.XML = XmlAgreg.OuterXml
                            mSloupcoveAgregace.Add(Agreg)
                        Next
                    End If

                End SyncLock
                AddHandler mSloupcoveAgregace.CollectionChanged, AddressOf mSloupcoveAgregace_CollectionChanged
            End If

            Return mSloupcoveAgregace
        End Get
        Set(ByVal value As ObjectModel.ObservableCollection(Of AgregacniSloupec))
            RemoveHandler mSloupcoveAgregace.CollectionChanged, AddressOf mSloupcoveAgregace_CollectionChanged
            mSloupcoveAgregace = value
            AddHandler mSloupcoveAgregace.CollectionChanged, AddressOf mSloupcoveAgregace_CollectionChanged
        End Set
    End Property

    ''' <summary>
    ''' Writes the column aggregations back in list order and announces SloupcoveAgregace.
    ''' </summary>
    Friend Sub ZapisSloupcoveAgregaceDoXML()
        Dim XML As String = ""
        SyncLock mSloupcoveAgregace
            For Each AGG In mSloupcoveAgregace
                XML &= AGG.XML
            Next
        End SyncLock
        Dim Doc = DataXML
        Dim XN = Doc.DocumentElement.SelectSingleNode("SLOUPCOVEAGREGACE")
        If XN Is Nothing Then XN = Doc.DocumentElement.AppendChild(Doc.CreateElement("SLOUPCOVEAGREGACE"))
        XN.InnerXml = XML
        Me.Data = Doc.InnerXml
        OnPropertyChanged("SloupcoveAgregace")
    End Sub
    Private Sub mSloupcoveAgregace_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ZapisSloupcoveAgregaceDoXML()
    End Sub

#End Region

#Region "Definice datových polí"
    ''' <summary>
    ''' Uses the same scheme for data fields, with the DATOVAPOLE section holding POLE elements.
    ''' </summary>
    Public Property DefiniceDatovychPoli As String
        Get
            Dim XN = DataXML.DocumentElement.SelectSingleNode("DATOVAPOLE")
            If XN Is Nothing Then Return ""
            Dim LOut As New List(Of String)
            For Each XNN As System.Xml.XmlNode In XN.ChildNodes
                LOut.Add(XNN.OuterXml)
            Next
            Return Join(LOut.ToArray, vbNewLine)
        End Get
        Set(ByVal value As String)
            Dim Doc As Xml.XmlDocument = DataXML
            Dim XN = Doc.DocumentElement.SelectSingleNode("DATOVAPOLE")
            If XN Is Nothing Then XN = Doc.DocumentElement.AppendChild(Doc.CreateElement("DATOVAPOLE"))
            XN.InnerXml = value
            Me.Data = Doc.InnerXml
            RemoveHandler mDatovaPole.CollectionChanged, AddressOf mDatovaPole_CollectionChanged
            SyncLock mDatovaPole
                mDatovaPole.Clear()
            End SyncLock
            AddHandler mDatovaPole.CollectionChanged, AddressOf mDatovaPole_CollectionChanged

            OnPropertyChanged("DatovaPole")
        End Set
    End Property

    Private WithEvents mDatovaPole As New ObjectModel.ObservableCollection(Of DatovePole)
    Public Property DatovaPole As ObjectModel.ObservableCollection(Of DatovePole)
        Get

            ' Lazy fill from the POLE elements, with the handler detached so the Adds cause no
            ' writes.
            If mDatovaPole.Count = 0 Then
                RemoveHandler mDatovaPole.CollectionChanged, AddressOf mDatovaPole_CollectionChanged
                SyncLock mDatovaPole
                    Dim XN = DataXML.DocumentElement.SelectSingleNode("DATOVAPOLE")
                    If XN IsNot Nothing Then
                        For Each XmlAgreg As System.Xml.XmlNode In XN.SelectNodes("POLE")
                            Dim Agreg As New DatovePole(Me)
                            Agreg.XML = XmlAgreg.OuterXml
                            Dim agreg2 As DatovePole = Agreg
                            mDatovaPole.Add(agreg2)
                        Next
                    End If

                End SyncLock
                AddHandler mDatovaPole.CollectionChanged, AddressOf mDatovaPole_CollectionChanged
            End If

            Return mDatovaPole
        End Get
        Set(ByVal value As ObjectModel.ObservableCollection(Of DatovePole))
            RemoveHandler mDatovaPole.CollectionChanged, AddressOf mDatovaPole_CollectionChanged
            mDatovaPole = value
            AddHandler mDatovaPole.CollectionChanged, AddressOf mDatovaPole_CollectionChanged
        End Set
    End Property

    ''' <summary>
    ''' Writes the data fields back in list order and announces DatovaPole.
    ''' </summary>
    Friend Sub ZapisDatovaPoleDoXML()
        Dim XML As String = ""
        SyncLock mDatovaPole
            For Each DP1 In mDatovaPole
                XML &= DP1.XML
            Next
        End SyncLock
        Dim Doc = DataXML
        Dim XN = Doc.DocumentElement.SelectSingleNode("DATOVAPOLE")
        If XN Is Nothing Then XN = Doc.DocumentElement.AppendChild(Doc.CreateElement("DATOVAPOLE"))
        XN.InnerXml = XML
        Me.Data = Doc.InnerXml
        OnPropertyChanged("DatovaPole")
    End Sub

    Private Sub mDatovaPole_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ZapisDatovaPoleDoXML()
    End Sub
#End Region

    ''' <summary>
    ''' When a change named Data is raised, the properties derived from the XML are announced again
    ''' so bindings reread them. Only the properties listed here are announced; AutomatickyNacitat,
    ''' IDPrehledyDetail, PridanaURLs and the three lists are not.
    ''' </summary>
    Private Sub clsPrehled_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles MyBase.PropertyChanged
        Select Case e.PropertyName
            Case "Data"
                OnPropertyChanged("DatovyTyp")
                OnPropertyChanged("DataBase")
                OnPropertyChanged("SQLDotaz")
                OnPropertyChanged("HavingFiltr")
                OnPropertyChanged("NazevMetody")
                OnPropertyChanged("TypPrehledu")
                OnPropertyChanged("DefiniceControlu")
                OnPropertyChanged("DefiniceParametru")
        End Select
    End Sub

#End Region


#Region "Přepsané Striktní Metody"
    ''' <summary>
    ''' Called from GetLoadParams after the defaults are set. The base runs first, so the
    ''' assignments here take precedence, and VytvorZaznamPokudNeexistuje becomes the factory for
    ''' unknown IDs.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As common.DataRowBasedObject.LoadParams)
        MyBase.UpravLoadParams(LoadParams)

        '   Pokud detail přehledu není nalezen (on je to string, místo int, jako obvykle...),
        '   pokud jeho hlavička je ve vlastním Resource pak ho tam můžeme vytvořit. 
        '   A pak jistě nebude existovat ani na serveru, protože mezi servery to nepřechází, ani nepřecházejí ID detailů, 
        '   jenom header. Takže to vytvoří bez dalšího na první pokus. ;-)
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic

        LoadParams.CreateRowForUnknownItemMethod = AddressOf VytvorZaznamPokudNeexistuje

    End Sub

    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' An unsaved item shows the GRS(3752) text instead of its name.
            If Me.IsNew Then Return GRS(3752)
            Return Nazev
        End Get
    End Property

#End Region

End Class
