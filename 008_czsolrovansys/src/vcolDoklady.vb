Imports System.Text
Imports cz.solrovan.common
Imports cz.solrovan.common.Roos
''' <summary>
''' Kolekce dokladů.
''' </summary>
''' <remarks></remarks>
Public Class colDoklady
  Inherits TableBasedCollection(Of clsDoklad, Integer)

  ''' <summary>
  ''' Kolekce všech dokladů k projití ve forKD
  ''' </summary>
  ''' <param name="Od"></param>
  ''' <returns></returns>
  ''' <remarks>Načítá doklady ke zpracování a řeší jejich připojení k řádku v modulu kniha a účetní deník.</remarks>
  Public Shared Function DejDokladyProUcetnictvi(ByVal Od As Date) As colDoklady
    Return DejDokladyProUcetnictvi(Od, False)
  End Function

  ''' <summary>
  ''' Kolekce všech dokladů k projití ve forKD, včetně zrušených, pokud je druhý parametr True
  ''' </summary>
  ''' <param name="Od"></param>
  ''' <param name="VcetneZrusenych"></param>
  ''' <returns></returns>
  ''' <remarks>Načítá doklady ke zpracování a řeší jejich připojení k řádku v modulu kniha a účetní deník.</remarks>
  Public Shared Function DejDokladyProUcetnictvi(ByVal Od As Date, ByVal VcetneZrusenych As Boolean) As colDoklady
    ' Keeps every document kind except 'P' and 'H', the kinds loaded by DejPokladniDoklady and
    ' DejDokladySdruzeneVPredpisu. The extra IS NULL test is needed because NOT IN is never true
    ' for a NULL DruhDokladu, so types without a kind would otherwise drop out.
    Return New colDoklady(clsSQLDatabase.GetDatabase("System").SQL("SELECT * " & _
                                                      "FROM Doklady D INNER JOIN kTypyDokladu TD ON D.IDkTypyDokladu=TD.ID " & _
                                                      "AND (TD.DruhDokladu NOT IN ('P','H') OR TD.DruhDokladu IS NULL) " & _
                                                      "WHERE D.Zmeneno>" & clsSQLDatabase.NotNull(Od) & IIf(VcetneZrusenych, "", " AND Zrusen=0 ") & _
                                                      "ORDER BY D.Zmeneno DESC"))
  End Function

  ''' <summary>
  ''' Kolekce všech dokladů uvnitř předpisu
  ''' </summary>
  ''' <param name="Od"></param>
  ''' <returns></returns>
  ''' <remarks>Načítá doklady ke zpracování a řeší jejich připojení k řádku v modulu kniha a účetní deník.</remarks>
  Public Shared Function DejDokladySdruzeneVPredpisu(ByVal Od As Date) As colDoklady
    Return DejDokladySdruzeneVPredpisu(Od, False)
  End Function

  ''' <summary>
  ''' Kolekce všech dokladů uvnitř předpisu
  ''' </summary>
  ''' <param name="Od"></param>
  ''' <returns></returns>
  ''' <remarks>Načítá doklady ke zpracování a řeší jejich připojení k řádku v modulu kniha a účetní deník.</remarks>
  Public Shared Function DejDokladySdruzeneVPredpisu(ByVal Od As Date, ByVal VcetneZrusenych As Boolean) As colDoklady
    ' Only kind 'H'. The date, cancelled-document filter and ordering match
    ' DejDokladyProUcetnictvi.
    Return New colDoklady(clsSQLDatabase.GetDatabase("System").SQL("SELECT * " & _
                                                      "FROM Doklady D INNER JOIN kTypyDokladu TD ON D.IDkTypyDokladu=TD.ID " & _
                                                      "AND TD.DruhDokladu='H' " & _
                                                      "WHERE D.Zmeneno>" & clsSQLDatabase.NotNull(Od) & IIf(VcetneZrusenych, "", " AND Zrusen=0 ") & _
                                                      " ORDER BY D.Zmeneno DESC"))
  End Function

  ''' <summary>
  ''' Kolekce všech pokladních dokladů k projití ve forKD
  ''' </summary>
  ''' <param name="Od"></param>
  ''' <returns></returns>
  ''' <remarks>Načítá doklady ke zpracování a řeší jejich připojení k řádku v modulu kniha a účetní deník.</remarks>
  Public Shared Function DejPokladniDoklady(ByVal Od As Date) As colDoklady
    Return DejPokladniDoklady(Od, False)
  End Function

  ''' <summary>
  ''' Kolekce všech pokladních dokladů k projití ve forKD, včetně zrušených, pokud je druhý parametr True
  ''' </summary>
  ''' <param name="Od"></param>
  ''' <param name="VcetneZrusenych"></param>
  ''' <returns></returns>
  ''' <remarks>Načítá pokladní doklady ke zpracování a řeší jejich připojení k řádku v modulu kniha a účetní deník.</remarks>
  Public Shared Function DejPokladniDoklady(ByVal Od As Date, ByVal VcetneZrusenych As Boolean) As colDoklady
    ' Only kind 'P'. The date, cancelled-document filter and ordering match
    ' DejDokladyProUcetnictvi.
    Return New colDoklady(clsSQLDatabase.GetDatabase("System").SQL("SELECT * " & _
                                                      "FROM Doklady D INNER JOIN kTypyDokladu TD ON D.IDkTypyDokladu=TD.ID " & _
                                                      "AND TD.DruhDokladu='P' " & _
                                                      "WHERE D.Zmeneno>" & clsSQLDatabase.NotNull(Od) & IIf(VcetneZrusenych, "", " AND Zrusen=0 ") & _
                                                      " ORDER BY D.Zmeneno DESC "))
  End Function

  ''' <summary>
  ''' Najde první doklad, ke kterému je napárován doklad v Doklady
  ''' </summary>
  ''' <param name="IDTypuDokladu"></param>
  ''' <returns></returns>
  ''' <remarks>Má podobu property, protože používám index vazby 1:n, vazba n:1 nebude existovat </remarks>
  Public Shared Function DejPrvniDokladSDopisem(ByVal IDTypuDokladu As Integer) As clsDoklad
    Try
      ' Rows with ID 0 or below are never returned. Any exception is passed on to the caller,
      ' so a failed query does not look the same as no match.
      Return (New colDoklady(clsSQLDatabase.GetDatabase("System").SQL("SELECT TOP 1 * FROM Doklady WHERE ID > 0 AND IDDopisy IS NOT NULL AND IDkTypyDokladu=" & IDTypuDokladu))).FirstOrDefault
    Catch ex As Exception
      Throw
    End Try
  End Function

  ''' <summary>
  ''' Generuje dopisy podle údajů z jednotlivých dokladů, které už dosud nejsou napárovány k dopisu.
  ''' </summary>
  Public Shared Sub GenerujDopisyProDoklady(ByVal Log As clsUlohaProvedena)
    Dim sLog As New StringBuilder
    Try
      ' Reloads the shared rows that still lack a letter before the view over them is built.
      UpdateSharedTable("IDDopisy Is NULL")
      Dim colD As New vcolDoklady
      Dim Cislo As Integer = 0
      Dim Chybne As New System.Collections.Generic.HashSet(Of Integer)
      ' The loop ends when the view is empty or holds only documents that already failed. Each pass
      ' takes the first remaining document by ID that has not failed, so a processed document has to
      ' leave the IDDopisy IS NULL filter.
      While colD.Count > 0
        Cislo += 1
        Dim Doklad As clsDoklad = colD.FirstOrDefault(Function(d) Not Chybne.Contains(d.ID))
        If Doklad Is Nothing Then Exit While
        Try
          Doklad.VlozDopis()
        Catch
          Chybne.Add(Doklad.ID)
          sLog.AppendLine("#" & Cislo & "; " & Now & ": " & GRS(4076, Doklad.ID.ToString, Doklad.CisloDokladu)) 'Chyba #{0} při generování dopisu k dokladu {1}.
          Log.Varovani += 1
          ' Flushes the buffer when Cislo+1 is a multiple of 50. That is at Cislo 49, 99, …, so
          ' the first entry holds 49 lines and later ones 50.
          If (Cislo + 1) Mod 50 = 0 Then
            Log.VlozZaznam(sLog.ToString)
            sLog.Clear()
          End If
          Continue While
        End Try
        Dim q As String = "#" & Cislo & "; " & Now & ": " & Doklad.CisloDokladu
        ' Klient takes precedence over Firma. With neither, only the document number is logged.
        If Not Doklad.Klient Is Nothing Then
          q &= "; Klient: " & Doklad.Klient.CeleJmeno
        ElseIf Not Doklad.Firma Is Nothing Then
          q &= "; Firma: " & Doklad.Firma.Nazev
        End If
        sLog.AppendLine(q)
        If (Cislo + 1) Mod 50 = 0 Then
          Log.VlozZaznam(sLog.ToString)
          sLog.Clear()
        End If
      End While
      ' Writes lines left over since the last 50-line flush.
      If sLog.Length > 0 Then
        Log.VlozZaznam(sLog.ToString)
        sLog.Clear()
      End If
    Catch ex As Exception
      ' An unexpected error marks the log failed and still stores the lines buffered so far. The
      ' exception text itself is not logged.
      Log.Status += 1
      Log.SaveMe()
      Log.VlozZaznam(sLog.ToString)
      sLog.Clear()
    End Try
  End Sub

  ''' <summary>
  ''' Prohlíží, jestli není na některého Klienta potřeba vygenerovat doklady (nakonkrétní typy) a pokud ano, vytvoří je. 
  ''' </summary>
  ''' <remarks>Příklad: vygenerovat výpisy z banky (doklady typu Banka), které začínají na DUZP 1.den v minulém měsíci a končí tímto dnem.
  ''' Výjimka: pokud je kvartální období, vyúčtováváme a vystavujeme doklady na konci období.</remarks>
  Public Shared Sub GenerujDokladyZaMinulyMesic(ByVal Log As clsUlohaProvedena)
    Try
      ' DATEDIFF in months counts month boundaries crossed, so any DUZP in the previous calendar
      ' month matches, whatever its day.
      Dim sWhereCondition As String = "DATEDIFF(m,DUZP,GetDate())=1"
      ' Moves to day 1 first, then back one month, so the result is always a valid first day.
      ' Example: today 31 March → 1 March → 1 February.
      Dim dOd As Date = Today.AddDays(1 - Today.Day).AddMonths(-1)
      ' Last day of the previous month. Example: today 15 March → 28 or 29 February.
      Dim dDo As Date = Today.AddDays(-Today.Day)
      Log.VlozZaznam("Načítám seznam klientů pro generování dokladů za minulý měsíc.")
      Dim DT As System.Data.DataTable = SystemDB.DejKlientyProDoklady(sWhereCondition)
      ' One row per client is counted as one document.
      Log.VlozZaznam("Budu generovat " & DT.Rows.Count & " dokladů.")
      Dim Pocitadlo As Integer = 0
      For Each DR As System.Data.DataRow In DT.Rows
        ' Any exception here ends the whole loop, and the remaining clients are not processed in
        ' this run.
        SystemDB.VytvorDDKlienta(Nothing, TableBasedCollection(Of clsKlient, Integer).GetItem(CInt(DR.Item("IDKlienti"))), dOd, dDo)
        Pocitadlo += 1
        If Pocitadlo Mod 100 = 0 Then
          Log.VlozZaznam("Vygenerováno " & Pocitadlo & " dokladů.")
        End If
      Next
      ' Logs the final count even when it is not a multiple of 100.
      Log.VlozZaznam("Vygenerováno " & Pocitadlo & " dokladů.")
    Catch ex As Exception
      Log.Status += 1
      Log.SaveMe()
      Log.VlozZaznam(ex.Message)
    End Try
  End Sub

  Public Sub New(ByVal DT As System.Data.DataTable)
    MyBase.New(DT)
  End Sub

End Class

''' <summary>
''' Vrátí kolekci dokladů, které nejsou napárovány k dopisům, podle ID dokladů.
''' </summary>
Public Class vcolDoklady
  Inherits ViewBasedCollection(Of clsDoklad, Integer)

  Public Sub New()
    ' Documents with no letter, sorted by ID. GenerujDopisyProDoklady relies on this order and
    ' filter.
    MyBase.New("IDDopisy IS NULL", "ID")
  End Sub

End Class
