' Models period closings stored in Uzaverky. Each closing has a Datum, and its period runs from
' the day after the newest earlier non-cancelled closing up to that Datum. A set Zruseno marks a
' closing as cancelled and removes it from that chain. colUzaverky creates and cancels closings
' through SystemDB, finds the current closing, and recomputes aggregates on a background thread
' while publishing progress text in StavVypoctuAgregaci. vcolUzaverky is the newest-first view of
' non-cancelled closings that PredchoziUzaverka searches.
Imports cz.solrovan.common

Public Class clsUzaverka
    Inherits DataRowBasedObject

    '----------------------tady vsechny metody------------------------

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        ' All closings are loaded at start and the timer keeps them current, so AktualniUzaverka
        ' and PredchoziUzaverka see the closings already stored.
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        ' WHERE 0=1 matches no row, so this query returns only the column layout of Uzaverky.
        ' GetLoadParams calls this method after filling its defaults, so SmallStatic and this
        ' query replace the values set there.
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Uzaverky WHERE 0=1"
    End Sub

    ''' <summary>
    ''' Zruseno has no setter here, so this reacts to a reported change of that column. Each
    ''' property listed below reads Zruseno, so listeners are told to read them again.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
        MyBase.OnPropertyChanged(PropertyName)
        Select Case PropertyName
            Case "Zruseno"
                Me.OnPropertyChanged("JeZrusena")
                Me.OnPropertyChanged("PredchoziUzaverka")
                Me.OnPropertyChanged("DatumZacatkuObdobi")
                Me.OnPropertyChanged("ToStringP")
                Me.OnPropertyChanged("ToStringPvP")
        End Select
    End Sub

    'na uzavrenem objektu by se to nemelo stat nikdy
    Public Function ZrusUzaverku() As Boolean
        ' Returns the result of SystemDB.ZrusUzaverku for this ID, and refreshes the shared table
        ' only on True, so the new state is loaded for this object and the views.
        ZrusUzaverku = SystemDB.ZrusUzaverku(ID)
        If ZrusUzaverku Then colUzaverky.UpdateSharedTable()
    End Function

    ''' <summary>Vrací nejnovější platnou uzávěrku, která je starší než tato! Pokud není uzávěrka zrušená.</summary>
    ''' <remarks>Obecně: Nesmíme ji najít podle minulého ID, nebo minulého uzavření, to jsme natvrdo zbytečně nastavovali.</remarks>
    <NenabizetVBlesku()> Public ReadOnly Property PredchoziUzaverka As clsUzaverka
        Get
            ' A cancelled closing has no predecessor. Otherwise the newest non-cancelled closing
            ' with a strictly earlier Datum is taken: with valid closings at the ends of January,
            ' February and March, the March one gets February and the January one gets Nothing.
            If Me.Zruseno Is Nothing Then
                Return (From u In colUzaverky.DejPlatneUzaverky
                        Where u.Datum < Datum
                        Order By u.Datum Descending).FirstOrDefault
            Else
                Return Nothing
            End If

        End Get
    End Property

    ''' <summary>
    ''' Vrací, dle potřeby datum, které určuje datum, jak dlouho je uzávěrka platná, podle předchozí uzávěrky a
    ''' pokud předchozí uzávěrka neexistuje, tak MinValue.
    ''' </summary>
    Public ReadOnly Property DatumZacatkuObdobi As Date
        Get
            Dim PU As clsUzaverka
            ' A cancelled closing gets MinValue. A valid closing with no predecessor starts at the
            ' fixed date below. Otherwise the period starts the day after the predecessor, so a
            ' predecessor dated 28 February gives 1 March in a non-leap year.
            If Zruseno IsNot Nothing Then Return Date.MinValue
            PU = PredchoziUzaverka
            If PU Is Nothing Then Return #1/1/2000#
            Return PU.Datum.AddDays(1)
        End Get
    End Property

    Public ReadOnly Property JeZrusena As Boolean
        Get
            Return Me.Zruseno IsNot Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' A cancelled closing shows its own Datum and the text from GRS(146); a valid one
            ' shows its period, from DatumZacatkuObdobi to Datum.
            If Zruseno IsNot Nothing Then
                Return Datum.ToShortDateString() & " | " & GRS(146) '"zrušena"
            Else
                Return DatumZacatkuObdobi.ToShortDateString() & " - " & Datum.ToShortDateString()
            End If
        End Get
    End Property

    Public ReadOnly Property PredpisyAUhrady As clsISKAMURL
        Get
            If JeZrusena Then Return Nothing
            ' Passes the period as Zacatek and Konec values for Jadro and PredpisyAUhrady; a
            ' cancelled closing has no period and gets Nothing.
            Return clsISKAMURL.AddURL("Jadro", "PredpisyAUhrady").AddValue("Zacatek", DatumZacatkuObdobi).AddValue("Konec", Datum)
        End Get
    End Property

#Region "-----------------------------Vygenerovane---------------------------------------------"

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim PP As DataRowBasedObject.LoadParams
        With PP
            .LoadCommandForAllMembers = "SELECT * FROM Uzaverky WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Uzaverky"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
            .ConnectionName = "System"
            .TableName = "Uzaverky"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colUzaverky"
        End With
        UpravLoadParams(PP)
        Return PP
    End Function


    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> Public Sub New()
    End Sub

    Public ReadOnly Property Datum As Date
        Get
            Return Me("Datum")
        End Get
    End Property

    Public ReadOnly Property ID As Integer
        Get
            Return Me("ID")
        End Get
    End Property

    <PopisParametru(01428 + 001)> _
    Public ReadOnly Property UzivatelUzavrel As clsUzivatel
        Get
            If Me("IDUzivateleUzavrel") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsUzivatel, Short).GetItem(Me("IDUzivateleUzavrel"))
        End Get
    End Property

    <PopisParametru(01429 + 001)> _
    Public ReadOnly Property UzivatelZrusil As clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsUzivatel, Short).GetItem(Me("IDUzivateleZrusil"))
        End Get
    End Property

    Public ReadOnly Property Uzavreno As Date
        Get
            Return Me("Uzavreno")
        End Get
    End Property

    Public ReadOnly Property Zmeneno As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property

    <PopisParametru(103 - 001)> _
     Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(Me("Zmenil"))
        End Get
    End Property

    Public ReadOnly Property Zruseno As Date?
        Get
            Return Me("Zruseno")
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Reports changes of the user ID columns under the names of the properties that resolve them.
    ''' Other columns keep their own name, which matches the Zruseno case in OnPropertyChanged.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDUzivateleUzavrel" : Return New String() {"UzivatelUzavrel"}
            Case "IDUzivateleZrusil" : Return New String() {"UzivatelZrusil"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function
End Class

Public Class colUzaverky
    Inherits TableBasedCollection(Of clsUzaverka, Integer)

    '-------------Tady vsechny staticke metody tridy------------

    Private mStavVypoctuAgregaci As String = ""

    Public Shared Function DejUzaverky() As colUzaverky
        Static kol As colUzaverky = Nothing
        ' Built on the first call over the shared table. The same line sets the sort on that
        ' table's DefaultView, which every user of DefaultView sees, not only this collection.
        If kol Is Nothing Then kol = New colUzaverky(SharedDataTable) : SharedDataTable.DefaultView.Sort = "Uzavreno DESC"
        Return kol
    End Function
    Public Shared Function DejPlatneUzaverky() As vcolUzaverky
        ' One cached view of non-cancelled closings with the newest Datum first, shared by all
        ' callers, including PredchoziUzaverka.
        Static kol As New vcolUzaverky
        Return kol
    End Function
    ''' <summary>
    ''' Vrací aktuální uzávěrku, podle záznamů v databázi. 
    ''' </summary>
    Public Shared Function AktualniUzaverka() As clsUzaverka
        ' Works on the shared DataTable rather than a view, so the sort set in DejUzaverky has no
        ' effect here. The first row selected is the newest non-cancelled closing; with no such
        ' row, Nothing is returned.
        Dim Uza As DataRow() = SharedDataTable.Select("Zruseno IS NULL", "Datum DESC")
        If Uza.Length = 0 Then Return Nothing
        Return colUzaverky.GetItem(CInt(Uza(0)("ID")))
    End Function


    ''' <summary>
    ''' Pokud se vše povede (interně provede uzavření), tak vrací nově vzniklou uzávěrku. Jinak Nothing
    ''' </summary>
    ''' <param name="Datum"></param>
    ''' <remarks>Z hlediska rychlosti ukládání uzávěrek je urychleno prepočtem funkcí při načítání</remarks>
    Public Shared Function VytvorUzaverku(ByVal Datum As Date) As clsUzaverka
        Dim Navrat As Nullable(Of Integer)  'odesílaný paramentr taky připravím na vnitřní volání (z aplikací)
        ' SystemDB gives the new closing's ID, or Nothing when no closing was created; the ID is
        ' then resolved through the shared collection.
        Navrat = SystemDB.VytvorUzaverku(Datum)
        If Navrat Is Nothing Then Return Nothing
        Return colUzaverky.GetItem(Navrat)
    End Function

    Public ReadOnly Property StavVypoctuAgregaci As String
        Get
            Return mStavVypoctuAgregaci
        End Get
    End Property

    Private Sub NastavStavVypoctuAgregaci(ByVal Value As String)
        mStavVypoctuAgregaci = Value
        ' Raising the change lets listeners of StavVypoctuAgregaci see each step while the
        ' background run goes on.
        Me.OnPropertyChanged("StavVypoctuAgregaci")
    End Sub

    Public Sub AktualizujAgregace()
        ' Returns at once; the work runs on a logged background thread, and only
        ' StavVypoctuAgregaci shows that it is running.
        clsLogError.RunAsLoggedBackgroundThread(AddressOf AktualizujAgregaceCore)
    End Sub

    Private Sub AktualizujAgregaceCore()
        Dim ZaPosledniDobuUzavrenou As Date
        Dim PosledniUzavrenaDoba As Date

        Dim DataZaOdobi As DataRow
        Dim AgrKonec As Date
        Try
            ' SystemDB turns the stored date of the last recompute into a row. The first column,
            ' plus one day, becomes AgrKonec: for example, 31 March gives 1 April. The second
            ' column is saved at the end.
            ZaPosledniDobuUzavrenou = clsParametr.Jadro.PosledniPrepocetAgregaci.Hodnota
            DataZaOdobi = SystemDB.DejDatumUzaverkyVCase(ZaPosledniDobuUzavrenou)
            AgrKonec = CDate(DataZaOdobi(0)).AddDays(1)
            PosledniUzavrenaDoba = CDate(DataZaOdobi(1))

            NastavStavVypoctuAgregaci(GRS(680)) '"Probíhá Výpočet pohledávek."
            ' The four aggregates are updated in this order with the same AgrKonec, and each
            ' update is preceded by its own progress text.
            SystemDB.AktualizujAggrPohledavky(AgrKonec)


            NastavStavVypoctuAgregaci(GRS(836)) '"Probíhá Výpočet úhrad."
            SystemDB.AktualizujAggrUhrady(AgrKonec)


            NastavStavVypoctuAgregaci(GRS(840)) '"Probíhá Výpočet kreditu."
            SystemDB.AktualizujAggrNabiti(AgrKonec)


            NastavStavVypoctuAgregaci(GRS(3682)) '"Probíhá Výpočet převodů para podkont."
            SystemDB.AktualizujAggrPodkontaPrevody(AgrKonec)


            ' Reached only after all four updates succeed. If one throws, this date is not saved,
            ' so the next run starts from the same point, while Finally still clears the progress
            ' text.
            clsParametr.Jadro.PosledniPrepocetAgregaci.Hodnota = PosledniUzavrenaDoba  'konec již bere datum o den posunuté
            clsParametr.Jadro.PosledniPrepocetAgregaci.Parametr.SaveMe()
        Finally
            NastavStavVypoctuAgregaci("")
        End Try
    End Sub


    Public Shared Function DejStavyKont(ByVal Zacatek As Date, ByVal Konec As Date) As DataSet
        Return SystemDB.DejStavyKont(Zacatek, Konec)
    End Function

    '------------------------------------------------------------------------

    '------------tady vsechny pomocne kolekce--------------

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub

End Class

Public Class vcolUzaverky
    Inherits ViewBasedCollection(Of clsUzaverka, Integer)

    '------------tady vsechny pomocne kolekce--------------

    Friend Sub New()
        ' PredchoziUzaverka sorts the result itself, so it depends only on this filter, not on the
        ' sort order.
        MyBase.New("Zruseno IS NULL", "Datum DESC")
    End Sub

End Class
