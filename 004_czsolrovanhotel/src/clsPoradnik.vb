' Wraps one row of the Poradniky table on the "Hotel" connection as a clsPoradnik object, and
' colPoradniky supplies the shared and filtered collections of those objects. Column values are
' read and written through the inherited indexer. Scalar setters write only after
' MenimHodnotuPropertky returns True, while the two foreign-key properties resolve their IDs
' through cached TableBasedCollection lookups. GetLoadParams builds the load settings and then
' hands them to UpravLoadParams, so that override has the last word. Validation checks the
' ordering of paired dates, OnNewItem seeds defaults, and every save also runs a stored procedure
' under the logged-in user's ID.
Imports cz.solrovan.common

Public Class clsPoradnik
 Inherits DataRowBasedObject

 ''' <summary>
 ''' Starts as an empty list; ObnovStatistiku replaces the whole instance, so a list obtained
 ''' earlier from Statistika is not refreshed.
 ''' </summary>
 Private mStatistika As New List(Of clsPoradnikStatistika)

 <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
 Public Sub New()
  MyBase.New()
 End Sub

#Region "Read Only Properties"
 ''' <summary>
 ''' One shared instance serves every row; its Nazev value of 100 matches the Left(Value, 100)
 ''' truncation in the Nazev setter.
 ''' </summary>
 Private Shared ReadOnly mDelky As New DelkyRetezcu

 ''' <summary>
 ''' Collects the table, key, connection and audit-column flags for the base class. The final
 ''' UpravLoadParams call may overwrite any of them, and it does overwrite
 ''' LoadCommandForInitialLoad.
 ''' </summary>
 Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
  Dim LP As New LoadParams
  LP.LoadCommandForAllMembers = "SELECT * FROM Poradniky WHERE 1=1"
  LP.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Poradniky"
  LP.PrimaryKeyNameForQuery = "ID"
  LP.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
  LP.ConnectionName = "Hotel"
  LP.TableName = "Poradniky"
  LP.HasValue = True
  LP.HasColumnZmenil = True
  LP.HasColumnZmeneno = True
  LP.CollectionName = "colPoradniky"

  UpravLoadParams(LP)

  Return LP
 End Function

 Public Class DelkyRetezcu

  Friend Sub New()
  End Sub

  Public ReadOnly Property Nazev() As Integer
   Get
    Return 100
   End Get
  End Property

 End Class
 Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
  Get
   Return mDelky
  End Get
 End Property
#End Region

#Region "Properties"

 Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
  ' The base adjustments run first, so the two assignments below override anything the base set
  ' for these fields.
  MyBase.UpravLoadParams(LoadParams)
  LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
  ' This replaces the TOP 0 initial-load query set in GetLoadParams, which calls this method
  ' last. The first load therefore reads every row of Poradniky, which the SmallStatic
  ' mode serves from memory.
  LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Poradniky WHERE 1=1"
 End Sub

 Public Property DnuAktivity() As Integer?
  Get
   Return Me("DnuAktivity")
  End Get
  Set(ByVal Value As Integer?)
   ' The column is written only when MenimHodnotuPropertky returns True; every setter below
   ' follows the same pattern, either inline or by returning early.
   If MenimHodnotuPropertky("DnuAktivity", Value) Then _
    Me("DnuAktivity") = Value
  End Set
 End Property

 ''' <summary>
 ''' Short matches the key type of TableBasedCollection(Of clsPoradnik, Short) and the parameter of
 ''' DejPlatnePoradnikyKrome.
 ''' </summary>
 Public ReadOnly Property ID() As Short
  Get
   Return Me("ID")
  End Get
 End Property

 Public Property DojezdnostiMisto() As cz.solrovan.sys.clsDojezdnostiMisto
  Get
   ' Returns Nothing when the indexer yields Nothing; otherwise the stored key is looked up in the
   ' shared clsDojezdnostiMisto collection.
   If Me("IDDojezdnostiMista") Is Nothing Then Return Nothing
   Return TableBasedCollection(Of cz.solrovan.sys.clsDojezdnostiMisto, Short).GetItem(Me("IDDojezdnostiMista"))
  End Get
  Set(ByVal Value As cz.solrovan.sys.clsDojezdnostiMisto)
   ' Unlike the scalar setters, this one skips MenimHodnotuPropertky. Nothing is stored as
   ' DBNull.Value and any other value as its ID.
   If Value Is Nothing Then
    Me("IDDojezdnostiMista") = DBNull.Value
   Else
    Me("IDDojezdnostiMista") = Value.ID
   End If
  End Set
 End Property

 Public Property TypOsoby() As clsTypOsoby
  Get
   If Me("IDTypyOsob") Is Nothing Then Return Nothing
   Return TableBasedCollection(Of clsTypOsoby, Short).GetItem(Me("IDTypyOsob"))
  End Get
  Set(ByVal Value As clsTypOsoby)
   ' Same scheme as DojezdnostiMisto: Nothing becomes DBNull.Value, otherwise the clsTypOsoby ID
   ' is stored.
   If Value Is Nothing Then
    Me("IDTypyOsob") = DBNull.Value
   Else
    Me("IDTypyOsob") = Value.ID
   End If
  End Set
 End Property

 Public Property Konec() As Date
  Get
   Return Me("Konec")
  End Get
  Set(ByVal Value As Date)
   If Not MenimHodnotuPropertky("Konec", Value) Then Return
   Me("Konec") = Value
  End Set
 End Property

 Public Property NastupDo() As Date
  Get
   Return Me("NastupDo")
  End Get
  Set(ByVal Value As Date)
   If Not MenimHodnotuPropertky("NastupDo", Value) Then Return
   Me("NastupDo") = Value
  End Set
 End Property

 Public Property NastupOd() As Date
  Get
   Return Me("NastupOd")
  End Get
  Set(ByVal Value As Date)
   If Not MenimHodnotuPropertky("NastupOd", Value) Then Return
   Me("NastupOd") = Value
  End Set
 End Property

 Public Property Nazev() As String
  Get
   Return Me("Nazev")
  End Get
  Set(ByVal Value As String)
   If Not MenimHodnotuPropertky("Nazev", Value) Then Return
   ' Truncation happens after the guard, so MenimHodnotuPropertky sees the untruncated text; a
   ' 120-character name is stored as its first 100 characters.
   If Value IsNot Nothing Then Value = Left(Value, 100)
   Me("Nazev") = Value
  End Set
 End Property

 Public Property OdjezdDo() As Date
  Get
   Return Me("OdjezdDo")
  End Get
  Set(ByVal Value As Date)
   If Not MenimHodnotuPropertky("OdjezdDo", Value) Then Return
   Me("OdjezdDo") = Value
  End Set
 End Property

 Public Property OdjezdOd() As Date
  Get
   Return Me("OdjezdOd")
  End Get
  Set(ByVal Value As Date)
   If Not MenimHodnotuPropertky("OdjezdOd", Value) Then Return
   Me("OdjezdOd") = Value
  End Set
 End Property

 Public Property PouzeNebydlici() As Boolean
  Get
   Return Me("PouzeNebydlici")
  End Get
  Set(ByVal Value As Boolean)
   If Not MenimHodnotuPropertky("PouzeNebydlici", Value) Then Return
   Me("PouzeNebydlici") = Value
  End Set
 End Property

 Public Property PouzeProBydliciNaJejichLuzko() As Boolean
  Get
   Return Me("PouzeProBydliciNaJejichLuzko")
  End Get
  Set(ByVal Value As Boolean)
   If Not MenimHodnotuPropertky("PouzeProBydliciNaJejichLuzko", Value) Then Return
   Me("PouzeProBydliciNaJejichLuzko") = Value
  End Set
 End Property

 Public Property PovolitPotvrzovaniZajmu() As Boolean
  Get
   Return Me("PovolitPotvrzovaniZajmu")
  End Get
  Set(ByVal Value As Boolean)
   If Not MenimHodnotuPropertky("PovolitPotvrzovaniZajmu", Value) Then Return
   Me("PovolitPotvrzovaniZajmu") = Value
  End Set
 End Property

 Public Property PovolitVyberPokoje() As Boolean
  Get
   Return Me("PovolitVyberPokoje")
  End Get
  Set(ByVal Value As Boolean)
   If Not MenimHodnotuPropertky("PovolitVyberPokoje", Value) Then Return
   Me("PovolitVyberPokoje") = Value
  End Set
 End Property

 Public Property PovolitVyberPrefPokoje() As Boolean
  Get
   Return Me("PovolitVyberPrefPokoje")
  End Get
  Set(ByVal Value As Boolean)
   If Not MenimHodnotuPropertky("PovolitVyberPrefPokoje", Value) Then Return
   Me("PovolitVyberPrefPokoje") = Value
  End Set
 End Property

 Public Property PovolitZmenuKoleje() As Boolean
  Get
   Return Me("PovolitZmenuKoleje")
  End Get
  Set(ByVal Value As Boolean)
   If Not MenimHodnotuPropertky("PovolitZmenuKoleje", Value) Then Return
   Me("PovolitZmenuKoleje") = Value
  End Set
 End Property

 Public Property PovolitZmenuPreferenci() As Boolean
  Get
   Return Me("PovolitZmenuPreferenci")
  End Get
  Set(ByVal Value As Boolean)
   If Not MenimHodnotuPropertky("PovolitZmenuPreferenci", Value) Then Return
   Me("PovolitZmenuPreferenci") = Value
  End Set
 End Property

 Public Property PovolitZruseniPrefPokoje() As Boolean
  Get
   Return Me("PovolitZruseniPrefPokoje")
  End Get
  Set(ByVal Value As Boolean)
   If Not MenimHodnotuPropertky("PovolitZruseniPrefPokoje", Value) Then Return
   Me("PovolitZruseniPrefPokoje") = Value
  End Set
 End Property

 Public Property PristupnyNaWebu() As Boolean
  Get
   Return Me("PristupnyNaWebu")
  End Get
  Set(ByVal Value As Boolean)
   If Not MenimHodnotuPropertky("PristupnyNaWebu", Value) Then Return
   Me("PristupnyNaWebu") = Value
  End Set
 End Property

 Public Property RezervaceSKauci2() As Boolean
  Get
   Return Me("RezervaceSKauci2")
  End Get
  Set(ByVal Value As Boolean)
   If Not MenimHodnotuPropertky("RezervaceSKauci2", Value) Then Return
   Me("RezervaceSKauci2") = Value
  End Set
 End Property

 Public Property VychoziDatumNastupuProWeb() As Date
  Get
   Return Me("VychoziDatumNastupuProWeb")
  End Get
  Set(ByVal Value As Date)
   If Not MenimHodnotuPropertky("VychoziDatumNastupuProWeb", Value) Then Return
   Me("VychoziDatumNastupuProWeb") = Value
  End Set
 End Property

 Public Property VychoziDatumOdjezduProWeb() As Date?
  Get
   Return Me("VychoziDatumOdjezduProWeb")
  End Get
  Set(ByVal Value As Date?)
   If MenimHodnotuPropertky("VychoziDatumOdjezduProWeb", Value) Then _
    Me("VychoziDatumOdjezduProWeb") = Value
  End Set
 End Property

 Public Property Zacatek() As Date
  Get
   Return Me("Zacatek")
  End Get
  Set(ByVal Value As Date)
   If Not MenimHodnotuPropertky("Zacatek", Value) Then Return
   Me("Zacatek") = Value
  End Set
 End Property

 Public Property ZadavatZadostiDo() As Date
  Get
   Return Me("ZadavatZadostiDo")
  End Get
  Set(ByVal Value As Date)
   If Not MenimHodnotuPropertky("ZadavatZadostiDo", Value) Then Return
   Me("ZadavatZadostiDo") = Value
  End Set
 End Property

 Public Property ZadavatZadostiOd() As Date
  Get
   Return Me("ZadavatZadostiOd")
  End Get
  Set(ByVal Value As Date)
   If Not MenimHodnotuPropertky("ZadavatZadostiOd", Value) Then Return
   Me("ZadavatZadostiOd") = Value
  End Set
 End Property

 Public Property ZachovatTypOsoby() As Boolean
  Get
   Return Me("ZachovatTypOsoby")
  End Get
  Set(ByVal Value As Boolean)
   If Not MenimHodnotuPropertky("ZachovatTypOsoby", Value) Then Return
   Me("ZachovatTypOsoby") = Value
  End Set
 End Property

 Public ReadOnly Property Zmeneno() As Date
  Get
   Return Me("Zmeneno")
  End Get
 End Property

 <PopisParametru(102)> Public ReadOnly Property Zmenil() As cz.solrovan.sys.clsUzivatel
  Get
   ' Looks up the user by the key held in the Zmenil column, with no Nothing check.
   Return TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, Short).GetItem(Me("Zmenil"))
  End Get
 End Property

#End Region

 Public ReadOnly Property VolnaLuzka() As vcolPoradnikyVolnaLuzka
  Get
   ' Sdílená tabulka volných lůžek začíná prázdná (WHERE 0=1): řádky pořadníku se napřed načtou.
   colPoradnikyVolnaLuzka.NactiVolnaLuzka(Me)
   ' Returns the rows that belong to this object from the shared free-bed table.
   Return colPoradnikyVolnaLuzka.DejVolnaLuzka(Me)
  End Get
 End Property

 ''' <summary>
 ''' Vrací kolekci žádostí, které již mají alokaci, ale nemají přiřazené pokoje.
 ''' </summary>
 Public ReadOnly Property BezAlokace() As vcolZadosti
  Get
   ' Delegates entirely to colZadosti.UspokojeneZadosti, passing this object.
   Return colZadosti.UspokojeneZadosti(Me)
  End Get
 End Property

 Public ReadOnly Property Rezerva() As Integer
  Get
   ' Sums PocetLuzek over the reserves whose Poradnik is this exact instance (reference comparison
   ' with Is); with no matching reserves Sum yields 0.
   Return (From c As clsPoradnikRezerva In colPoradnikyRezervy.DejVsechnyRezervy Where c.Poradnik Is Me).Sum(Function(c As clsPoradnikRezerva) c.PocetLuzek)
  End Get
 End Property

 Public ReadOnly Property Zadosti() As vcolZadosti
  Get
   ' Builds a new collection on every call, filtered to this ID and excluding requests whose state
   ' code is 'X'.
   Return New vcolZadosti("IDPoradniky=" & clsSQLDatabase.NotNull(Me.ID) & " AND IDkStavyZadosti<>'X'", "DatumPodani")
  End Get
 End Property

 Public Function NovaZadost() As clsZadost
  Dim ZD As clsZadost
  ' The request is only created and initialised here; the caller decides whether to save it.
  ZD = TableBasedCollection(Of clsZadost, Integer).GetNewItem
  ZD.Poradnik = Me
  ' Now includes the time of day, unlike the Today-based defaults in OnNewItem.
  ZD.DatumPodani = Now
  ZD.IDkStavyZadosti = StavyZadosti.Nerozhodnuta
  Return ZD
 End Function

 Public ReadOnly Property Statistika() As List(Of clsPoradnikStatistika)
  Get
   Return mStatistika
  End Get
 End Property

 Public Overrides ReadOnly Property ToStringP() As String
  Get
   ' Unsaved items show a fixed text; saved ones read "Name | start - end", with dates in the
   ' current culture's short format.
   If IsNew Then
    Return Roos.GRS(1295)
   Else
    Return Me.Nazev & " | " & Me.Zacatek.ToShortDateString & " - " & Me.Konec.ToShortDateString
   End If
  End Get
 End Property


 Public Sub PrepocitejBodyZadosti()
  ' Restricts the recalculation to this row; for example, ID 5 gives the filter "P.ID=5".
  Dim FW As String = "P.ID=" & Me.ID
  HotelDB.PrepocitejBodyZadosti(FW)
 End Sub

 Public Sub ObnovStatistiku()
  ' The new list replaces the old one, and raising the notification lets bindings on Statistika
  ' fetch the new instance.
  mStatistika = HotelDB.DejStatistikuPoradniku(Me)
  OnPropertyChanged("Statistika")
 End Sub

 Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
  MyBase.OnPropertyChanged(PropertyName)
 End Sub

 ''' <summary>
 ''' Adds one line, ended with vbCrLf, to the base result for each broken rule tied to the property
 ''' that changed. The Nastup and Odjezd pair checks are skipped when Zacatek and Konec are both
 ''' Date.MinValue, not when their own pair is.
 ''' </summary>
 Protected Overrides Function Validace(ByVal PropertyName As String) As String
  Dim s As String = MyBase.Validace(PropertyName)

  Select Case PropertyName
   Case "Zacatek", "Konec"
    ' Example: Zacatek a day after Konec, with either one set, appends the message. Two unset
    ' (MinValue) dates pass.
    If Me.Zacatek > Me.Konec And Not (Zacatek = Date.MinValue And Konec = Date.MinValue) Then _
     s &= """Začátek"" musí být menší než ""Konec""." & vbCrLf
   Case "NastupOd", "NastupDo"
    If Me.NastupOd > Me.NastupDo And Not (Zacatek = Date.MinValue And Konec = Date.MinValue) Then _
     s &= """Nástup od"" musí být menší než ""Nástup do""." & vbCrLf
   Case "OdjezdOd", "OdjezdDo"
    If Me.OdjezdOd > Me.OdjezdDo And Not (Zacatek = Date.MinValue And Konec = Date.MinValue) Then _
     s &= """Odjezd od"" musí být menší než ""Odjezd do""." & vbCrLf
   Case "VychoziDatumNastupuProWeb"
    ' A MinValue default date is not checked. Otherwise the value must lie within
    ' NastupOd..NastupDo inclusive, and falling outside on either side appends the message.
    If VychoziDatumNastupuProWeb > Date.MinValue AndAlso (VychoziDatumNastupuProWeb < Me.NastupOd Or VychoziDatumNastupuProWeb > Me.NastupDo) Then _
     s &= """Výchozí datum nástupu"" musí bát v intervalu nástupů." & vbCrLf
   Case "VychoziDatumOdjezduProWeb"
    ' When the nullable value is Nothing, the lifted comparison never yields True, so no message
    ' is added.
    If VychoziDatumOdjezduProWeb > Date.MinValue AndAlso ((Me.OdjezdOd > VychoziDatumOdjezduProWeb) Or (Me.OdjezdDo < VychoziDatumOdjezduProWeb)) Then _
     s &= """Výchozí datum odjezdu"" musí bát v intervalu odjezdů." & vbCrLf
  End Select

  Return s
 End Function

 Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
  ' DojezdnostiMisto is not on this list, so it may stay empty; TypOsoby may not.
  Return New String() {"Zacatek", _
   "Konec", _
   "TypOsoby", _
   "Nazev", _
   "ZadavatZadostiDo", _
   "ZadavatZadostiOd"}
 End Function

 ''' <summary>
 ''' Seeds the defaults for a new row through the normal setters, so each value passes
 ''' MenimHodnotuPropertky.
 ''' </summary>
 Protected Overrides Sub OnNewItem()
  MyBase.OnNewItem()

  ' The default travel place is the item with key 1 in the shared collection.
  Me.DojezdnostiMisto = TableBasedCollection(Of cz.solrovan.sys.clsDojezdnostiMisto, Short).GetItem(1)
  Me.PovolitVyberPokoje = False
  Me.PovolitZmenuKoleje = False
  Me.PouzeProBydliciNaJejichLuzko = False
  Me.PovolitZruseniPrefPokoje = False
  Me.PovolitVyberPrefPokoje = False
  Me.ZachovatTypOsoby = False
  Me.PouzeNebydlici = False
  Me.RezervaceSKauci2 = False

  Me.Zacatek = Today
  ' Konec is one day after Zacatek, so the Zacatek/Konec rule in Validace passes for a fresh item;
  ' the Nastup and Odjezd dates stay unset.
  Me.Konec = Today.AddDays(1)
  Me.VychoziDatumNastupuProWeb = Today
  Me.VychoziDatumOdjezduProWeb = Today.AddDays(1)
 End Sub

 ''' <summary>
 ''' Maps the foreign-key columns to the object properties that expose them, so changes to those
 ''' columns are reported under DojezdnostiMisto and TypOsoby; other columns map to themselves.
 ''' </summary>
 Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
  Select Case ColumnName
   Case "IDDojezdnostiMista"
    Return New String() {"DojezdnostiMisto"}
   Case "IDTypyOsob"
    Return New String() {"TypOsoby"}
   Case Else
    Return New String() {ColumnName}
  End Select
 End Function

 Protected Overrides Sub AlterSaveQuery(ByVal SQL As System.Text.StringBuilder)
  ' Appends the stored-procedure call to the end of the save SQL, passing the logged-in user's ID,
  ' so it runs in the same batch as the save.
  SQL.AppendLine("EXECUTE dbo.PrepocetPoradnikyVolnaLuzka " & clsSQLDatabase.NotNull(cz.solrovan.sys.clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID))
 End Sub
End Class

''' <summary>
''' Kolekce poradníků
''' </summary>
Public Class colPoradniky
 Inherits TableBasedCollection(Of clsPoradnik, Short)

 ''' <summary>
 ''' Built once per type over SharedDataTable; every caller of DejVsechnyPoradniky gets this same
 ''' instance.
 ''' </summary>
 Private Shared ReadOnly mMyCollection As New colPoradniky(SharedDataTable)

 Friend Sub New(ByVal Where As String)
  MyBase.New(Where)
 End Sub

 ''' <summary>
 ''' Vrátí kolekci všech poradníků
 ''' </summary>
 Public Shared Function DejVsechnyPoradniky() As colPoradniky
  Return mMyCollection
 End Function

 ''' <summary>
 ''' Vrátí kolekci platných poradníků
 ''' </summary>
 Public Shared Function DejPlatnePoradniky() As colPoradniky
  ' Creates a new collection on each call, filtered by the database server's clock, so rows whose
  ' Konec has already passed are excluded.
  Return New colPoradniky("GETDATE() < Konec")
 End Function


 Public Shared Function DejPlatnePoradnikyKrome(ByVal IDPoradnik As Short) As colPoradniky
  ' Same filter as DejPlatnePoradniky, also leaving out the given ID; the Short parameter limits
  ' the concatenated text to an integer.
  Return New colPoradniky("GETDATE() < Konec AND ID<>" & IDPoradnik)
 End Function

 ''' <summary>
 ''' Used by the shared instance to wrap an existing DataTable instead of querying with a WHERE
 ''' clause.
 ''' </summary>
 Public Sub New(ByVal DT As DataTable)
  MyBase.New(DT)
 End Sub

End Class
