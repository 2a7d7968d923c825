''' <summary>
''' Represents one electricity meter as a row of the Elektromery table. colElektromery handles
''' loading, deletions and bulk operations, and vcolElektromery gives filtered, sorted views.
''' GetLoadParams sets defaults and then lets UpravLoadParams switch to loading all meters in
''' advance, ordered by name. The dialog proxies write through the normal setters and save at once,
''' so an edit dialog needs no separate save step. Rooms using the meter are fetched once and
''' cached, while readings are fetched anew on every access.
''' </summary>
Public Class clsElektromer
    Inherits cz.solrovan.common.DataRowBasedObject


#Region " Virtuální procedury "
    ''' <summary>
    ''' GetLoadParams calls this last, so LargeLoadInAdvance and this query replace the SmallStatic and
    ''' TOP 0 defaults.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Elektromery ORDER BY Nazev"
    End Sub

    ''' <summary>
    '''   Vrátí názvy sloupců, u kterých nesmějí být prázdné hodnoty
    ''' </summary>
    Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
        Return New String() {"Nazev"}
    End Function

#End Region

#Region " Implementace potomků "
    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' A new, unsaved meter shows the text from Roos.GRS for a fixed number instead of its
            ' name.
            Return If(IsNew, cz.solrovan.common.Roos.GRS(4533), Nazev)
        End Get
    End Property
#End Region

#Region " Pomocné vlastnosti "

    ''' <summary>
    ''' Proxy pro vlastnost Nazev, aby šlo OK zobrazit editační dialog
    ''' </summary>
    Public Property NazevElektromeruProDialog As String
        Get
            Return Nazev
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing like an empty string, so setting "" on a meter
            ' with no name neither changes nor saves it. A different value goes through the Nazev
            ' setter, which may cut it to 50 characters, and SaveMe then stores the row
            ' immediately.
            If Nazev <> value Then
                Nazev = value
                SaveMe()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Proxy pro vlastnost NazevSkrine, aby šlo OK zobrazit editační dialog
    ''' </summary>
    Public Property NazevSkrineProDialog As String
        Get
            Return NazevSkrine
        End Get
        Set(value As String)
            ' Same pattern for NazevSkrine: an unchanged value skips SaveMe, and a changed one is
            ' cut by the setter and saved immediately.
            If NazevSkrine <> value Then
                NazevSkrine = value
                SaveMe()
            End If
        End Set
    End Property

    ''' <summary> Vrátí pokoje, které používají tento elektroměr </summary>
    ReadOnly Property Pokoje As vcolPokoje
        Get
            If Me.IsNew Then Return Nothing

            ' The room view is created on first read and then kept in mPokoje for the life of this
            ' object; nothing in this class clears it.
            If Me.mPokoje Is Nothing Then Me.mPokoje = New vcolPokoje(Me)

            Return Me.mPokoje
        End Get
    End Property
    Private mPokoje As vcolPokoje

    '''<summary> Utilita pro zobrazení ve formuláři </summary>
    Public ReadOnly Property ProvozBlok As cz.solrovan.sys.clsProvoz
        Get
            ' Takes the block of the first room. A new meter, or one without rooms, gives
            ' Nothing.
            If Me.Pokoje Is Nothing OrElse Me.Pokoje.FirstOrDefault Is Nothing Then Return Nothing
            Return Me.Pokoje.FirstOrDefault.ProvozBlok
        End Get
    End Property

#End Region

#Region " Odečty "
    ReadOnly Property Odecty As vcolElektromeryOdecty
        Get
            ' Unlike Pokoje, nothing is cached here: each read builds a new vcolElektromeryOdecty
            ' for this meter.
            Return New vcolElektromeryOdecty(Me)
        End Get
    End Property
#End Region

#Region " Konstruktor "
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LoadParams As New DataRowBasedObject.LoadParams
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM Elektromery WHERE 1=1"
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Elektromery"
        LoadParams.PrimaryKeyNameForQuery = "ID"
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        LoadParams.ConnectionName = "Hotel"
        LoadParams.TableName = "Elektromery"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True
        LoadParams.CollectionName = "colElektromery"
        UpravLoadParams(LoadParams)
        Return LoadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region " Vlastnosti "
    ''' <summary>
    ''' Shared by all meters. Both limits are 50, matching the Left cuts in the Nazev and
    ''' NazevSkrine setters.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID As Int16
        Get
            Return CShort(MyBase.Item("ID"))
        End Get
    End Property

    Public Property Nazev As [String]
        Get
            Return CStr(MyBase.Item("Nazev"))
        End Get
        Set(ByVal value As [String])
            Dim NovaHodnota As [String] = value
            ' Writes only when MenimHodnotuPropertky returns True, using the value it hands back.
            ' A 70-character name is then stored as its first 50 characters.
            If MyBase.MenimHodnotuPropertky("Nazev", NovaHodnota) Then value = NovaHodnota Else Return

            If value IsNot Nothing Then value = Left(value, 50)

            Me.Item("Nazev") = value
        End Set
    End Property

    Public Property NazevSkrine As [String]
        Get
            Return CStr(MyBase.Item("NazevSkrine"))
        End Get
        Set(ByVal value As [String])
            Dim NovaHodnota As [String] = value
            ' Same gate and 50-character cut as Nazev.
            If MyBase.MenimHodnotuPropertky("NazevSkrine", NovaHodnota) Then value = NovaHodnota Else Return

            If value IsNot Nothing Then value = Left(value, 50)

            Me.Item("NazevSkrine") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno As DateTime
        Get
            Return CDate(MyBase.Item("Zmeneno"))
        End Get
    End Property

    <common.PopisParametru(102)>
    Public ReadOnly Property Zmenil As sys.clsUzivatel
        Get
            Return common.TableBasedCollection(Of sys.clsUzivatel, Short).GetItem(CType(Me.Item("Zmenil"), Int16))
        End Get
    End Property
#End Region

#Region " Validace "
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        ReadOnly Property Nazev As Integer
            Get
                Return 50
            End Get
        End Property
        ReadOnly Property NazevSkrine As Integer
            Get
                Return 50
            End Get
        End Property
    End Class
#End Region


End Class

Public Class colElektromery
    Inherits cz.solrovan.common.TableBasedCollection(Of clsElektromer, Int16)

#Region " Konstruktor "
    ''' <summary>
    ''' Shared collection of all meters, built on SharedDataTable after its default view is sorted
    ''' by Nazev, and returned by DejVsechnyElektromery.
    ''' </summary>
    Private Shared ReadOnly mMyCollectionVsechny As colElektromery
    Shared Sub New()
        ' In design mode the constructor exits before touching SharedDataTable, leaving the field
        ' Nothing.
        If sys.clsJadroISKAM.GetJadro.DesignMode Then Return

        SharedDataTable.DefaultView.Sort = "Nazev"
        mMyCollectionVsechny = New colElektromery(SharedDataTable)
    End Sub
#End Region

    Public Shared Function DejVsechnyElektromery() As colElektromery
        ' Returns Nothing in design mode, matching the empty field the shared constructor leaves.
        If sys.clsJadroISKAM.GetJadro.DesignMode Then Return Nothing

        Return mMyCollectionVsechny
    End Function

    Public Shared Function DejPouziteElektromery() As colElektromery
        ' Builds a new collection on each call from HotelDB's table of used meters.
        Return New colElektromery(HotelDB.DejPouziteElektromery)
    End Function

    Public Shared Function DejElektromeryPodleBlokuAPatra(IDProvozyBlok As Integer, Patro As Integer) As DataTable
        ' Returns the raw DataTable from HotelDB rather than a colElektromery.
        Return HotelDB.DejElektromeryPodleBlokuAPatra(IDProvozyBlok, Patro)
    End Function

    Public Shared Function DejElektromeryNaBloku(ByVal IDProvozyBlok As Integer) As colElektromery
        Dim DT As DataTable = HotelDB.DejElektromeryNaBloku(IDProvozyBlok)
        ' When HotelDB returns no table, callers get Nothing rather than an empty collection.
        If DT Is Nothing Then Return Nothing
        Return New colElektromery(DT)
    End Function

    Public Shared Sub SmazElektromer(ID As Integer)
        HotelDB.SmazElektromer(ID)
    End Sub

    Public Shared Sub SmazElektromery(Pokoje As List(Of clsPokoj))

        ' For each room, the meter row is deleted by its ID first; only then is the room's
        ' reference cleared and the room saved, because the ID is read from Elektromer. Every room
        ' passed in must have a meter. Rooms are saved one at a time, so a failure leaves the
        ' earlier rooms already changed.
        For Each P As hotel.clsPokoj In Pokoje
            HotelDB.SmazElektromer(P.Elektromer.ID)
            P.Elektromer = Nothing
            P.SaveMe()
        Next

    End Sub

    Public Shared Sub SmazElektromeryUPokojuHromadne(ByVal PokojeIDs As String)
        ' Nothing or an empty ID string skips the database call.
        If String.IsNullOrEmpty(PokojeIDs) Then Return
        HotelDB.SmazElektromeryUPokojuHromadne(PokojeIDs)
    End Sub

    Public Shared Sub NastavElektromeryUPokojuHromadne(PokojeIDs As String)
        ' Same empty-input guard as the other bulk helpers.
        If String.IsNullOrEmpty(PokojeIDs) Then Exit Sub
        HotelDB.NastavElektromeryUPokojuHromadne(PokojeIDs)
    End Sub

    Public Shared Sub NastavElektromeryUBunekHromadne(ByVal PokojeIDs As String)
        ' Same guard; the IDs reach HotelDB as one string.
        If String.IsNullOrEmpty(PokojeIDs) Then Return
        HotelDB.NastavElektromeryUBunekHromadne(PokojeIDs)
    End Sub

#Region " Konstruktor "
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
#End Region

End Class

''' <summary>
''' Meter collection over a row filter and sort order passed straight to ViewBasedCollection, keyed
''' by Int32.
''' </summary>
Public Class vcolElektromery
    Inherits common.ViewBasedCollection(Of clsElektromer, Int32)

    Public Sub New(ByVal RowFiltr As String, Sort As String)
        MyBase.New(RowFiltr, Sort)
    End Sub


End Class
