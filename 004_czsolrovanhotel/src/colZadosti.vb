' Manages the requests kept in the Zadosti table of the "Hotel" database for a clsPoradnik.
' colZadosti loads them, either from a query result or from SQL text handed to its base
' collection. Its shared methods take the owning clsPoradnik and a batch of request IDs collected
' in an ObservableCollection, and pass them to HotelDB, which performs each change. vcolZadosti is
' a view-based collection over the same requests, filtered by clsPoradnik, state code or client.
' Neither class holds shared fields, so each call stands alone.
Imports cz.solrovan.common

''' <summary>
''' Table-based collection of clsZadost items keyed by their Integer ID.
''' </summary>
Public Class colZadosti
    Inherits common.TableBasedCollection(Of clsZadost, Integer)
    ''' <summary>
    ''' The text is handed unchanged to the base class; ZadostiKlientaKrome passes a complete SELECT
    ''' statement here, not just a condition.
    ''' </summary>
    Friend Sub New(Where As String)
        MyBase.New(Where)
    End Sub
	''' <summary>
	''' Runs SELECT * for the poradnik's ID on the "Hotel" database and builds the collection from
	''' that query's result, so every column of each matching row is loaded.
	''' </summary>
	Public Shared Function DejZadosti(Poradnik As clsPoradnik) As colZadosti
		Return New colZadosti(clsSQLDatabase.GetDatabase("Hotel").SQL( _
			"SELECT * FROM Zadosti WHERE IDPoradniky=" & clsSQLDatabase.NotNull(Poradnik.ID)))
	End Function
    ''' <summary>
    ''' Looks the clsPoradnik up by its Short ID in its TableBasedCollection and returns that
    ''' poradnik's Zadosti. Any exception on the way is logged and Nothing is returned, so callers
    ''' must check for Nothing.
    ''' </summary>
    Public Shared Function DejZadostiPoradniku(ID As Short) As vcolZadosti
        Try
			Return TableBasedCollection(Of clsPoradnik, Short).GetItem(ID).Zadosti
		Catch ex As Exception
			clsLogError.LogError(ex)
			Return Nothing
		End Try
    End Function
	''' <summary>
	''' Each transition method's name gives a source state, then a target state. The source goes to
	''' HotelDB as a StavyZadosti value, and the HotelDB method called sets the target. For example,
	''' NerozhodnuteNaZamitnute calls ZadostiNaZamitnute with StavyZadosti.Nerozhodnuta. Only
	''' targets Zamitnute and Zrusene carry a Poznamka.
	''' </summary>
	Public Shared Sub NerozhodnuteNaPredbezneUspokojene(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer))
		HotelDB.ZadostiNaPredbezneUspokojene(Poradnik, ZadostiIDs, StavyZadosti.Nerozhodnuta)
	End Sub
	Public Shared Sub NerozhodnuteNaZamitnute(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer), Poznamka As String)
		HotelDB.ZadostiNaZamitnute(Poradnik, ZadostiIDs, StavyZadosti.Nerozhodnuta, Poznamka)
	End Sub
	Public Shared Sub NerozhodnuteNaZrusene(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer), Poznamka As String)
		HotelDB.ZadostiNaZrusene(Poradnik, ZadostiIDs, StavyZadosti.Nerozhodnuta, Poznamka)
	End Sub

	Public Shared Sub PredbezneUspokojeneNaNerozhodnute(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer))
		HotelDB.ZadostiNaNerozhodnute(Poradnik, ZadostiIDs, StavyZadosti.PredbezneUspokojena)
	End Sub
	''' <summary>
	''' The only method here that leads to ZadostiNaUspokojene, so in this class a request reaches
	''' Uspokojene only from PredbezneUspokojene.
	''' </summary>
	Public Shared Sub PredbezneUspokojeneNaUspokojene(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer))
		HotelDB.ZadostiNaUspokojene(Poradnik, ZadostiIDs, StavyZadosti.PredbezneUspokojena)
	End Sub
	Public Shared Sub PredbezneUspokojeneNaZrusene(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer), Poznamka As String)
		HotelDB.ZadostiNaZrusene(Poradnik, ZadostiIDs, StavyZadosti.PredbezneUspokojena, Poznamka)
	End Sub

	Public Shared Sub UspokojeneNaNerozhodnute(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer))
		HotelDB.ZadostiNaNerozhodnute(Poradnik, ZadostiIDs, StavyZadosti.Uspokojena)
	End Sub
	Public Shared Sub UspokojeneNaZamitnute(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer), Poznamka As String)
		HotelDB.ZadostiNaZamitnute(Poradnik, ZadostiIDs, StavyZadosti.Uspokojena, Poznamka)
	End Sub
	Public Shared Sub UspokojeneNaZrusene(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer), Poznamka As String)
		HotelDB.ZadostiNaZrusene(Poradnik, ZadostiIDs, StavyZadosti.Uspokojena, Poznamka)
	End Sub

	Public Shared Sub ZamitnuteNaNerozhodnute(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer))
		HotelDB.ZadostiNaNerozhodnute(Poradnik, ZadostiIDs, StavyZadosti.Zamitnuta)
	End Sub
	Public Shared Sub ZamitnuteNaPredbezneUspokojene(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer))
		HotelDB.ZadostiNaPredbezneUspokojene(Poradnik, ZadostiIDs, StavyZadosti.Zamitnuta)
	End Sub
	Public Shared Sub ZamitnuteNaZrusene(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer), Poznamka As String)
		HotelDB.ZadostiNaZrusene(Poradnik, ZadostiIDs, StavyZadosti.Zamitnuta, Poznamka)
	End Sub
	''' <summary>
	''' The plan, note, poradnik and type setters pass the Poradnik and the ID batch to HotelDB
	''' together with the new value. ZrusPlanOd and ZrusPlanDo take no value.
	''' </summary>
	Public Shared Sub NastavitPlanOd(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer), PlanOd As Date)
		HotelDB.ZadostiNastavPlanOd(Poradnik, ZadostiIDs, PlanOd)
	End Sub
	Public Shared Sub NastavitPlanDo(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer), PlanDo As Date)
		HotelDB.ZadostiNastavPlanDo(Poradnik, ZadostiIDs, PlanDo)
	End Sub
	Public Shared Sub ZrusPlanOd(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer))
		HotelDB.ZadostiZrusPlanOd(Poradnik, ZadostiIDs)
	End Sub
	Public Shared Sub ZrusPlanDo(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer))
		HotelDB.ZadostiZrusPlanDo(Poradnik, ZadostiIDs)
	End Sub
	Public Shared Sub NastavitPoznamku(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer), Poznamka As String)
		HotelDB.ZadostiNastavPoznamku(Poradnik, ZadostiIDs, Poznamka)
	End Sub
	Public Shared Sub ZmenPoradnik(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer), IDPoradnik As Short)
		HotelDB.ZadostiZmenPoradnik(Poradnik, ZadostiIDs, IDPoradnik)
	End Sub
	Public Shared Sub NastavTypOsoby(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer), IDTypOsoby As Short)
		HotelDB.ZadostiNastavTypOsoby(Poradnik, ZadostiIDs, IDTypOsoby)
	End Sub
	Public Shared Sub NastavTypBonusu(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer), IDTypBonusu As Short)
		HotelDB.ZadostiNastavTypBonusu(Poradnik, ZadostiIDs, IDTypBonusu)
	End Sub
	Public Shared Sub ZrusTypBonusu(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer), IDTypBonusu As Short)
		HotelDB.ZadostiZrusTypBonusu(Poradnik, ZadostiIDs, IDTypBonusu)
	End Sub
	''' <summary>
	''' Unlike ZrusTypBonusu, this takes no ID list; only the Poradnik and the bonus type reach
	''' HotelDB.
	''' </summary>
	Public Shared Sub VymazatBonusVsem(Poradnik As clsPoradnik, IDTypBonusu As Short)
		HotelDB.ZadostiVymazatBonusVsem(Poradnik, IDTypBonusu)
	End Sub
    ''' <summary>
    ''' The three deposit methods pass the Kauce amount with the ID batch to their HotelDB
    ''' counterparts.
    ''' </summary>
    Public Shared Sub PredepsatRezerKauci(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer), Kauce As Decimal)
        HotelDB.ZadostiPredepsatRezerKauci(Poradnik, ZadostiIDs, Kauce)
    End Sub
	Public Shared Sub PredepsatRezerKauciZUbyt(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer), Kauce As Decimal)
        HotelDB.ZadostiPredepsatRezerKauciZUbyt(Poradnik, ZadostiIDs, Kauce)
    End Sub
	Public Shared Sub PrevestUbytKauciNaRezervacni(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer), Kauce As Decimal)
		HotelDB.PrevestUbytKauciNaRezervacni(Poradnik, ZadostiIDs, Kauce)
	End Sub
    Public Shared Sub AlokovatLuzkoUspokojenym(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer))
        HotelDB.AlokovatLuzkoUspokojenymZadostem(Poradnik, ZadostiIDs)
	End Sub
	Public Shared Sub ZrusitRezervace(Poradnik As clsPoradnik, ZadostiIDs As ObjectModel.ObservableCollection(Of Integer))
		HotelDB.ZrusitRezervaceUZadosti(Poradnik, ZadostiIDs)
	End Sub
    ''' <summary>
    ''' Returns the view filtered to this poradnik's requests with state code 'U'.
    ''' </summary>
    Public Shared Function UspokojeneZadosti(Poradnik As clsPoradnik) As vcolZadosti
        Return New vcolZadosti(Poradnik)
    End Function

    ''' <summary>
    ''' Selects ID and Zmeneno of the client's requests across every poradnik whose Zacatek falls in
    ''' the same calendar year as Poradnik.Zacatek, since DATEDIFF(year) counts year boundaries and
    ''' 0 means none lies between. Requests with state code 'X' are left out. The vcolZadosti
    ''' constructor that takes a client looks only at the one poradnik instead.
    ''' </summary>
    Public Shared Function ZadostiKlientaKrome(Poradnik As clsPoradnik, Klient As sys.clsKlient, KromeZadosti As clsZadost) As colZadosti
		If KromeZadosti Is Nothing Then
			Return New colZadosti( _
			   "SELECT Z.ID, Z.Zmeneno FROM Zadosti Z INNER JOIN Poradniky P ON Z.IDPoradniky=P.ID " & _
			   "WHERE DATEDIFF(year,P.Zacatek," & clsSQLDatabase.NotNullFiltr(Poradnik.Zacatek) & _
			   ")=0 AND Z.IDkStavyZadosti<>'X' AND Z.IDKlienti=" & clsSQLDatabase.NotNullFiltr(Klient.ID))
		Else
			' Same query plus Z.ID<> to drop KromeZadosti; this branch is needed because
			' KromeZadosti.ID can't be read when it is Nothing.
			Return New colZadosti( _
			   "SELECT Z.ID, Z.Zmeneno FROM Zadosti Z INNER JOIN Poradniky P ON Z.IDPoradniky=P.ID " & _
			   "WHERE DATEDIFF(year,P.Zacatek," & clsSQLDatabase.NotNullFiltr(Poradnik.Zacatek) & _
			   ")=0 AND Z.IDkStavyZadosti<>'X' AND Z.IDKlienti=" & clsSQLDatabase.NotNullFiltr(Klient.ID) & _
			   " AND Z.ID<>" & clsSQLDatabase.NotNullFiltr(KromeZadosti.ID))
		End If

    End Function

    ''' <summary>
    ''' Runs the import under the log's UlohaLogy ID. Exceptions are not rethrown: a failure shows
    ''' only as a raised Log.Status and the entries written to Log.
    ''' </summary>
    Public Shared Sub ImportujZadosti(Log As sys.clsUlohaProvedena)
        Try
			HotelDB.ImportujZadosti(Log.UlohaLogy.ID)
        Catch ex As Exception
            Log.Status += 1
            Log.VlozZaznam("Nastala výjimka v úloze: " & vbCrLf)
            ' Writes the inner exception's stack trace when there is one, and otherwise that of ex
            ' itself.
            Log.VlozZaznam(If(ex.InnerException, ex).StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the collection from an already loaded DataTable instead of querying.
    ''' </summary>
    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class

Public Class vcolZadosti
	Inherits common.ViewBasedCollection(Of clsZadost, Integer)

	''' <summary>
	''' Set by both public constructors; the Friend constructor leaves it Nothing.
	''' </summary>
	Private ReadOnly mPoradnik As clsPoradnik
	Public Sub New(Poradnik As clsPoradnik)
		' The filter keeps this poradnik's requests with state code 'U', and the base sorts them
		' by ID.
		MyBase.New("IDPoradniky=" & clsSQLDatabase.NotNullFiltr(Poradnik.ID) & " AND IDkStavyZadosti=" & clsSQLDatabase.NotNullFiltr("U"c), "ID")
		mPoradnik = Poradnik
	End Sub
	''' <summary>
	''' Limits the client's requests to this one poradnik ID and skips state 'X'. When KromeZadosti
	''' is Nothing the If adds an empty string, so no ID is excluded.
	''' </summary>
	Public Sub New(Poradnik As clsPoradnik, Klient As sys.clsKlient, KromeZadosti As clsZadost)
		MyBase.New("SELECT ID, Zmeneno FROM Zadosti WHERE IDPoradniky=" & clsSQLDatabase.NotNullFiltr(Poradnik.ID) & _
				 " AND IDkStavyZadosti<>'X'" & _
				 " AND IDKlienti=" & clsSQLDatabase.NotNullFiltr(Klient.ID) & If(KromeZadosti Is Nothing, "", " AND ID<>" & clsSQLDatabase.NotNullFiltr(KromeZadosti.ID)), "ID")
		mPoradnik = Poradnik
	End Sub
	''' <summary>
	''' Passes the filter and sort to the base. It then hands
	''' clsLogError.RunAsLoggedBackgroundThread a lambda that loads full rows matching the same
	''' Where into a colZadosti.
	''' </summary>
	Friend Sub New(Where As String, Sort As String)
		MyBase.New(Where, Sort)
		clsLogError.RunAsLoggedBackgroundThread( _
		  Sub()
			  Dim Tmp = New colZadosti(clsSQLDatabase.GetDatabase("Hotel").SQL("SELECT * FROM Zadosti WHERE " & Where))
		  End Sub)
	End Sub

	Private ReadOnly mBezAlokace As Dictionary(Of Char, Integer)

End Class
