Imports CommonTypes
Imports CommonEnums
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports System.Data
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized

''' <summary>
''' Kolekce pro ubytování
''' </summary>
''' <remarks></remarks>
Public Class colUbytovani
  Inherits TableBasedCollection(Of clsUbytovani, Integer)

#Region "Konstruktory"
  ''' <summary>
  ''' The shared constructor subscribes to ItemChanged on TableBasedCollection(Of clsSluzba,
  ''' Integer), which is shared by every service item. The handler is attached the first time the
  ''' colUbytovani type is used and is never removed. Until then, service date changes trigger no
  ''' recalculation.
  ''' </summary>
  Shared Sub New()
    AddHandler TableBasedCollection(Of clsSluzba, Integer).ItemChanged, AddressOf Sluzba_Changed
  End Sub

  ''' <summary>
  ''' Vrací kolekci ubytování
  ''' </summary>
  ''' <param name="DT">DataTable s ubytováním (tabulka Ubytovani)</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal DT As DataTable)
    MyBase.New(DT)
  End Sub

  ''' <summary>
  ''' Načte kolekci s ubytováním
  ''' </summary>
  ''' <param name="Where">Where podmínka SQL dotazu</param>
  ''' <remarks></remarks>
  Friend Sub New(ByVal Where As String)
    MyBase.New(Where)
  End Sub

  ''' <summary>
  ''' Odchytává změnu sloužby. Pokud jsem změnil počátek nebo konec služby, pak je přepočítána i doba jejího trvání,
  ''' která je použita při výpočtech.
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  ''' <remarks></remarks>
  Private Shared Sub Sluzba_Changed(sender As System.Object, e As cz.solrovan.common.TableBasedCollectionItemChangedEventArgs)
    Dim S As clsSluzba = e.Item
    ' Only a change of Zacatek or Konec matters here, because the service duration used in
    ' calculations comes from these two values. Other property changes on a service are ignored.
    If e.ChangedProperties.Contains("Zacatek") Or e.ChangedProperties.Contains("Konec") Then
      ' A Reset is raised on the owning stay's Sluzby collection rather than a per-item change.
      ' Reset makes listeners reread the whole collection, so every total that depends on
      ' durations is recomputed.
      S.Ubytovani.Sluzby.RaiseCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
    End If
  End Sub

#End Region

#Region "Statické proměnné a funkce"

  ''' <summary>
  ''' Vrací kolekci rezervací a ubytování
  ''' </summary>
  ''' <param name="Pokoj">Pokoj, na kterém je ubytování</param>
  ''' <param name="DatumOd">Počátek ubytování nebo rezervací</param>
  ''' <param name="DatumDo">Datum do, které se má rezervace/ubytování načítat</param>
  ''' <returns></returns>
  ''' <remarks>Vrací kolekci se čtecím zámkem na záznamy Ubytování</remarks>
  Public Shared Function DejUbytovani(ByVal Pokoj As clsPokoj, ByVal DatumOd As Date, ByVal DatumDo As Date) As vcolUbytovani
    Static i As Integer = 0
    i += 1
    ' The counter is shared by all calls in the process and only numbers the debug output.
    Debug.Print("vcolUbytovani Pokoj=" & Pokoj.ToStringP & " Od=" & DatumOd.ToShortDateString & " Do=" & DatumDo.ToShortDateString & " N=" & i)
    Return New vcolUbytovani(Pokoj, DatumOd, DatumDo)
  End Function

  ''' <summary>
  ''' Vrací kolekci rezervací a ubytování na pokoji v daném období
  ''' </summary>
  ''' <param name="Pokoj">Pokoj, na kterém je ubytování</param>
  ''' <param name="DatumOd">Datum, od kterého se má ubytování/rezervace hledat</param>
  ''' <param name="DatumDo">Datum, od kterého se má ubytování/rezervace hledat</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function DejUbytovani2(ByVal Pokoj As clsPokoj, ByVal DatumOd As Date, ByVal DatumDo As Date) As colUbytovani
    ' Overlap test: a stay matches when it starts before DatumDo and ends after DatumOd. A stay
    ' that only touches the boundary is left out, e.g. a stay from 1 to 5 with a period from 5
    ' to 10 gives Konec 5 > 5, which is false. Cancelled stays (Zruseno set) are excluded.
    Return New colUbytovani("IDPokoje=" & clsSQLDatabase.NotNull(Pokoj.ID) & " AND Zruseno IS NULL AND Zacatek <" & clsSQLDatabase.NotNull(DatumDo) & " AND Konec >" & clsSQLDatabase.NotNull(DatumOd) & " ORDER BY Zacatek")
  End Function

  ''' <summary>
  ''' Vrací kolekci ubytování stylem p/x jedna postel/x jedna postel
  ''' </summary>
  ''' <param name="Pokoj">Pokoj, na kterém je ubytování</param>
  ''' <param name="Datum">Datum, od kterého se má ubytování hledat</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function DejUbytovani3(ByVal Pokoj As clsPokoj, ByVal Datum As Date) As colUbytovani
    ' Only records of type 'U' are returned, and the start day itself is shifted by one. For a
    ' stay from 3 to 7, Datum 3 does not match, while Datum 4 through 7 do, including the end
    ' day.
    Return New colUbytovani("IDPokoje=" & clsSQLDatabase.NotNull(Pokoj.ID) & " AND Zruseno IS NULL AND IDkTypyUbytovani = 'U' AND " & clsSQLDatabase.NotNull(Datum) & " BETWEEN DATEADD(DAY, 1, Zacatek) AND Konec")
  End Function
  ''' <summary>
  ''' Vytvoří vcolUbytovani pro danou Zadost
  ''' </summary>
  ''' <param name="Zadost"></param>
  ''' <returns></returns>
  ''' <remarks>Používá typová kolekce</remarks>
  Public Shared Function DejUbytovani(ByVal Zadost As clsZadost) As vcolUbytovani
    Return New vcolUbytovani(Zadost)
  End Function

  ''' <summary>
  ''' Vrati vsechny ubytovani ve vsech zadostech dane osoby a roku
  ''' </summary>   
  ''' <param name="Poradnik"></param>
  ''' <remarks></remarks>
  Public Shared Function NactiUbytovani(ByVal Poradnik As clsPoradnik)
    ' Only stays whose request belongs to this Poradnik are loaded, joined through
    ' Zadosti.IDZadosti, and cancelled stays are excluded. The text selects U.ID and U.Zmeneno.
    Return New colUbytovani("SELECT U.ID, U.Zmeneno FROM Ubytovani U INNER JOIN Zadosti Z ON Z.ID=U.IDZadosti WHERE U.Zruseno IS NULL AND Z.IDPoradniky=" _
       & clsSQLDatabase.NotNull(Poradnik.ID) & " ORDER BY Zacatek")
  End Function

  ''' <summary>
  ''' Načte ubytování/rezervace aktuální pro daný blok a typ osoby
  ''' </summary>
  ''' <param name="Blok">Blok, na kterém je ubytování/rezervace</param>
  ''' <param name="TypOsoby">Typ osoby, která ubytování/rezervaci zažádala</param>
  ''' <param name="DatumOd">Datum, od kterého se má ubytování/rezervace hledat</param>
  ''' <param name="DatumDo">Datum, od kterého se má ubytování/rezervace hledat</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function NactiUbytovani(ByVal Blok As clsBlok, ByVal TypOsoby As clsTypOsoby, ByVal DatumOd As Date, ByVal DatumDo As Date) As colUbytovani
    Debug.Print("Načítám ubytování na bloku " & Blok.ToString & " TypOsoby=" & TypOsoby.ToStringP & " Od=" & DatumOd.ToShortDateString & " Do=" & DatumDo.ToShortDateString)
    ' The block is matched through Blok.Provoz.ID against IDProvozyBlok, not through an ID of
    ' the block itself. The overlap rule is the same as in DejUbytovani2.
    Return New colUbytovani("IDProvozyBlok=" & clsSQLDatabase.NotNull(Blok.Provoz.ID) & " AND IDTypyOsob=" & clsSQLDatabase.NotNull(TypOsoby.ID) & " AND Zacatek<" & clsSQLDatabase.NotNull(DatumDo) & " AND Konec>" & clsSQLDatabase.NotNull(DatumOd) & " AND Zruseno IS NULL ORDER BY Zacatek")
  End Function

  ''' <summary>
  ''' Načte ubytování/rezervace aktuální pro dané bloky a typ osoby
  ''' </summary>
  ''' <param name="BlokyIDs">ID bloků, na kterých je ubytování/rezervace</param>
  ''' <param name="TypOsoby">Typ osoby, která ubytování/rezervaci zažádala</param>
  ''' <param name="DatumOd">Datum, od kterého se má ubytování/rezervace hledat</param>
  ''' <param name="DatumDo">Datum, od kterého se má ubytování/rezervace hledat</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function NactiUbytovani(ByVal BlokyIDs As ObservableCollection(Of Short), ByVal TypOsoby As clsTypOsoby, ByVal DatumOd As Date, ByVal DatumDo As Date) As colUbytovani
    Debug.Print("Načítám ubytování na blocích s ID " & If(BlokyIDs.Count > 0, String.Join(",", BlokyIDs), "") & " TypOsoby=" & TypOsoby.ToStringP & " Od=" & DatumOd.ToShortDateString & " Do=" & DatumDo.ToShortDateString)
    ' An empty BlokyIDs drops the block condition entirely, so all blocks are loaded, not none.
    ' The IDs are Short and are joined unquoted, e.g. "IDProvozyBlok IN (1,2) AND ".
    Return New colUbytovani(If(BlokyIDs.Count > 0, "IDProvozyBlok IN (" & String.Join(",", BlokyIDs) & ") AND ", "") & "IDTypyOsob=" & clsSQLDatabase.NotNull(TypOsoby.ID) & " AND Zacatek<" & clsSQLDatabase.NotNull(DatumDo) & " AND Konec>" & clsSQLDatabase.NotNull(DatumOd) & " AND Zruseno IS NULL ORDER BY Zacatek")
  End Function

  ''' <summary>
  ''' Načte ubytování/rezervace na zadaných pokojích pro daný typ osoby (pro použití v bydlicích pokojích)
  ''' </summary>
  ''' <param name="BlokyIDs">ID bloků, na kterých je ubytování/rezervace</param>
  ''' <param name="TypOsoby">Typ osoby, která ubytování/rezervaci zažádala</param>
  ''' <param name="DatumOd">Datum, od kterého se má ubytování/rezervace hledat</param>
  ''' <param name="DatumDo">Datum, od kterého se má ubytování/rezervace hledat</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function NactiUbytovaniNaPokojichProTypOsoby(ByVal BlokyIDs As ObservableCollection(Of Short), ByVal TypOsoby As clsTypOsoby, ByVal DatumOd As Date, ByVal DatumDo As Date) As colUbytovani
    ' With TypOsoby Nothing there is no room-type restriction. Otherwise only rooms whose
    ' capacity room type is returned by dbo.KdoSmiNaKterePokoje for this type and period are
    ' kept. The stay's own IDTypyOsob is not filtered here. An empty BlokyIDs again means all
    ' blocks.
    Return New colUbytovani(If(BlokyIDs.Count > 0, "IDProvozyBlok IN (" & String.Join(",", BlokyIDs) & ") AND ", "") & If(TypOsoby Is Nothing, "",
                            ("IDPokoje IN (SELECT P.ID FROM Pokoje P INNER JOIN Kapacity K ON K.ID=P.IDKapacity WHERE K.IDTypyPokoju IN(SELECT IDTypyPokoju FROM dbo.KdoSmiNaKterePokoje(" _
                             & clsSQLDatabase.NotNull(TypOsoby.ID) & "," & clsSQLDatabase.NotNull(DatumOd) & "," & clsSQLDatabase.NotNull(DatumDo) & "))) AND ")) _
                            & " Zacatek<" & clsSQLDatabase.NotNull(DatumDo) & " AND Konec>" & clsSQLDatabase.NotNull(DatumOd) & " AND Zruseno IS NULL ORDER BY Zacatek")
  End Function

  ''' <summary>
  ''' Načte ubytování/rezervace aktuální pro daný blok
  ''' </summary>
  ''' <param name="Blok">Blok, na kterém je ubytování/rezervace</param>
  ''' <param name="DatumOd">Datum, od kterého se má ubytování/rezervace hledat</param>
  ''' <param name="DatumDo">Datum, od kterého se má ubytování/rezervace hledat</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function NactiUbytovani(ByVal Blok As clsBlok, ByVal DatumOd As Date, ByVal DatumDo As Date) As colUbytovani
    Debug.Print("Načítám ubytování na bloku " & Blok.ToString & " Od=" & DatumOd.ToShortDateString & " Do=" & DatumDo.ToShortDateString)
    Return New colUbytovani("IDProvozyBlok=" & clsSQLDatabase.NotNull(Blok.Provoz.ID) & " AND Zacatek<" & clsSQLDatabase.NotNull(DatumDo) & " AND Konec>" & clsSQLDatabase.NotNull(DatumOd) & " AND Zruseno IS NULL ORDER BY Zacatek")
  End Function

  ''' <summary>
  ''' Načte ubytování/rezervace aktuální pro dané bloky
  ''' </summary>
  ''' <param name="BlokyIDs">ID bloků, na kterých je ubytování/rezervace</param>
  ''' <param name="DatumOd">Datum, od kterého se má ubytování/rezervace hledat</param>
  ''' <param name="DatumDo">Datum, od kterého se má ubytování/rezervace hledat</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function NactiUbytovani(ByVal BlokyIDs As ObservableCollection(Of Short), ByVal DatumOd As Date, ByVal DatumDo As Date) As colUbytovani
    Debug.Print("Načítám ubytování na blocích s ID " & If(BlokyIDs.Count > 0, String.Join(",", BlokyIDs), "") & " Od=" & DatumOd.ToShortDateString & " Do=" & DatumDo.ToShortDateString)
    ' The same empty-list rule applies: with no block IDs, stays on all blocks overlapping the
    ' period are returned.
    Return New colUbytovani((If(BlokyIDs.Count > 0, "IDProvozyBlok IN (" & String.Join(",", BlokyIDs) & ") AND ", "")) & "Zacatek<" & clsSQLDatabase.NotNull(DatumDo) & " AND Konec>" & clsSQLDatabase.NotNull(DatumOd) & " AND Zruseno IS NULL ORDER BY Zacatek")
  End Function

  ''' <summary>
  ''' Načte ubytování v rozsahu zadané žádosti
  ''' </summary>
  ''' <param name="Zadost"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function NactiUbytovani(ByVal Zadost As clsZadost) As colUbytovani
    ' Every non-cancelled stay of the request is loaded, with no date limit and no ordering.
    Return New colUbytovani("IDZadosti=" & clsSQLDatabase.NotNull(Zadost.ID) & " AND Zruseno IS NULL")
  End Function

  ''' <summary>
  ''' Načte ubytování pro danou podmínku
  ''' </summary>
  ''' <param name="Where">SQL podmínka</param>
  ''' <returns></returns>
  ''' <remarks>Pokud ptám na load relation Ubytovani - Penale, pak Ubytovani musí mít ID >0, jinak vrací vždy chybu</remarks>
  Public Shared Function NactiUbytovani(ByVal Where As String) As colUbytovani
    ' The Where text is passed on unchanged to the collection constructor.
    Return New colUbytovani(Where)
  End Function

  ''' <summary>
  ''' Načte IDs ubytování z textu ubytování stylem x,y,z
  ''' </summary>
  ''' <param name="IDs"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function VratIDsUbytovani(ByVal IDs As String) As List(Of Integer)
    Return HotelDB.VratIDsUbytovani(IDs)
  End Function

  ''' <summary>
  ''' Načte IDs rezervací
  ''' </summary>
  ''' <param name="IDs"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function VratIDsRezervaci(ByVal IDs As String) As List(Of Integer)
    Return HotelDB.VratIDsRezervaci(IDs)
  End Function
#Region "Hromadné operace s ubytováním"
  ''' <summary>
  ''' Vloží penále všem ubytovaným za překročenou dobu splatnosti
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared Sub VlozPenale(ByVal Log As cz.solrovan.sys.clsUlohaProvedena)
    Try
      ' The penalty is inserted only when the parameter exists and its Hodnota evaluates to
      ' True. A missing or false parameter raises an exception so that the failure is recorded
      ' in the task log like any other.
      If clsParametr.Hotel.PenaleZaOpozdenouPlatbu IsNot Nothing AndAlso clsParametr.Hotel.PenaleZaOpozdenouPlatbu.Hodnota Then
        Call cz.solrovan.hotel.HotelDB.VlozPenale(Log.UlohaLogy.ID)
      Else
        Throw New Exception("V parametrech není zadán typ služby, který se má vložit jako penále")
      End If
    Catch ex As Exception
      ' Status is incremented once per failure. The exception is not rethrown, so the caller
      ' learns of the failure only through Log.
      Log.Status += 1
      Log.VlozZaznam("Nastala výjimka v úloze: " & vbCrLf)
      ' The inner exception is used when present, otherwise the exception itself. Only its stack
      ' trace is written.
      Log.VlozZaznam(If(ex.InnerException, ex).StackTrace)
    End Try
  End Sub

  ''' <summary>
  ''' Dokonfiguruje inkaso pohledávek pro bydlící pro následující období
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared Sub DoInkasPohledavkyBydlicichIDalsiMesic(ByVal Log As clsUlohaProvedena)
    Try
      Call cz.solrovan.hotel.HotelDB.DoInkasPohledavkyBydlicichIDalsiMesic(Log.UlohaLogy.ID)
    Catch ex As Exception
      ' Failures are swallowed here as well. Log.Status and the log entries are the only trace
      ' of them.
      Log.Status += 1
      Log.VlozZaznam("Nastala výjimka v úloze: " & vbCrLf)
      Log.VlozZaznam(If(ex.InnerException, ex).StackTrace)
    End Try
  End Sub
  ''' <summary>
  ''' Vyúčtuje ty ubytování, která již nemají navazující ubytování, dojde-li k žádosti
  ''' o uvolnění kauce
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared Sub VyuctovaniDriveKoncicichUbytovaniSNavazujicim(ByVal Log As clsUlohaProvedena)
    Try
      Call cz.solrovan.hotel.HotelDB.VyuctovaniDriveKoncicichUbytovaniSNavazujicim(Log.UlohaLogy.ID)
    Catch ex As Exception
      Log.Status += 1
      Log.VlozZaznam("Nastala výjimka v úloze: " & vbCrLf)
      Log.VlozZaznam(If(ex.InnerException, ex).StackTrace)
    End Try
  End Sub
  ''' <summary>
  ''' Odstraní ubytování ze skupiny
  ''' </summary>
  ''' <param name="Skupina"></param>
  ''' <param name="UbytovaniIDs"></param>
  ''' <remarks></remarks>
  Public Shared Sub HromadneOdstranUbytovaniVeSkupine(ByVal Skupina As clsSkupina, ByVal UbytovaniIDs As List(Of Integer))
    ' Unlike the other bulk operations, this one passes the list to HotelDB without checking for
    ' Nothing or an empty list.
    Call cz.solrovan.hotel.HotelDB.OdstranitUbytovaniVeSkupineHromadne(Skupina, UbytovaniIDs)
  End Sub
#End Region
  ''' <summary>
  ''' Vrací kolekci ubytování aktuální pro dnešní den
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks>Žebříček je do zítřka</remarks>
  Public Shared Function AktualniUbytovani() As vcolUbytovani
    ' These Static locals exist once per process. Every caller gets the same vcolUbytovani
    ' instance. The window runs from yesterday to tomorrow, e.g. on 10 March it is 9 March to 11
    ' March.
    Static Kolekce As vcolUbytovani = New vcolUbytovani(Today.AddDays(-1), Today.AddDays(1))
    Static DatumNacteni As Date = Today
    ' The date is compared only when this function is called. After midnight the collection
    ' keeps the old window until the next call.
    If DatumNacteni <> Today Then
      DatumNacteni = Today
      ' The period of the existing instance is shifted instead of creating a new one. Code that
      ' already holds a reference to the collection therefore sees the new window too.
      Kolekce.ZmenObdobi(Today.AddDays(-1), Today.AddDays(1))
    End If
    Return Kolekce
  End Function

  ''' <summary>
  ''' Vrací kolekci ubytování aktuální pro dnešní den
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks>Žebříček je do zítřka</remarks>
  Public Shared Function AktualniUbytovaniProCteni() As vcolUbytovani
    ' The block list from clsOpravneniProvozy.DejBlokyCteniKomplet is passed only at
    ' construction, on the first call. The daily update below changes only the period.
    Static Kolekce As vcolUbytovani = New vcolUbytovani(Today.AddDays(-1), Today.AddDays(1), clsOpravneniProvozy.DejBlokyCteniKomplet)
    Static DatumNacteni As Date = Today
    If DatumNacteni <> Today Then
      DatumNacteni = Today
      Kolekce.ZmenObdobi(Today.AddDays(-1), Today.AddDays(1))
    End If
    Return Kolekce
  End Function

  ''' <summary>
  ''' Hromadně ubytuje rezervace
  ''' </summary>
  ''' <param name="RezervaceIDs"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function HromadneUbytujRezervace(ByVal RezervaceIDs As String) As Boolean
    ' A null or empty ID list returns True without touching the database. An empty selection
    ' therefore counts as success. All of the following bulk functions that take an ID string
    ' follow the same rule.
    If Not String.IsNullOrEmpty(RezervaceIDs) Then Return HotelDB.HromadneUbytujRezervace(RezervaceIDs) Else Return True
  End Function

  ''' <summary>
  ''' Hromadně zruší rezervace
  ''' </summary>
  ''' <param name="RezervaceIDs"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function HromadneZrusRezervace(ByVal RezervaceIDs As String) As Boolean
    If Not String.IsNullOrEmpty(RezervaceIDs) Then Return HotelDB.HromadneZrusRezervace(RezervaceIDs) Else Return True
  End Function
  ''' <summary>
  ''' Hromadně změní typ osoby pro rezervaci
  ''' </summary>
  ''' <param name="RezervaceIDs"></param>
  ''' <param name="TypOsoby"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function HromadneZmenTypOsoby(ByVal RezervaceIDs As String, TypOsoby As clsTypOsoby) As Boolean
    If Not String.IsNullOrEmpty(RezervaceIDs) Then Return HotelDB.HromadneZmenTypOsoby(RezervaceIDs, TypOsoby) Else Return True
  End Function
  ''' <summary>
  ''' Hromadně předepíše ubytovací kauci podle zadaných parametrů
  ''' </summary>
  ''' <param name="RezervaceIDs"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function HromadnePredepisUbytovaciKauci(ByVal RezervaceIDs As String) As Boolean
    ' The hotel parameters KauceMaxPocetDni and KauceProcenta are read at call time. Services
    ' are not included and nothing is collected, because ZahrnoutSluzby and Inkasovat are both
    ' False.
    If Not String.IsNullOrEmpty(RezervaceIDs) Then Return HotelDB.HromadnePredepisUbytovaciKauci(RezervaceIDs, clsParametr.Hotel.KauceMaxPocetDni.Hodnota, clsParametr.Hotel.KauceProcenta.Hodnota, False, False) Else Return True
  End Function
  ''' <summary>
  ''' Hromadně předepíše ubytovací kauci
  ''' </summary>
  ''' <param name="RezervaceIDs"></param>
  ''' <param name="MaxPocetDni"></param>
  ''' <param name="Procenta"></param>
  ''' <param name="ZahrnoutSluzby"></param>
  ''' <param name="Inkasovat"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function HromadnePredepisUbytovaciKauci(ByVal RezervaceIDs As String, ByVal MaxPocetDni As Integer, Procenta As Decimal, ZahrnoutSluzby As Boolean, Inkasovat As Boolean) As Boolean
    If Not String.IsNullOrEmpty(RezervaceIDs) Then Return HotelDB.HromadnePredepisUbytovaciKauci(RezervaceIDs, MaxPocetDni, Procenta, ZahrnoutSluzby, Inkasovat) Else Return True
  End Function

  ''' <summary>
  ''' Hromadně předepíše rezervační kauci
  ''' </summary>
  ''' <param name="RezervaceIDs"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function HromadnePredepisRezervacniKauci(ByVal RezervaceIDs As String) As Boolean
    If Not String.IsNullOrEmpty(RezervaceIDs) Then Return HotelDB.HromadnePredepisRezervacniKauci(RezervaceIDs) Else Return True
  End Function
  ''' <summary>
  ''' Hromadně uvolní rezervační kauci
  ''' </summary>
  ''' <param name="RezervaceIDs"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function HromadneVratRezervacniKauciNaKonto(ByVal RezervaceIDs As String) As Boolean
    If Not String.IsNullOrEmpty(RezervaceIDs) Then Return HotelDB.HromadneVratRezervacniKauciNaKonto(RezervaceIDs) Else Return True
  End Function
  ''' <summary>
  ''' Použije rezervační kauci jako ubytovací
  ''' </summary>
  ''' <param name="RezervaceIDs"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function UhradRezerKauciZUbytovaci(ByVal RezervaceIDs As String) As Boolean
    If Not String.IsNullOrEmpty(RezervaceIDs) Then Return HotelDB.UhradRezerKauciZUbytovaci(RezervaceIDs) Else Return True
  End Function
  ''' <summary>
  ''' Promine zůstatky na kontech za zadané rezervace
  ''' </summary>
  ''' <param name="RezervaceIDs"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function HromadnePropadnutiZustatkuNaKonte(ByVal RezervaceIDs As String) As Boolean
    If Not String.IsNullOrEmpty(RezervaceIDs) Then Return HotelDB.HromadnePropadnutiZustatkuNaKonte(RezervaceIDs) Else Return True
  End Function
  ''' <summary>
  ''' Hromadně propadne rezervační kauce
  ''' </summary>
  ''' <param name="RezervaceIDs"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function HromadnePropadnutiRezervacniKauce(ByVal RezervaceIDs As String) As Boolean
    If Not String.IsNullOrEmpty(RezervaceIDs) Then Return HotelDB.HromadnePropadnutiRezervacniKauce(RezervaceIDs) Else Return True
  End Function
  ''' <summary>
  ''' Hromadně vrátí přeplatek inkasem na další účet
  ''' </summary>
  ''' <param name="RezervaceIDs"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function HromadneVratPreplatekNaUcetInkasem(ByVal RezervaceIDs As String, ByVal Splatnost As Date) As Boolean
    If Not String.IsNullOrEmpty(RezervaceIDs) Then Return HotelDB.HromadneVratitPreplatekNaUcetInkasem(RezervaceIDs, Splatnost) Else Return True
  End Function
  ''' <summary>
  ''' Hromadně uvolní ubytovací kauci
  ''' </summary>
  ''' <param name="UbytovaniIDs"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function HromadneVratUbytovaciKauciNaKonto(ByVal UbytovaniIDs As String) As Boolean
    ' This call takes stay IDs, not reservation IDs like the functions above it.
    If Not String.IsNullOrEmpty(UbytovaniIDs) Then Return HotelDB.HromadneVratUbytovaciKauciNaKonto(UbytovaniIDs) Else Return True
  End Function

  ''' <summary>
  ''' Hromadně odhlásí vyúčtování ubytování ve stavu čerpán
  ''' </summary>
  ''' <param name="UbytovaniIDs"></param>
  ''' <param name="Parametry"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function HromadneOdhlaseniVyuctovani(ByVal UbytovaniIDs As String, ByVal Parametry As HotelDB.ParametryHromadnehoOdhlaseniVyuctovani) As Boolean
    If Not String.IsNullOrEmpty(UbytovaniIDs) Then Return HotelDB.HromadneOdhlaseniVyuctovani(UbytovaniIDs, Parametry) Else Return True
  End Function
  ''' <summary>
  ''' Vyúčtuje (odhlásí) ubytování
  ''' </summary>
  ''' <param name="Where">Where podmínka</param>
  ''' <param name="Datum">Datum do kterého se má vyúčtovat</param>
  ''' <param name="Parametry">Parametry pro vyúčtování</param>
  ''' <remarks></remarks>
  Public Shared Sub VyuctujDo(ByVal Where As String, ByVal Datum As Date, ByVal Parametry As HotelDB.ParametryVyuctovani)
    HotelDB.VyuctujUbytovani(Where, Datum, Parametry)
  End Sub

  ''' <summary>
  ''' Vyúčtuje (odhlásí) ubytování do zadaného data
  ''' </summary>
  ''' <param name="Where">Where podmínka</param>
  ''' <param name="Datum">Datum, do kterého se má vyúčtovat</param>
  ''' <param name="NacitatZpet">Při True spojí výsledný SQL pro zápis a výchozí kolekci</param>
  ''' <remarks>Default: splatneihned, zesplatnivse a IgnorovatCerpatel True, RecalculateVDobeOdhlasovani True</remarks>
  Public Shared Sub VyuctujDo(ByVal Where As String, ByVal Datum As Date, ByVal NacitatZpet As Boolean)
    ' Only MergeResultsBack is set. All other fields keep the defaults of ParametryVyuctovani.
    VyuctujDo(Where, Datum, New HotelDB.ParametryVyuctovani With {.MergeResultsBack = NacitatZpet})
  End Sub

  ''' <summary>
  ''' Vyúčtuje (odhlásí) ubytování do zadaného data
  ''' </summary>
  ''' <param name="Where">Where podmínka</param>
  ''' <param name="Datum">Datum, od kterého se má vyúčtovat</param>
  ''' <remarks>Default: splatneihned, zesplatnivse a IgnorovatCerpatel True, RecalculateVDobeOdhlasovani True</remarks>
  Public Shared Sub VyuctujDo(ByVal Where As String, ByVal Datum As Date)
    ' The merge back into the source collection is switched on by default.
    VyuctujDo(Where, Datum, True)
  End Sub

  ''' <summary>
  ''' Hromadne vyuctovani ubytovacich kauci, vyuctovava ubytovani u kterych nenvazuje ubytovani nebo
  ''' jejichz dalsi navazujici je vese slude koncici a nema jiz zadnu dalsi. Metoda spusti vyuctovani
  ''' ubytovani a jeho navazujicich a klidove nsledujicich.
  ''' </summary>
  ''' <param name="Where">Where podmínka, která svazuje výchozí kolekci</param>
  ''' <param name="KonciciDo">Datum, do kterého jsou vybíráni koncíci, jejich vyúčtováním začíná celý proces hromadného vyúčtování</param>
  ''' <param name="NevracetPriNenavazujiciRezervaciVBudoucnu">True - Pokud nabýdcí ubytování má navazující rezervaci v budoucnu, nastaví se u této rezervace automaticky nevracet kauci a nechá se na rezervaci s návizností. False - vrací se u každého zvlášť.</param>
  ''' <param name="DoplnujiciPodminka">Podmínka, která se připojí k podmínkám pro vyúčtování. Syntax "AND xxxxx = yyyyy AND ......"</param>
  ''' <remarks></remarks>
  Public Shared Sub HromVyuctVratUbytovaciKauci(ByVal Where As String, ByVal KonciciDo As Date, ByVal NevracetPriNenavazujiciRezervaciVBudoucnu As Boolean, ByVal DoplnujiciPodminka As String)
    HotelDB.HromadneVyuctovaniVratUbytovaciKauci(Where, KonciciDo, NevracetPriNenavazujiciRezervaciVBudoucnu, DoplnujiciPodminka)
  End Sub
  ''' <summary>
  ''' Zruší ubytování hromadně
  ''' </summary>
  ''' <param name="UbytovaniIDs">ID ubytování oddělené ","</param>
  ''' <remarks></remarks>
  Public Shared Sub ZrusUbytovaniHromadne(ByVal UbytovaniIDs As ObservableCollection(Of Integer))
    ' Nothing or an empty collection means no database call and no error.
    If UbytovaniIDs IsNot Nothing AndAlso UbytovaniIDs.Count > 0 Then HotelDB.ZrusUbytovaniHromadne(UbytovaniIDs)
  End Sub

  ''' <summary>
  ''' Zruší vyúčtování
  ''' </summary>
  ''' <param name="Where">Where podmínka</param>
  ''' <remarks></remarks>
  Public Shared Sub ZrusVyuctovani(ByVal Where As String)
    HotelDB.ZrusVyuctovaniUbytovani(Where)
  End Sub

  ''' <summary>
  ''' Zmení ubytování stav na "Ubytován"
  ''' </summary>
  ''' <param name="Where">Podmínka pro ubytování</param>
  ''' <remarks></remarks>
  Public Shared Sub ZmenStavNaUbytovani(ByVal Where As String)
    ' Automatic services are inserted by default when the status changes to checked in.
    HotelDB.ZmenStavUbytovaniNaUbytovan(Where, True)
  End Sub

  ''' <summary>
  ''' Zmení ubytování stav na "Ubytován"
  ''' </summary>
  ''' <param name="Where">Podmínka pro ubytování</param>
  ''' <remarks></remarks>
  Public Shared Sub ZmenStavNaUbytovani(ByVal Where As String, ByVal VkladatAutomatickeSluzby As Boolean)
    HotelDB.ZmenStavUbytovaniNaUbytovan(Where, VkladatAutomatickeSluzby)
  End Sub

  ''' <summary>
  ''' Odhlásí ubytování
  ''' </summary>
  ''' <param name="Where">Podmínka pro ubytování</param>
  ''' <remarks></remarks>
  Public Shared Sub ZmenStavNaOdhlasen(ByVal Where As String)
    ' clsGlobalTools.MaxDate is passed as the check-out date. The amounts become due at once
    ' (SplatneIhned) and all remaining items are made due (ZesplatnitVse).
    HotelDB.OdhlasUbytovani(Where, clsGlobalTools.MaxDate, New HotelDB.ParametryVyuctovani With {.SplatneIhned = True, .ZesplatnitVse = True})
  End Sub

  ''' <summary>
  ''' Posun kauce v čase a zároveň zabezpečuje posun samotné kauce a posun fakturací za služby
  ''' </summary>
  ''' <param name="Where">Podmínka, která určuje Ubytování</param>
  ''' <param name="Datum">Datum, na které se má přesunout kauce</param>
  ''' <remarks></remarks>
  Public Shared Sub PosunZacatekUbytovani(ByVal Where As String, ByVal Datum As Date)
    HotelDB.PosunZacatekUbytovani(Where, Datum)
  End Sub

  ''' <summary>
  ''' Nastaví posun konce ubytování
  ''' </summary>
  ''' <param name="Where">Podmínka, která určuje Ubytování</param>
  ''' <param name="Datum">Datum, na které se má přesunout konec ubytování</param>
  ''' <remarks></remarks>
  Public Shared Sub PosunKonecUbytovani(ByVal Where As String, ByVal Datum As Date)
    HotelDB.PosunKonecUbytovani(Where, Datum)
  End Sub

  ''' <summary>
  ''' Využdá pro nastavení nového klienta z vcolUbytovani
  ''' </summary>
  ''' <param name="Where">Podmínka</param>
  ''' <remarks></remarks>
  Public Shared Sub NastavKlienta(ByVal Where As String, ByVal NovyKlient As clsKlient)
    HotelDB.NastavKlienta(Where, NovyKlient)
  End Sub

  ''' <summary>
  ''' Nastaví nového platce
  ''' </summary>
  ''' <param name="Where">Podmínka</param>
  ''' <returns>0 nebo IdPoradniky</returns>
  ''' <remarks>Nulu vráci tehdy, když je na kauci přeplatek. Pak se vrací jako IdPoradniky, abych předešel nové čtení. Pokud je objekt Platce dáván do Ubytování, jsou nulovány veškeré pohledávky, které platily za její provedení. Předpokládaný scénář je: Ubytování má pohledávku na Kauci, pro kterou nastane jinak Platce. Pak všechny přeplatky na Kauci jsou vráceny s inkasní pohledávkou pro předešlého Platce. Poté změním Platce. Do ceny za ubytování se započte kauce a pohledávka nového Platce se vynuluje.</remarks>
  Public Shared Function NastavPlatce(ByVal Where As String, ByVal NovyPlatce As clsKlient) As Integer
    Return HotelDB.NastavPlatce(Where, NovyPlatce)
  End Function

  ''' <summary>
  ''' Zruší Odhlášení ubytování
  ''' </summary>
  ''' <param name="Where">Podmínka</param>
  ''' <remarks></remarks>
  Public Shared Sub ZrusOdhlaseni(ByVal Where As String)
    HotelDB.ZrusOdhlaseni(Where)
  End Sub
  ''' <summary>
  ''' Zruší Přihlasení ubytování
  ''' </summary>
  ''' <param name="Where">Podmínka</param>
  ''' <remarks></remarks>
  Public Shared Sub ZrusPrihlaseni(ByVal Where As String)
    HotelDB.ZrusPrihlaseni(Where)
  End Sub
#End Region

End Class
