' Builds and runs T-SQL batches that add late-payment penalty services (Sluzby) to stays and queue
' collection requests for resident clients. Penalty rules come from clsParametr.Hotel values,
' which are written into each batch as DECLARE statements. Receivables and payments are read from
' the database named by clsPripojeni.ActualSystemCatalog. MuzeBytVlozenoPenaleKUbytovani runs the
' same filter as VlozPenaleKUbytovani without inserting, so it can tell whether the insert would
' add anything. Both inserting procedures capture new service IDs through OUTPUT into a table
' variable and pass them as an SL.ID filter to VyuctujSluzby for billing up to today.
Imports System.Text
Imports cz.solrovan.common
Imports cz.solrovan.sys

Partial Public Class HotelDB
    Inherits DBBase
    ''' <summary>
    '''     test zda byly uživatelem vložena penale za opožděné platby za ubytování K danému ubytování
    ''' </summary>
    ''' <param name="Ubytovani"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function MuzeBytVlozenoPenaleKUbytovani(Ubytovani As clsUbytovani)
        Dim DBData As DataTable
        Dim sb = New StringBuilder
        ' Name of the database holding receivables; it prefixes PohledavkyNeuhrazene so the query
        ' can read across databases.
        Dim SystemCatalog As String = clsPripojeni.ActualSystemCatalog


        ' Rule values are inlined as T-SQL variables so both query branches below can share them.
        sb.AppendLine("DECLARE @IDUbytovani AS INT = " & clsSQLDatabase.NotNull(Ubytovani.ID))
        sb.AppendLine("DECLARE @TypUbytovaciSluzby AS SMALLINT = " & clsSQLDatabase.NotNull(clsParametr.Hotel.PenaleZaOpozdenouPlatbu.Hodnota))
        sb.AppendLine("DECLARE @NevkladatProDluhMensiNez AS MONEY = " & clsSQLDatabase.NotNull(clsParametr.Hotel.NevkladatPenaleProDluhMensiNez.Hodnota))
        sb.AppendLine("DECLARE @PenalePriZpozdeniO AS INT = " & clsSQLDatabase.NotNull(clsParametr.Hotel.PenalePriZpozdeniO.Hodnota))
        ' Day offset applied to existing penalty starts when looking for a penalty in the due-date
        ' month; 0 means the start's own month is used.
        sb.AppendLine("DECLARE @KontrolaSplatnostiZpetneO AS INT = 0")
        sb.AppendLine("")
        ' When a delay is set and the option is on, existing penalty starts are shifted back by
        ' the delay. Example: with a delay of 10, a penalty starting on the 5th counts as around
        ' the 25th of the previous month, so it blocks a new penalty for a receivable due in that
        ' earlier month.
        If clsParametr.Hotel.PenalePriZpozdeniO.Hodnota <> 0 And clsParametr.Hotel.PriPrekroceniUctPenaleOdSplatnosti.Hodnota Then
            sb.AppendLine("SET @KontrolaSplatnostiZpetneO=-1 * @PenalePriZpozdeniO")
        End If
        sb.AppendLine("")

        ' Branch used when concurrent penalties are suppressed; a missing parameter object selects
        ' the plain query.
        If (Not clsParametr.Hotel.NevkladatSoubeznaPenale Is Nothing) AndAlso clsParametr.Hotel.NevkladatSoubeznaPenale.Hodnota Then
            sb.AppendLine("SELECT VU.ID")
            sb.AppendLine("FROM VyuctovaniUbytovani VU")
            sb.AppendLine("INNER JOIN Ubytovani U ON VU.IDUbytovani=U.ID")
            sb.AppendLine("INNER JOIN " & SystemCatalog & ".dbo.PohledavkyNeuhrazene PN ON PN.ID=VU.IDPohledavky")
            ' KONSL holds the latest end of any live penalty of this type for the stay, or NULL
            ' when there is none.
            sb.AppendLine("OUTER APPLY (	SELECT MAX(SL.Konec) AS Konec")
            sb.AppendLine("				FROM Sluzby SL")
            sb.AppendLine("				WHERE Sl.IDUbytovani=@IDUbytovani AND SL.Zruseno IS NULL AND SL.IDTypyUbytovacichSluzeb=@TypubytovaciSluzby) KONSL")
            sb.AppendLine("WHERE VU.Zruseno IS NULL AND U.Zruseno IS NULL AND U.IDkTypyUbytovani='U' AND U.ID=@IDUbytovani")
            ' Keeps live billing of a stay of type 'U' whose unpaid debt is positive, at least the
            ' threshold and overdue by more than the delay. The last DATEDIFF also requires the
            ' due date to fall after the latest penalty end; with no penalty, the fallback floor
            ' date lets every due date pass.
            sb.AppendLine("	AND PN.Dluh>=@NevkladatProDluhMensiNez AND PN.Dluh>0 AND DATEDIFF(day, PN.Splatnost, GETDATE()) > @PenalePriZpozdeniO AND DATEDIFF(day, ISNULL(KONSL.Konec,'1900-01-01'), PN.Splatnost) > 0")
            sb.AppendLine("	AND NOT EXISTS (SELECT S.ID")
            sb.AppendLine("					FROM Sluzby S")
            ' Skips receivables whose due month already has a live penalty for this stay, after
            ' the start shift above. Example: offset 0, due on the 20th, penalty starting on the
            ' 3rd of the same month gives a month difference of 0, so the receivable is excluded.
            sb.AppendLine("					WHERE S.Zruseno IS NULL AND S.IDUbytovani=U.ID AND S.IDTypyUbytovacichSluzeb=@TypUbytovaciSluzby AND DATEDIFF(month, DATEADD(day,@KontrolaSplatnostiZpetneO,S.Zacatek), PN.Splatnost) = 0)")
        Else
            sb.AppendLine("SELECT VU.ID")
            sb.AppendLine("FROM VyuctovaniUbytovani VU")
            sb.AppendLine("INNER JOIN Ubytovani U ON VU.IDUbytovani=U.ID")
            sb.AppendLine("INNER JOIN " & SystemCatalog & ".dbo.PohledavkyNeuhrazene PN ON PN.ID=VU.IDPohledavky")
            sb.AppendLine("WHERE VU.Zruseno IS NULL AND U.Zruseno IS NULL AND U.IDkTypyUbytovani='U' AND U.ID=@IDUbytovani")
            sb.AppendLine("	AND PN.Dluh>=@NevkladatProDluhMensiNez AND PN.Dluh>0 AND DATEDIFF(day, PN.Splatnost, GETDATE()) > @PenalePriZpozdeniO")
            sb.AppendLine("	AND NOT EXISTS (SELECT S.ID")
            sb.AppendLine("					FROM Sluzby S")
            sb.AppendLine("					WHERE S.Zruseno IS NULL AND S.IDUbytovani=U.ID AND S.IDTypyUbytovacichSluzeb=@TypUbytovaciSluzby AND DATEDIFF(month, DATEADD(day,@KontrolaSplatnostiZpetneO,S.Zacatek), PN.Splatnost) = 0)")

        End If

        DBData = RemoteDB.SQL(sb.ToString)
        ' True when at least one receivable qualifies; a Nothing result counts as false.
        Return Not DBData Is Nothing AndAlso DBData.Rows.Count > 0
    End Function
    '''<summary>
    ''' proceduta pro vložení penalízace klienta - penálem
    ''' </summary>
    ''' <param name="Ubytovani"></param>
    ''' <remarks></remarks>
    Friend Shared Sub VlozPenaleKUbytovani(Ubytovani As clsUbytovani)
        Dim DBData As DataTable
        Dim sb = New StringBuilder
        Dim SystemCatalog As String = clsPripojeni.ActualSystemCatalog

        ' Collects the IDs of rows the INSERT creates, so the final SELECT can return them.
        sb.AppendLine("DECLARE @NoveSluzby AS TABLE (ID INT)")
        sb.AppendLine("DECLARE @IDUbytovani AS INT = " & clsSQLDatabase.NotNull(Ubytovani.ID))
        sb.AppendLine("DECLARE @TypUbytovaciSluzby AS SMALLINT = " & clsSQLDatabase.NotNull(clsParametr.Hotel.PenaleZaOpozdenouPlatbu.Hodnota))
        ' Current user, stored as both creator and last modifier of the new penalties.
        sb.AppendLine("DECLARE @Logged AS SMALLINT = " & clsSQLDatabase.NotNull(DBBase.Logged))
        sb.AppendLine("DECLARE @NevkladatProDluhMensiNez AS MONEY = " & clsSQLDatabase.NotNull(clsParametr.Hotel.NevkladatPenaleProDluhMensiNez.Hodnota))
        sb.AppendLine("DECLARE @PenalePriZpozdeniO AS INT = " & clsSQLDatabase.NotNull(clsParametr.Hotel.PenalePriZpozdeniO.Hodnota))
        sb.AppendLine("DECLARE @KontrolaSplatnostiZpetneO AS INT = 0")
        sb.AppendLine("")
        If clsParametr.Hotel.PenalePriZpozdeniO.Hodnota <> 0 And clsParametr.Hotel.PriPrekroceniUctPenaleOdSplatnosti.Hodnota Then
            sb.AppendLine("SET @KontrolaSplatnostiZpetneO=-1 * @PenalePriZpozdeniO")
        End If
        sb.AppendLine("")

        If (Not clsParametr.Hotel.NevkladatSoubeznaPenale Is Nothing) AndAlso clsParametr.Hotel.NevkladatSoubeznaPenale.Hodnota Then
            sb.AppendLine("INSERT INTO Sluzby (IDTypyUbytovacichSluzeb, IDUbytovani, Zacatek, Konec, Cena, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
            sb.AppendLine("OUTPUT INSERTED.ID INTO @NoveSluzby")
            ' Start is the later of the earliest due date plus the delay and the latest existing
            ' penalty end. End is today with the time stripped by the DATEADD/DATEDIFF pair. The
            ' price comes from dbo.VypoctiCenuTypuSluzby for that range, or 0 when it returns
            ' NULL. Example: delay 14, earliest due on the 1st, last penalty ended on the 20th, so
            ' the start is the 20th rather than the 15th.
            sb.AppendLine("SELECT @TypUbytovaciSluzby, @IDUbytovani, CASE WHEN DATEADD(dd, @PenalePriZpozdeniO, MIN(PN.Splatnost))<ISNULL(MAX(KONSL.Konec),'1900-01-01') THEN ISNULL(MAX(KONSL.Konec),'1900-01-01') ELSE DATEADD(dd, @PenalePriZpozdeniO, MIN(PN.Splatnost)) END, DATEADD(dd, 0, DATEDIFF(dd, 0, GETDATE())), ISNULL(dbo.VypoctiCenuTypuSluzby(@TypUbytovaciSluzby, @IDUbytovani, CASE WHEN DATEADD(dd, @PenalePriZpozdeniO, MIN(PN.Splatnost))<ISNULL(MAX(KONSL.Konec),'1900-01-01') THEN ISNULL(MAX(KONSL.Konec),'1900-01-01') ELSE DATEADD(dd, @PenalePriZpozdeniO, MIN(PN.Splatnost)) END, DATEADD(dd, 0, DATEDIFF(dd, 0, GETDATE()))),0), @Logged, GETDATE(), @Logged, GETDATE()")
            sb.AppendLine("FROM VyuctovaniUbytovani VU")
            sb.AppendLine("INNER JOIN Ubytovani U ON VU.IDUbytovani=U.ID")
            sb.AppendLine("INNER JOIN " & SystemCatalog & ".dbo.PohledavkyNeuhrazene PN ON PN.ID=VU.IDPohledavky")
            sb.AppendLine("OUTER APPLY (	SELECT MAX(SL.Konec) AS Konec")
            sb.AppendLine("				FROM Sluzby SL")
            sb.AppendLine("				WHERE Sl.IDUbytovani=@IDUbytovani AND SL.Zruseno IS NULL AND SL.IDTypyUbytovacichSluzeb=@TypubytovaciSluzby) KONSL")
            sb.AppendLine("WHERE VU.Zruseno IS NULL AND U.Zruseno IS NULL AND U.IDkTypyUbytovani='U' AND U.ID=@IDUbytovani")
            sb.AppendLine("	AND PN.Dluh>=@NevkladatProDluhMensiNez AND PN.Dluh>0 AND DATEDIFF(day, PN.Splatnost, GETDATE()) > @PenalePriZpozdeniO")
            sb.AppendLine("	AND NOT EXISTS (SELECT S.ID")
            sb.AppendLine("					FROM Sluzby S")
            sb.AppendLine("					WHERE S.Zruseno IS NULL AND S.IDUbytovani=U.ID AND S.IDTypyUbytovacichSluzeb=@TypUbytovaciSluzby AND DATEDIFF(month, DATEADD(day,@KontrolaSplatnostiZpetneO,S.Zacatek), PN.Splatnost) = 0)")
            ' Grouping by the single stay ID collapses all matching receivables into one inserted
            ' penalty.
            sb.AppendLine("GROUP BY U.ID")
        Else
            sb.AppendLine("INSERT INTO Sluzby (IDTypyUbytovacichSluzeb, IDUbytovani, Zacatek, Konec, Cena, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
            sb.AppendLine("OUTPUT INSERTED.ID INTO @NoveSluzby")
            ' Without grouping, each qualifying receivable gets its own penalty from its due date
            ' plus the delay to today, so one call can add several rows for the stay.
            sb.AppendLine("SELECT @TypUbytovaciSluzby, @IDUbytovani, DATEADD(dd, @PenalePriZpozdeniO, PN.Splatnost), DATEADD(dd, 0, DATEDIFF(dd, 0, GETDATE())), ISNULL(dbo.VypoctiCenuTypuSluzby(@TypUbytovaciSluzby, @IDUbytovani, DATEADD(dd, @PenalePriZpozdeniO, PN.Splatnost), DATEADD(dd, 0, DATEDIFF(dd, 0, GETDATE()))),0), @Logged, GETDATE(), @Logged, GETDATE()")
            sb.AppendLine("FROM VyuctovaniUbytovani VU")
            sb.AppendLine("INNER JOIN Ubytovani U ON VU.IDUbytovani=U.ID")
            sb.AppendLine("INNER JOIN " & SystemCatalog & ".dbo.PohledavkyNeuhrazene PN ON PN.ID=VU.IDPohledavky")
            sb.AppendLine("WHERE VU.Zruseno IS NULL AND U.Zruseno IS NULL AND U.IDkTypyUbytovani='U' AND U.ID=@IDUbytovani")
            sb.AppendLine("	AND PN.Dluh>=@NevkladatProDluhMensiNez AND PN.Dluh>0 AND DATEDIFF(day, PN.Splatnost, GETDATE()) > @PenalePriZpozdeniO")
            sb.AppendLine("	AND NOT EXISTS (SELECT S.ID")
            sb.AppendLine("					FROM Sluzby S")
            sb.AppendLine("					WHERE S.Zruseno IS NULL AND S.IDUbytovani=U.ID AND S.IDTypyUbytovacichSluzeb=@TypUbytovaciSluzby AND DATEDIFF(month, DATEADD(day,@KontrolaSplatnostiZpetneO,S.Zacatek), PN.Splatnost) = 0)")
        End If
        sb.AppendLine("")
        ' This result set is what the code below reads into IDNovychSluzeb.
        sb.AppendLine("SELECT ID FROM @NoveSluzby")


        DBData = RemoteDB.SQL(sb.ToString)

        ' Only the newly inserted penalties are billed: their IDs form an SL.ID IN filter for
        ' VyuctujSluzby, billed up to today.
        If Not DBData Is Nothing AndAlso DBData.Rows.Count > 0 Then
            Dim IDNovychSluzeb As New ObjectModel.ObservableCollection(Of Integer)
            For Each dRec As DataRow In DBData.Rows
                IDNovychSluzeb.Add(CInt(dRec("ID")))
            Next
            Dim sDoFiltr As String = "SL.ID IN (" & String.Join(",", IDNovychSluzeb) & ")"
            Dim dtDo As Date = Date.Today
            Dim PV As New ParametryVyuctovani()
            ' True here, while the batch job VlozPenale passes False.
            PV.MergeResultsBack = True
            VyuctujSluzby(sDoFiltr, dtDo, PV)
        End If

        ' Called even when nothing was inserted.
        TableBasedCollection(Of clsSluzba, Integer).UpdateSharedTable()

    End Sub

    '''<summary>
    ''' proceduta generující
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub VlozPenale(IDUlohyLogy As Integer)
        Dim DBData As DataTable
        Dim sb = New StringBuilder
        Dim SystemCatalog As String = clsPripojeni.ActualSystemCatalog

        ' The task log ID is declared at the top of the batch, before the start and end log texts
        ' are appended.
        sb.AppendLine("DECLARE @IDLogu INT=" & clsSQLDatabase.NotNull(IDUlohyLogy))
        sb.AppendLine(PridejTextDoLogu("'Začátek úlohy Vložení penále za opožděné platby za ubytování.'"))
        sb.AppendLine("")

        sb.AppendLine("DECLARE @NoveSluzby AS TABLE (ID INT)")
        sb.AppendLine("DECLARE @TypUbytovaciSluzby AS SMALLINT = " & clsSQLDatabase.NotNull(clsParametr.Hotel.PenaleZaOpozdenouPlatbu.Hodnota))
        sb.AppendLine("DECLARE @Logged AS SMALLINT = " & clsSQLDatabase.NotNull(DBBase.Logged))
        sb.AppendLine("DECLARE @NevkladatProDluhMensiNez AS MONEY = " & clsSQLDatabase.NotNull(clsParametr.Hotel.NevkladatPenaleProDluhMensiNez.Hodnota))
        sb.AppendLine("DECLARE @PenalePriZpozdeniO AS INT = " & clsSQLDatabase.NotNull(clsParametr.Hotel.PenalePriZpozdeniO.Hodnota))
        sb.AppendLine("DECLARE @KontrolaSplatnostiZpetneO AS INT = 0")
        sb.AppendLine("")
        If clsParametr.Hotel.PenalePriZpozdeniO.Hodnota <> 0 And clsParametr.Hotel.PriPrekroceniUctPenaleOdSplatnosti.Hodnota Then
            sb.AppendLine("SET @KontrolaSplatnostiZpetneO=-1 * @PenalePriZpozdeniO")
        End If
        sb.AppendLine("")


        ' Unlike the per-stay methods, this covers all stays and looks at receivables that are
        ' already paid, taken from Pohledavky rather than the unpaid view.
        If (Not clsParametr.Hotel.NevkladatSoubeznaPenale Is Nothing) AndAlso clsParametr.Hotel.NevkladatSoubeznaPenale.Hodnota Then
            sb.AppendLine("INSERT INTO Sluzby (IDTypyUbytovacichSluzeb, IDUbytovani, Zacatek, Konec, Cena, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
            sb.AppendLine("OUTPUT INSERTED.ID INTO @NoveSluzby")
            ' One row per stay. Start is the later of the earliest due date plus the delay and the
            ' latest live penalty end; end is the latest payment date with the time stripped.
            ' Example: delay 14, due on the 1st, paid on the 20th. The 19 days late exceed 14, so
            ' a penalty from the 15th to the 20th is added.
            sb.AppendLine("SELECT @TypUbytovaciSluzby, U.ID, CASE WHEN DATEADD(dd, @PenalePriZpozdeniO, MIN(P.Splatnost))<ISNULL(MAX(KONSL.Konec),'1900-01-01') THEN ISNULL(MAX(KONSL.Konec),'1900-01-01') ELSE DATEADD(dd, @PenalePriZpozdeniO, MIN(P.Splatnost)) END, DATEADD(dd, 0, DATEDIFF(dd, 0, MAX(P.Uhrazeno))), ISNULL(dbo.VypoctiCenuTypuSluzby(@TypUbytovaciSluzby, U.ID, CASE WHEN DATEADD(dd, @PenalePriZpozdeniO, MIN(P.Splatnost))<ISNULL(MAX(KONSL.Konec),'1900-01-01') THEN ISNULL(MAX(KONSL.Konec),'1900-01-01') ELSE DATEADD(dd, @PenalePriZpozdeniO, MIN(P.Splatnost)) END, DATEADD(dd, 0, DATEDIFF(dd, 0, MAX(P.Uhrazeno)))),0),@Logged, GETDATE(), @Logged, GETDATE()")
            sb.AppendLine("FROM VyuctovaniUbytovani VU")
            sb.AppendLine("INNER JOIN Ubytovani U ON U.ID=VU.IDUbytovani")
            sb.AppendLine("INNER JOIN " & SystemCatalog & ".dbo.Pohledavky P ON P.ID=VU.IDPohledavky")
            sb.AppendLine("OUTER APPLY (	SELECT MAX(SL.Konec) AS Konec")
            sb.AppendLine("				FROM Sluzby SL")
            sb.AppendLine("				WHERE Sl.IDUbytovani=U.ID AND SL.Zruseno IS NULL AND SL.IDTypyUbytovacichSluzeb=@TypubytovaciSluzby) KONSL")
            ' Inside this APPLY the alias U means Uhrady and hides the Ubytovani alias. It sums
            ' the payments dated after the due day, i.e. the amount paid late.
            sb.AppendLine("OUTER APPLY (	SELECT ISNULL(SUM(U.Castka),0) AS Castka")
            sb.AppendLine("				FROM " & SystemCatalog & ".dbo.Uhrady U")
            sb.AppendLine("				WHERE U.IDPohledavky=P.ID AND DATEDIFF(day,P.Splatnost,U.Datum)>0) UhrazenoPo")
            ' Only receivables paid more than the delay after their due date and with a positive
            ' cash amount qualify.
            sb.AppendLine("WHERE VU.Zruseno IS NULL AND U.IDkTypyUbytovani='U' AND P.Uhrazeno IS NOT NULL AND P.Splatnost IS NOT NULL AND DATEDIFF(day, P.Splatnost, P.Uhrazeno) > @PenalePriZpozdeniO AND P.CastkaHotove>0")
            ' The payment must be from today or up to 5 days back, so a daily run sees each late
            ' payment on several runs. The sum paid late must reach the threshold.
            sb.AppendLine("	AND DATEDIFF(day, P.Uhrazeno, GETDATE()) BETWEEN 0 AND 5 AND UhrazenoPo.Castka>=@NevkladatProDluhMensiNez")
            sb.AppendLine("	AND NOT EXISTS (SELECT S.ID")
            sb.AppendLine("					FROM Sluzby S")
            sb.AppendLine("					WHERE S.Zruseno IS NULL AND S.IDTypyUbytovacichSluzeb=@TypUbytovaciSluzby AND S.IDUbytovani=VU.IDUbytovani AND DATEDIFF(month,DATEADD(day,@KontrolaSplatnostiZpetneO,S.Zacatek), P.Splatnost)=0)")
            sb.AppendLine("GROUP BY U.ID")
            ' Skips the stay when a penalty with exactly the computed start and end already
            ' exists, cancelled or not, so repeated runs within the 5-day window add no
            ' duplicates.
            sb.AppendLine("HAVING NOT EXISTS (SELECT S2.ID")
            sb.AppendLine("					FROM Sluzby S2")
            sb.AppendLine("					WHERE S2.IDTypyUbytovacichSluzeb=@TypUbytovaciSluzby AND S2.IDUbytovani=U.ID AND ")
            sb.AppendLine("                           CASE WHEN DATEADD(dd, @PenalePriZpozdeniO, MIN(P.Splatnost))<ISNULL(MAX(KONSL.Konec),'1900-01-01') THEN ISNULL(MAX(KONSL.Konec),'1900-01-01') ELSE DATEADD(dd, @PenalePriZpozdeniO, MIN(P.Splatnost)) END=S2.Zacatek AND")
            sb.AppendLine("                           DATEADD(dd, 0, DATEDIFF(dd, 0, MAX(P.Uhrazeno)))=S2.Konec")
            sb.AppendLine("                   )")

        Else
            sb.AppendLine("INSERT INTO Sluzby (IDTypyUbytovacichSluzeb, IDUbytovani, Zacatek, Konec, Cena, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
            sb.AppendLine("OUTPUT INSERTED.ID INTO @NoveSluzby")
            ' Per-receivable variant: start is the due date plus the delay, end is the payment
            ' date with the time stripped.
            sb.AppendLine("SELECT @TypUbytovaciSluzby, VU.IDUbytovani, DATEADD(dd, @PenalePriZpozdeniO, P.Splatnost), DATEADD(dd, 0, DATEDIFF(dd, 0, P.Uhrazeno)), ISNULL(dbo.VypoctiCenuTypuSluzby(@TypUbytovaciSluzby, VU.IDUbytovani, DATEADD(dd, @PenalePriZpozdeniO, P.Splatnost), DATEADD(dd, 0, DATEDIFF(dd, 0, P.Uhrazeno))),0),")
            sb.AppendLine("	@Logged, GETDATE(), @Logged, GETDATE()")
            sb.AppendLine("FROM VyuctovaniUbytovani VU")
            sb.AppendLine("INNER JOIN Ubytovani U ON U.ID=VU.IDUbytovani")
            sb.AppendLine("INNER JOIN " & SystemCatalog & ".dbo.Pohledavky P ON P.ID=VU.IDPohledavky")
            sb.AppendLine("OUTER APPLY (	SELECT ISNULL(SUM(U.Castka),0) AS Castka")
            sb.AppendLine("				FROM " & SystemCatalog & ".dbo.Uhrady U")
            sb.AppendLine("				WHERE U.IDPohledavky=P.ID AND DATEDIFF(day,P.Splatnost,U.Datum)>0) UhrazenoPo")
            sb.AppendLine("WHERE VU.Zruseno IS NULL AND U.IDkTypyUbytovani='U' AND P.Uhrazeno IS NOT NULL AND P.Splatnost IS NOT NULL AND DATEDIFF(day, P.Splatnost, P.Uhrazeno) > @PenalePriZpozdeniO AND P.CastkaHotove>0")
            sb.AppendLine("	AND DATEDIFF(day, P.Uhrazeno, GETDATE()) BETWEEN 0 AND 5 AND UhrazenoPo.Castka>=@NevkladatProDluhMensiNez")
            sb.AppendLine("	AND NOT EXISTS (SELECT S.ID")
            sb.AppendLine("					FROM Sluzby S")
            sb.AppendLine("					WHERE S.Zruseno IS NULL AND S.IDTypyUbytovacichSluzeb=@TypUbytovaciSluzby AND S.IDUbytovani=VU.IDUbytovani AND DATEDIFF(month,DATEADD(day,@KontrolaSplatnostiZpetneO,S.Zacatek), P.Splatnost)=0)")
            ' Same duplicate guard per receivable; cancelled penalties also match because Zruseno
            ' is not tested here.
            sb.AppendLine("	AND NOT EXISTS (SELECT S2.ID")
            sb.AppendLine("					FROM Sluzby S2")
            sb.AppendLine("					WHERE S2.IDTypyUbytovacichSluzeb=@TypUbytovaciSluzby AND S2.IDUbytovani=VU.IDUbytovani AND ")
            sb.AppendLine("                           DATEADD(dd, @PenalePriZpozdeniO, P.Splatnost)=S2.Zacatek AND")
            sb.AppendLine("                           DATEADD(dd, 0, DATEDIFF(dd, 0, P.Uhrazeno))=S2.Konec")
            sb.AppendLine("                   )")
        End If


        sb.AppendLine("")
        sb.AppendLine("SELECT ID FROM @NoveSluzby")
        sb.AppendLine("")
        ' The closing log entry is the last statement of the batch.
        sb.AppendLine(PridejTextDoLogu("'Dokončeno Vložení penále za opožděné platby za ubytování.'"))

        DBData = RemoteDB.SQL(sb.ToString, 150)

        If Not DBData Is Nothing AndAlso DBData.Rows.Count > 0 Then
            Dim IDNovychSluzeb As New ObjectModel.ObservableCollection(Of Integer)
            For Each dRec As DataRow In DBData.Rows
                IDNovychSluzeb.Add(CInt(dRec("ID")))
            Next
            Dim sDoFiltr As String = "SL.ID IN (" & String.Join(",", IDNovychSluzeb) & ")"
            Dim dtDo As Date = Date.Today
            Dim PV As New ParametryVyuctovani()
            ' Bills the new penalties with MergeResultsBack off, unlike the single-stay method.
            PV.MergeResultsBack = False
            VyuctujSluzby(sDoFiltr, dtDo, PV)
        End If

    End Sub


    ''' <summary>
    ''' procedura naplnění tabulky PozadavkyNaUhrady o pohledávky dalšího měsíce bydlících tak
    ''' aby jim neůčtovaly v dalším měsíce služby
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub DoInkasPohledavkyBydlicichIDalsiMesic(IDUlohyLogy As Integer)
        Dim sb As New StringBuilder
        Dim SystemCatalog As String = clsPripojeni.ActualSystemCatalog

        ' #Temp lists the paying client (the payer if set, otherwise the guest) of each stay of
        ' type 'U' that runs today and ends in a later month, either itself or through up to two
        ' directly chained follow-up stays.
        sb.AppendLine("SELECT DISTINCT ISNULL(U.IDKlientiPlatce, U.IDKlienti) as IDKlienti")
        sb.AppendLine("INTO #Temp")
        sb.AppendLine("FROM Ubytovani U")
        ' U2 and U3 are stays of the same client that begin exactly when the previous one ends.
        ' LEFT JOINs keep stays that have no follow-up.
        sb.AppendLine("LEFT JOIN Ubytovani U2 ON U2.IDKlienti=U.IDKlienti AND U2.Zacatek=U.Konec AND U2.Zruseno IS NULL")
        sb.AppendLine("LEFT JOIN Ubytovani U3 ON U3.IDKlienti=U2.IDKlienti AND U3.Zacatek=U2.Konec AND U3.Zruseno IS NULL")
        sb.AppendLine("WHERE U.IDkTypyUbytovani='U' AND cast(getDate() as Date) BETWEEN U.Zacatek AND U.Konec AND U.Zruseno IS NULL")
        ' datediff(m, now, end) > 0 means the end falls in a month after the current one.
        sb.AppendLine("	AND (datediff(m,GetDate(),U.Konec)>0 OR datediff(m,GetDate(),U2.Konec)>0  OR datediff(m,GetDate(),U3.Konec)>0)")

        ' Switches the rest of the batch to the system database; #Temp stays reachable because
        ' temporary tables belong to the session.
        sb.AppendLine("USE [" & SystemCatalog & "]")
        sb.AppendLine("INSERT INTO PozadavkyNaUhrady (IDKlienti, IDTypyKont, Inkasovat, TerminSplatnosti, Popis, Castka, Zmenil, Zmeneno)")
        ' The top-up amount is the target balance minus the current balance minus pending
        ' unprocessed requests. Example: target 1000, balance 300, pending 200 gives 500. A
        ' negative result is also inserted; only zero is skipped.
        sb.AppendLine("SELECT K.IDKlienti, K.IDTypyKont, 1, K.Zmeneno, LEFT('Dobití konta ' + TK.Nazev,50), TK.NastavovatInkasemNa-K.Konto-ISNULL(P.Castka,0), " & clsSQLDatabase.NotNull(DBBase.Logged) & ", GETDATE()")
        sb.AppendLine("FROM Konta K")
        sb.AppendLine("INNER JOIN #Temp T ON T.IDKlienti=K.IDKlienti")
        sb.AppendLine("INNER JOIN TypyKont TK ON TK.ID=K.IDTypyKont ")
        ' Pending requests are summed per client and account type, counting only unprocessed,
        ' non-cancelled ones.
        sb.AppendLine("   LEFT JOIN (SELECT IDKlienti, IDTypyKont, SUM(Castka) as Castka FROM PozadavkyNaUhrady P WHERE P.Zpracovano IS NULL AND Zruseno IS NULL GROUP BY IDKlienti, IDTypyKont) P")
        sb.AppendLine("ON P.IDKlienti=K.IDKlienti AND P.IDTypyKont=TK.ID")
        sb.AppendLine("WHERE TK.NastavovatInkasemNa IS NOT NULL")
        sb.AppendLine("AND (TK.NastavovatInkasemNa-K.Konto-ISNULL(P.Castka,0))<>0")

        sb.AppendLine("INSERT INTO PozadavkyNaUhrady (IDKlienti, IDPohledavky, IDTypyKont, Castka, Inkasovat, Popis, TerminSplatnosti, Zmenil, Zmeneno )")
        ' Collection requests for open receivables. Account type 0 and modifier 1 are fixed here
        ' instead of using the logged user.
        sb.AppendLine("SELECT PN.IDKlienti, PN.ID, 0, PN.Dluh, 1, PP.Popis, PN.Splatnost, 1, GETDATE()")
        sb.AppendLine("FROM PohledavkyNeuhrazene PN")
        sb.AppendLine("INNER JOIN Pohledavky P ON P.ID=PN.ID ")
        sb.AppendLine("INNER JOIN PopisyPohledavek PP ON PP.ID=P.IDPopisyPohledavek ")
        ' Only clients with an operator account set qualify.
        sb.AppendLine("INNER JOIN Klienti K ON K.ID=PN.IDKlienti AND K.IDUctyProvozovatele IS NOT NULL")
        sb.AppendLine("INNER JOIN #Temp T ON T.IDKlienti=K.ID")
        ' The LEFT JOIN together with PNU.ID IS NULL skips receivables that already have a live
        ' request.
        sb.AppendLine("LEFT JOIN PozadavkyNaUhrady PNU ON PNU.IDPohledavky=PN.ID AND PNU.Zruseno IS NULL")
        ' datediff(m, due, now) <= 0 keeps receivables due in the current month or later, and only
        ' those with a nonzero debt.
        sb.AppendLine("WHERE datediff(m,PN.Splatnost,getdate())<=0 AND PNU.ID IS NULL AND PN.Dluh<>0")

        Call RemoteDB.SQL(sb.ToString)

    End Sub

End Class
