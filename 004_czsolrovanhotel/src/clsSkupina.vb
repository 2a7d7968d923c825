' Represents one group of stays within an order as an object backed by a row of the Skupiny table.
' Each property reads or writes a column, and foreign-key columns are resolved through the shared
' collections of the linked types. On a saved group, edits to Zacatek and Konec are clamped so the
' range still covers the group's stays, and changes to the total price are passed on to the hotel
' order. Saving appends HotelDB statements after the base query, while cancellation and the bulk
' operations on chosen stays are carried out by HotelDB.
Imports System.Windows.Input
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsSkupina
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Exposes maximum string lengths for bound fields; the 200 for Poznamka is the same limit the
    ''' Poznamka setter cuts values to.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Poznamka As Integer
            Get
                Return 200
            End Get
        End Property
    End Class
    ''' <summary>
    ''' One shared instance serves every group through MaximalniDelka.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Private mUkladamNovou As Boolean = False
    ''' <summary>
    ''' Calling a shared member of colSkupiny forces its shared constructor to run, which subscribes
    ''' to stay changes, before any group is used.
    ''' </summary>
    Shared Sub New()
        colSkupiny.DoNothing()
    End Sub
    ''' <summary>
    ''' Adds CelkovaCena to the base list of read-only columns.
    ''' </summary>
    Protected Overrides Function DejReadonlyCols() As System.Collections.Generic.List(Of String)
        Dim X = MyBase.DejReadonlyCols()
        X.Add("CelkovaCena")
        Return X
    End Function
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        MyBase.UpravLoadParams(LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
    End Sub

    ''' <summary>
    ''' The result is the order number, then " | ", then the note when it is non-empty, then a
    ''' space, then start and end in the current culture's short-date format joined by " - ". For
    ''' order 120 with note VIP it begins "120 | VIP ".
    ''' </summary>
    Public Overrides ReadOnly Property ToStringP() As String
        Get
            Dim X As String
            X = Objednavka.Cislo & " | "
            If Poznamka <> "" Then X = X & Poznamka
            If X <> "" Then X = X & " "
            X = X & Zacatek.ToShortDateString & " - " & Konec.ToShortDateString : Return X
        End Get
    End Property
    ''' <summary>
    ''' The Static local holds one view of this group's stays per instance; it is created on first
    ''' read and reused afterwards.
    ''' </summary>
    Public ReadOnly Property Ubytovani() As vcolUbytovani
        Get
            Static U As vcolUbytovani = Nothing
            If U Is Nothing Then
                U = New vcolUbytovani(Me, False)
            End If
            Return U
        End Get
    End Property
    ''' <summary>
    ''' For saved groups only, this keeps the date range wide enough for the stays. If the earliest
    ''' stay starts on day 3 and Zacatek is set to day 5, Zacatek is set back to day 3; likewise
    ''' Konec cannot end before the latest stay ends. The clamp goes through the setter again, which
    ''' then finds the value already equal. A default date from MinZacatek or MaxKonec skips the
    ''' clamp. The base notification runs last, for new groups too.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
        If Not IsNew Then
            Select Case PropertyName
                Case "Zacatek"
                    Dim Z As Date = Ubytovani.MinZacatek()
                    If Z <> Nothing AndAlso Zacatek > Z Then Zacatek = Z
                Case "Konec"
                    Dim K As Date = Ubytovani.MaxKonec()
                    If K <> Nothing AndAlso Konec < K Then Konec = K
                Case "CelkovaCena"
                    ' Lets the hotel order recompute its total after this group's total changes.
                    ObjednavkaHotel.OnCelkovaCenaObjednavkyChanged()
                Case "HasChanged"
                    ' Varovani depends on HasChanged, so bindings to it are told to re-read.
                    OnPropertyChanged("Varovani")
            End Select
        End If
        MyBase.OnPropertyChanged(PropertyName)
    End Sub
    ''' <summary>
    ''' Each read returns a new command. Running it opens the Kapacitator window of the Hotel module
    ''' with this group's ID and a start two days before Zacatek, so a group starting on day 10 is
    ''' shown from day 8.
    ''' </summary>
    Public ReadOnly Property ZobrazVRezervaciNaKapacitu() As ICommand
        Get
            Return New clsGenericCommand(
                Sub()
                    Dim U As clsISKAMURL = clsISKAMURL.AddURL("Hotel", "Kapacitator")
                    U.AddValue("Zacatek", Zacatek.AddDays(-2))
                    U.AddValue("Skupina", CStr(ID))
                    clsJadroISKAM.GetJadro.ZobrazOkno(U)
                End Sub)
        End Get
    End Property
    ''' <summary>
    ''' The base save SQL comes first. A new group then gets the statement that fills its stays, and
    ''' an existing one gets the statement that adjusts its validity. Both end with the statement
    ''' that updates the order's validity for this group.
    ''' </summary>
    Protected Overrides Sub AlterSaveQuery(ByVal SQL As System.Text.StringBuilder)
        MyBase.AlterSaveQuery(SQL)
        If IsNew Then
            SQL.AppendLine(HotelDB.VyplnUbytovaniSkupinyDotaz)
            mUkladamNovou = True
        Else
            SQL.AppendLine(HotelDB.UpravPlatnostSkupinyDotaz)
        End If
        SQL.AppendLine(HotelDB.AktualizujPlatnostObjednavkyDotaz(Me))
    End Sub
    ''' <summary>
    ''' A group without stays is removed by the base logic. Otherwise HotelDB cancels it and returns
    ''' a code: -1 shows an information message, 0 throws, and any other value reloads the shared
    ''' stay table and then the shared group table, so cached objects match the database.
    ''' </summary>
    Public Overrides Sub ZrusMe()
        If Ubytovani.Count = 0 Then
            MyBase.ZrusMe()
            Return
        End If
        Dim R As Integer = HotelDB.ZrusSkupinu(Me)
        If R = -1 Then
            clsJadroISKAM.GetJadro.InfoDialog(Roos.GRS(4021))
        ElseIf R = 0 Then
            Throw New Exception("Skupina nelze odstranit z neznámého důvodu.")
        Else
            Call TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable()
            Call colSkupiny.UpdateSharedTable()
        End If
    End Sub
    ''' <summary>
    ''' This and the bulk operations below pass this group, and where given the IDs of the chosen
    ''' stays, straight to HotelDB; no object state is refreshed here.
    ''' </summary>
    Public Sub NastavPokoj(Pokoj As clsPokoj, PoradiPokojeSkupina As Integer)
        HotelDB.SkupinaNastavPokoj(Me, Pokoj, PoradiPokojeSkupina)
    End Sub
    Public Sub ZmenTypOsobyUbytovanim(ByVal TypOsoby As clsTypOsoby, UbytovaniIDs As List(Of Integer))
        HotelDB.ZmenTypOsobyVeSkupine(Me, TypOsoby, UbytovaniIDs)
    End Sub
    Public Sub NastavucelCestyUbytovanim(UcelCesty As clsUcelCesty, UbytovaniIDs As List(Of Integer))
        HotelDB.NastavUcelCestyVeSkupine(Me, UcelCesty, UbytovaniIDs)
    End Sub
    Public Sub NastavPocetNociZadarmoUbytovanim(PocetNoci As Integer, UbytovaniIDs As List(Of Integer))
        HotelDB.NastavNocZadarmoVeSkupine(Me, PocetNoci, UbytovaniIDs)
    End Sub
    Public Sub PridejSluzbyUbytovanim(Sluzba As clsSluzba, UbytovaniIDs As List(Of Integer))
        ' Only the service's type ID, manual price, note and Provoz are passed, so Sluzba and its
        ' TypUbytovaciSluzby must not be Nothing.
        HotelDB.PridejSluzbuVsemUbytovanimVeSkupine(Me, Sluzba.TypUbytovaciSluzby.ID, Sluzba.CenaRucne, Sluzba.Poznamka, Sluzba.Provoz, UbytovaniIDs)
    End Sub
    Public Sub OdeberSluzbyUbytovanim(TypUbytovaciSluzby As clsTypUbytovaciSluzby, UbytovaniIDs As List(Of Integer))
        HotelDB.OdeberSluzbuVsemUbytovanimVeSkupine(Me, TypUbytovaciSluzby.ID, UbytovaniIDs)
    End Sub
    Public Sub NastavUbytovanimRucniCenu(Cena As Decimal, UbytovaniIDs As List(Of Integer))
        HotelDB.NastavUbytovanimVeSkupineRucniCenu(Me, Cena, UbytovaniIDs)
    End Sub
    Public Sub ZrusUbytovanimRucniCenu(UbytovaniIDs As List(Of Integer))
        HotelDB.ZrusUbytovanimVeSkupineRucniCenu(Me, UbytovaniIDs)
    End Sub
    Public Sub ObnovCeny()
        HotelDB.ObnovCenyVeSkupine(Me)
    End Sub
    Public Sub AutomatickyAlokujPokoje()
        Dim dt As DataTable = HotelDB.AutomatickyAlokujPokoje(Me)
        ' Merges the DataTable returned by HotelDB into the shared stay table, so existing stay
        ' objects reflect the allocation.
        Call TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(dt)
    End Sub
    Public Sub ObsaditPokoj(PoradiPokojeSkupina As Integer)
        HotelDB.ObsaditPokoj(Me, PoradiPokojeSkupina)
    End Sub
    Public Sub PridatPristylku(PoradiPokojeSkupina As Integer)
        HotelDB.PridatPristylku(Me, PoradiPokojeSkupina)
    End Sub
    Public Sub OdstranitVsechnyPokojeUbytovanim()
        HotelDB.OdstranVsechnyPokojeVeSkupine(Me)
    End Sub
    Public Function ObsazenoNaPokojiVeSkupine( _
            PoradiPokojeSkupina As Integer) As Integer
        Return HotelDB.ObsazenoNaPokojiVeSkupine(ID, PoradiPokojeSkupina)
    End Function
    Public Sub ZrusNeobsazenaLuzka(PoradiPokojeSkupina As Integer)
        HotelDB.ZrusNeobsazenaLuzka(Me, PoradiPokojeSkupina)
    End Sub
    Public Function PridatPokojDoSkupiny() As Boolean
        Return HotelDB.PridatPokojDoSkupiny(Me)
    End Function
    ''' <summary>
    ''' Returns text resource 3813 while the group has unsaved changes, otherwise Nothing; bindings
    ''' are refreshed through the HasChanged case in OnPropertyChanged.
    ''' </summary>
    Public ReadOnly Property Varovani() As String
        Get
            If HasChanged Then
                Return Roos.GRS(3813)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' This is always False; it exists so OnUbytovaniChanged can raise a change notification under
    ''' this name whenever one of the group's stays changes.
    ''' </summary>
    Public ReadOnly Property UbytovaniChanged() As Boolean
        Get
            Return False
        End Get
    End Property
    Friend Sub OnUbytovaniChanged()
        OnPropertyChanged("UbytovaniChanged")
    End Sub
    ''' <summary>
    ''' Always False; OnSluzbyChanged raises a notification under this name.
    ''' </summary>
    Public ReadOnly Property SluzbyChanged() As Boolean
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property ZaalokovanyVsechnyPokoje() As Boolean
        Get
            ' A new group counts as fully allocated only when it asks for zero rooms, and as not
            ' allocated when it asks for more. A saved group creates, once per instance, the stay
            ' view built with True, re-raises this property whenever that view changes, and
            ' answers True while the view is empty.
            If IsNew AndAlso PocetPokoju = 0 Then
                Return True
            ElseIf IsNew AndAlso PocetPokoju > 0 Then
                Return False
            Else
                Static NealokovanaUbytovani As vcolUbytovani
                If NealokovanaUbytovani Is Nothing Then
                    NealokovanaUbytovani = New vcolUbytovani(Me, True)
                    AddHandler NealokovanaUbytovani.CollectionChanged,
                        Sub(sender, e)
                            OnPropertyChanged("ZaalokovanyVsechnyPokoje")
                        End Sub
                End If
                Return NealokovanaUbytovani.Count = 0
            End If
        End Get
    End Property
    Friend Sub OnSluzbyChanged()
        OnPropertyChanged("SluzbyChanged")
    End Sub
    Public Sub PosunZacatekUbytovani(Datum As Date)
        ' Only this group's stays are shifted, and only those with no non-cancelled
        ' VyuctovaniUbytovani row; the fragment refers to stays by the alias U.
        HotelDB.PosunZacatekUbytovani("U.IDSkupiny = " & clsSQLDatabase.NotNull(ID) & " AND NOT EXISTS(SELECT * FROM VyuctovaniUbytovani VU WHERE VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL)", Datum)
    End Sub
    Public Sub PosunKonecUbytovani(Datum As Date)
        HotelDB.PosunKonecUbytovani("U.IDSkupiny = " & clsSQLDatabase.NotNull(ID) & " AND NOT EXISTS(SELECT * FROM VyuctovaniUbytovani VU WHERE VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL)", Datum)
    End Sub
    Public Sub VyuctujDo(Datum As Date)
        ' Unlike the two shift methods, this passes every stay of the group with no billing
        ' exclusion, and Nothing as the third argument.
        HotelDB.VyuctujUbytovani("U.IDSkupiny=" & ID, Datum, Nothing)
    End Sub
    Public Sub ZadejKlientyKUbytovanimProBooking(SQL As String)
        HotelDB.ZadajKlientyKUbytovanimProBooking(Me, SQL)
    End Sub

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
    End Sub
    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

#Region " Properties "
    Public Property CelkovaCena() As Nullable(Of Decimal)
        Get
            Return DirectCast(Me("CelkovaCena"), Nullable(Of Decimal))
        End Get
        Set(ByVal Value As Nullable(Of Decimal))
            ' The setter returns without writing whenever MenimHodnotuPropertky returns False; the
            ' same guard is used by the scalar setters below.
            If Not MenimHodnotuPropertky("CelkovaCena", Value) Then Return
            Me("CelkovaCena") = Value
        End Set
    End Property
    Public ReadOnly Property ID() As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property
    Public Property Allotment() As clsAllotment
        Get
            ' Foreign-key pattern used below: a Nothing cell reads as Nothing, otherwise the ID is
            ' looked up in that type's shared collection. Setting Nothing stores DBNull; any other
            ' object stores its ID.
            If Me("IDAllotmenty") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsAllotment, Integer).GetItem(CInt(Me("IDAllotmenty")))
        End Get
        Set(ByVal Value As clsAllotment)
            If Value Is Nothing Then Me("IDAllotmenty") = DBNull.Value Else _
                                     Me("IDAllotmenty") = Value.ID
        End Set
    End Property
    Public Property AllotmentKapacity() As clsAllotmentKapacity
        Get
            If Me("IDAllotmentyKapacity") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsAllotmentKapacity, Integer).GetItem(CInt(Me("IDAllotmentyKapacity")))
        End Get
        Set(ByVal Value As clsAllotmentKapacity)
            If Value Is Nothing Then Me("IDAllotmentyKapacity") = DBNull.Value Else _
                                     Me("IDAllotmentyKapacity") = Value.ID
        End Set
    End Property
    Public Property Kapacita() As clsKapacita
        Get
            If Me("IDKapacity") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsKapacita, Integer).GetItem(CInt(Me("IDKapacity")))
        End Get
        Set(ByVal Value As clsKapacita)
            If Value Is Nothing Then Me("IDKapacity") = DBNull.Value Else _
                                     Me("IDKapacity") = Value.ID
        End Set
    End Property
    Public Property Objednavka() As clsObjednavka
        Get
            If Me("IDObjednavky") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsObjednavka, Integer).GetItem(CInt(Me("IDObjednavky")))
        End Get
        Set(ByVal Value As clsObjednavka)
            If Value Is Nothing Then Me("IDObjednavky") = DBNull.Value Else _
                                     Me("IDObjednavky") = Value.ID
        End Set
    End Property
    Public ReadOnly Property ObjednavkaHotel() As clsObjednavkaHotel
        Get
            ' Resolved once per instance, on first read, from the order's ID; a later change of
            ' Objednavka does not alter the cached value.
            Static H As clsObjednavkaHotel = colObjednavkyHotel.DejObjednavkuHotel(Objednavka.ID)
            Return H
        End Get
    End Property
    <PopisParametru(386)> _
    Public Property ProvozBlok() As clsProvoz
        Get
            ' ProvozBlok, TypOsoby, UzivatelZrusil and Zmenil use Short keys, so the cell is
            ' converted with CShort.
            If Me("IDProvozyBlok") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsProvoz, Short).GetItem(CShort(Me("IDProvozyBlok")))
        End Get
        Set(ByVal Value As clsProvoz)
            If Value Is Nothing Then Me("IDProvozyBlok") = DBNull.Value Else _
                                     Me("IDProvozyBlok") = Value.ID
        End Set
    End Property
    Public Property TypOsoby() As clsTypOsoby
        Get
            If Me("IDTypyOsob") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsTypOsoby, Short).GetItem(CShort(Me("IDTypyOsob")))
        End Get
        Set(ByVal Value As clsTypOsoby)
            If Value Is Nothing Then Me("IDTypyOsob") = DBNull.Value Else _
                                     Me("IDTypyOsob") = Value.ID
        End Set
    End Property
    <PopisParametru(1430)> _
    Public ReadOnly Property UzivatelZrusil() As clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZrusil")))
        End Get
    End Property
    Public Property Konec() As Date
        Get
            Return CDate(Me("Konec"))
        End Get
        Set(ByVal Value As Date)
            If Not MenimHodnotuPropertky("Konec", Value) Then Return
            Me("Konec") = Value
        End Set
    End Property
    Public Property PocetOsob() As Integer
        Get
            Return CInt(Me("PocetOsob"))
        End Get
        Set(ByVal Value As Integer)
            If Not MenimHodnotuPropertky("PocetOsob", Value) Then Return
            Me("PocetOsob") = Value
        End Set
    End Property
    Public Property PocetPokoju() As Integer
        Get
            Return CInt(Me("PocetPokoju"))
        End Get
        Set(ByVal Value As Integer)
            If Not MenimHodnotuPropertky("PocetPokoju", Value) Then Return
            Me("PocetPokoju") = Value
        End Set
    End Property
    Public Property Poznamka() As String
        Get
            Return CStr(Me("Poznamka"))
        End Get
        Set(ByVal Value As String)
            If Not MenimHodnotuPropertky("Poznamka", Value) Then Return
            ' The change check sees the full value, but at most 200 characters are stored,
            ' matching MaximalniDelka.Poznamka; a 250-character note keeps only its first 200.
            If Value IsNot Nothing Then Value = Left(Value, 200)
            Me("Poznamka") = Value
        End Set
    End Property
    Public Property Zacatek() As Date
        Get
            Return CDate(Me("Zacatek"))
        End Get
        Set(ByVal Value As Date)
            If Not MenimHodnotuPropertky("Zacatek", Value) Then Return
            Me("Zacatek") = Value
        End Set
    End Property
    Public ReadOnly Property Zmeneno() As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property
    <PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            ' There is no Nothing check here, so CShort is applied to the Zmenil cell directly.
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property
    Public ReadOnly Property Zruseno() As Nullable(Of Date)
        Get
            Return DirectCast(Me("Zruseno"), Nullable(Of Date))
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Maps each foreign-key column to the property that exposes it as an object; any other column
    ''' maps to the property of the same name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDAllotmenty"
                Return New String() {"Allotment"}
            Case "IDAllotmentyKapacity"
                Return New String() {"AllotmentKapacity"}
            Case "IDKapacity"
                Return New String() {"Kapacita"}
            Case "IDObjednavky"
                Return New String() {"Objednavka"}
            Case "IDProvozyBlok"
                Return New String() {"ProvozBlok"}
            Case "IDTypyOsob"
                Return New String() {"TypOsoby"}
            Case "IDUzivateleZrusil"
                Return New String() {"UzivatelZrusil"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function
    Protected Overrides Function GetLoadParams() As LoadParams
        Dim X As New LoadParams
        With X
            .LoadCommandForAllMembers = "SELECT * FROM Skupiny WHERE 1=1"
            ' TOP 0 returns the table's columns without any rows.
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Skupiny"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadInAdvance
            .ConnectionName = "Hotel"
            .TableName = "Skupiny"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colSkupiny"
        End With
        ' UpravLoadParams replaces LargeLoadInAdvance with LargeOnDemandUpdateIfPossible, so the shared collection actually
        ' loads as views.
        Me.UpravLoadParams(X)
        Return X
    End Function

End Class
