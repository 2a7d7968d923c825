' Builds and runs T-SQL batches for a hotel database. One batch turns a list of satisfied requests
' into reservations by handing out precomputed free beds, women first and then men. Another
' cancels the reservations of given requests, together with the dependent 'L' stays in the same
' rooms, and a third query lists the floors of a block. Both batch methods load the request IDs
' into a temporary table, send every step as one text through RemoteDB.SQL, and use temporary
' tables to carry IDs from one step to the next. Nested classes hold parameters and results for
' bulk checkout and billing; one of them raises change notification for binding.
Option Strict On

Imports System.Collections.ObjectModel
Imports System.Text
Imports cz.solrovan.common
Imports cz.solrovan.sys


Partial Public Class HotelDB
    Inherits DBBase

    ''' <summary>
    ''' Reservations are created only in the database and nothing is returned; a request that gets
    ''' no free bed is left without a stay. The current user ID goes into the script as the creator
    ''' and modifier of every new row.
    ''' </summary>
    Friend Shared Sub AlokovatLuzkoUspokojenymZadostem(Poradnik As clsPoradnik,
                                                       ZadostiIDs As ObservableCollection(Of Int32))

        Dim sql As New StringBuilder
        ' Klienti is read from this catalog through a three-part name, so gender is looked up in a
        ' different database from the one holding requests and rooms.
        Dim catalog As String = clsPripojeni.ActualSystemCatalog
        '******pro každou žádost vytvořit ubytování, která se pokusí využít předpočítaná volná lůžka v
        '******pořadí od ubytování pro ženy do ubytování pro muže
        Dim i As Int32 = 1

        sql.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " & clsSQLDatabase.NotNull(Logged))
        sql.AppendLine("DECLARE @IDPoradnik AS SMALLINT = " & Poradnik.ID)
        sql.AppendLine("DECLARE @TypOsoby AS SMALLINT = " & Poradnik.TypOsoby.ID)
        sql.AppendLine("DECLARE @IDPokoje AS INT, @VolnychLuzek AS INT, @IDkObsazenost AS CHAR(1)")
        sql.AppendLine("DECLARE @ITER AS INT = 0")
        ' @NovaUbytovani collects the IDs of the stays inserted by both passes, so the final price
        ' update touches only those rows.
        sql.AppendLine("DECLARE @NovaUbytovani AS TABLE (ID INT)")
        sql.AppendLine("")
        sql.AppendLine("CREATE TABLE #PredaneZadosti(ID INT)")
        sql.AppendLine("")
        sql.AppendLine("--naplním si tabulku IDčky žádostí v pořadí, v jakém byly předány")
        sql.AppendLine("INSERT INTO #PredaneZadosti VALUES")

        For Each ZadostID In ZadostiIDs
            ' A single INSERT ... VALUES in SQL Server accepts at most 1000 row constructors, so a
            ' new INSERT starts whenever the counter, which begins at 1, reaches a multiple of
            ' 1000. With 2500 IDs the statements hold 999, 1000 and 501 rows.
            If i Mod 1000 = 0 Then 'při větším počtu řádků to hodí chybu, takže přidám dalších insert
                sql.AppendLine("")
                sql.AppendLine("")
                sql.AppendLine("INSERT INTO #PredaneZadosti VALUES")
                sql.Append("(" & ZadostID & ")")
            Else
                ' The first ID of the first statement is written without a leading comma; the
                ' first ID of each later statement is written by the branch above.
                If ZadostID = ZadostiIDs.First Then
                    sql.Append("(" & ZadostID & ")")
                Else
                    sql.Append(",(" & ZadostID & ")")
                End If
            End If

            i += 1
        Next

        sql.AppendLine("")
        sql.AppendLine("--nejdřív se zbavím žádostí, které nejsou uspokojené nebo už mají rezervaci")
        ' Removes requests whose state is not 'U' and requests that already have an active (not
        ' cancelled) stay, so running this twice for the same list creates no second reservation.
        ' IDs missing from Zadosti survive this delete but drop out at the later inner joins.
        sql.AppendLine("DELETE PZ")
        sql.AppendLine("FROM #PredaneZadosti PZ")
        sql.AppendLine("INNER JOIN Zadosti Z ON Z.ID=PZ.ID")
        sql.AppendLine("LEFT JOIN Ubytovani U ON U.IDZadosti=Z.ID AND U.Zruseno IS NULL")
        sql.AppendLine("WHERE Z.IDkStavyZadosti<>'U' OR U.ID IS NOT NULL")
        sql.AppendLine("")
        sql.AppendLine("--nejdříve vytvořím rezervace ženám, ženy mají totiž přednost")
        ' Each row stands for one free bed, so a room with three free beds gets three rows. The
        ' IDENTITY column numbers the beds 1, 2, 3... in the cursor's order, and the requests are
        ' matched against that number.
        sql.AppendLine("CREATE TABLE #PredpocitanePokoje (ID INT NOT NULL IDENTITY(1,1), IDPokoje INT NOT NULL, IDkObsazenost CHAR(1) NOT NULL)")
        sql.AppendLine("")
        sql.AppendLine("DECLARE predpocetPokoju_cursor CURSOR FOR")
        sql.AppendLine("	SELECT PVL.IDPokoje, PVL.VolnychLuzek, PVL.IDkObsazenostPoradniku")
        sql.AppendLine("	FROM PoradnikyVolnaLuzka PVL")
        sql.AppendLine("	INNER JOIN Pokoje POK ON POK.ID=PVL.IDPokoje")
        ' Only rooms of this Poradnik with free beds marked for women ('Z') or shared ('P') are
        ' offered in this pass.
        sql.AppendLine("	WHERE PVL.IDPoradniky=@IDPoradnik AND PVL.VolnychLuzek>0 AND PVl.IDkObsazenostPoradniku IN ('Z', 'P')")
        ' Women-only rooms come before shared ones. Within each group, rooms are ordered by the
        ' price of one bed for one night from today, highest first.
        sql.AppendLine("	ORDER BY CASE WHEN PVL.IDkObsazenostPoradniku = 'Z' THEN 0 ELSE 1 END, ")
        sql.AppendLine("		dbo.VypoctiCenuZaLuzkoNeboKapacitu(PVL.IDPokoje, NULL, NULL, POK.IDKapacity, @TypOsoby, GETDATE(), GETDATE(), DATEADD(day,1,GETDATE()),0) DESC")
        sql.AppendLine("")
        sql.AppendLine("OPEN predpocetPokoju_cursor")
        sql.AppendLine("")
        sql.AppendLine("FETCH NEXT FROM predpocetPokoju_cursor")
        sql.AppendLine("INTO @IDPokoje, @VolnychLuzek, @IDkObsazenost")
        sql.AppendLine("")
        sql.AppendLine("WHILE @@FETCH_STATUS = 0")
        sql.AppendLine("BEGIN")
        sql.AppendLine("")
        ' The inner loop adds one row per free bed. @ITER is reset after each room because it also
        ' counts for the next room.
        sql.AppendLine("	WHILE @ITER<@VolnychLuzek")
        sql.AppendLine("	BEGIN")
        sql.AppendLine("		INSERT INTO #PredpocitanePokoje (IDPokoje, IDkObsazenost)")
        sql.AppendLine("		VALUES (@IDPokoje, @IDkObsazenost)")
        sql.AppendLine("")
        sql.AppendLine("		SET @ITER = @ITER + 1")
        sql.AppendLine("	END")
        sql.AppendLine("")
        sql.AppendLine("	SET @ITER=0")
        sql.AppendLine("")
        sql.AppendLine("	FETCH NEXT FROM predpocetPokoju_cursor")
        sql.AppendLine("	INTO @IDPokoje, @VolnychLuzek, @IDkObsazenost")
        sql.AppendLine("")
        sql.AppendLine("END")
        sql.AppendLine("")
        ' The cursor must be deallocated here because the men's pass declares a cursor with the
        ' same name.
        sql.AppendLine("CLOSE predpocetPokoju_cursor")
        sql.AppendLine("DEALLOCATE predpocetPokoju_cursor")
        sql.AppendLine("")
        sql.AppendLine(";WITH CislovaneZadosti AS (")
        ' Requests are numbered 1, 2, 3... by ascending request ID, not by the order in which the
        ' IDs were passed.
        sql.AppendLine("	SELECT PZ.ID AS IDZadosti, ROW_NUMBER() OVER (ORDER BY PZ.ID) AS RN")
        sql.AppendLine("	FROM #PredaneZadosti PZ")
        sql.AppendLine("	INNER JOIN Zadosti Z ON Z.ID=PZ.ID")
        sql.AppendLine("	INNER JOIN " & catalog & ".dbo.Klienti K ON K.ID=Z.IDKlienti")
        ' Clients with gender 'Z' are placed here and clients with 'M' in the second pass, so
        ' clients with any other value get no stay.
        sql.AppendLine("	WHERE K.Pohlavi='Z'")
        sql.AppendLine(")")
        sql.AppendLine("INSERT INTO Ubytovani (IDKlienti, IDTypyOsob, IDProvozyBlok, IDKapacity, IDPokoje, Pristylka, Zacatek, Konec, Cena, IDkTypyUbytovani, IDZadosti, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
        sql.AppendLine("OUTPUT inserted.ID INTO @NovaUbytovani")
        ' Each stay is a reservation ('R') with no extra bed and price 0. Dates come from the
        ' request's plan, or from the Poradnik's start and end when the plan is null. The person
        ' type is the request's special type, or the Poradnik's type when that is null.
        sql.AppendLine("SELECT Z.IDKlienti, ISNULL(Z.IDTypyOsobSpecialni, @TypOsoby), POK.IDProvozyBlok, POK.IDKapacity, POK.ID, 0, ISNULL(Z.PlanOd,POR.Zacatek), ISNULL(Z.PlanDo, POR.Konec), 0, 'R', Z.ID, @IDUzivatele, GETDATE(), @IDUzivatele, GETDATE()")
        sql.AppendLine("FROM CislovaneZadosti CS")
        sql.AppendLine("INNER JOIN Zadosti Z ON Z.ID=CS.IDZadosti")
        sql.AppendLine("INNER JOIN Poradniky POR ON POR.ID=Z.IDPoradniky")
        ' Request number n takes bed slot n. Example: slots 1 and 2 are in women-only room A and
        ' slot 3 is in shared room B. Requests 10, 12, 15 and 20 then give 10 and 12 to A and 15
        ' to B, while 20 gets nothing because the inner join finds no slot 4.
        sql.AppendLine("INNER JOIN #PredpocitanePokoje PP ON CS.RN=PP.ID")
        sql.AppendLine("INNER JOIN Pokoje POK ON POK.ID=PP.IDPokoje")

        '*****************************************************************************
        '******a teď to samé znova pro muže
        sql.AppendLine("")
        sql.AppendLine("--a teď to samé pro muže")
        ' The procedure runs between the two passes, so the men's cursor reads PoradnikyVolnaLuzka
        ' as this call leaves it, after the women's stays have been inserted.
        sql.AppendLine("EXEC dbo.PrepocetPoradnikyVolnaLuzka @IDUzivatele")
        sql.AppendLine("")
        ' TRUNCATE also resets the IDENTITY seed, so the men's slots are numbered again from 1 and
        ' line up with ROW_NUMBER starting at 1.
        sql.AppendLine("TRUNCATE TABLE #PredpocitanePokoje")
        sql.AppendLine("")
        sql.AppendLine("DECLARE predpocetPokoju_cursor CURSOR FOR")
        sql.AppendLine("	SELECT PVL.IDPokoje, PVL.VolnychLuzek, PVL.IDkObsazenostPoradniku")
        sql.AppendLine("	FROM PoradnikyVolnaLuzka PVL")
        sql.AppendLine("	INNER JOIN Pokoje POK ON POK.ID=PVL.IDPokoje")
        ' Men get rooms marked 'M' first, then shared 'P' rooms, in the same price order as the
        ' women's pass.
        sql.AppendLine("	WHERE PVL.IDPoradniky=@IDPoradnik AND PVL.VolnychLuzek>0 AND PVl.IDkObsazenostPoradniku IN ('M', 'P')")
        sql.AppendLine("	ORDER BY CASE WHEN PVL.IDkObsazenostPoradniku = 'M' THEN 0 ELSE 1 END, ")
        sql.AppendLine("		dbo.VypoctiCenuZaLuzkoNeboKapacitu(PVL.IDPokoje, NULL, NULL, POK.IDKapacity, @TypOsoby, GETDATE(), GETDATE(), DATEADD(day,1,GETDATE()),0) DESC")
        sql.AppendLine("")
        sql.AppendLine("OPEN predpocetPokoju_cursor")
        sql.AppendLine("")
        sql.AppendLine("FETCH NEXT FROM predpocetPokoju_cursor")
        sql.AppendLine("INTO @IDPokoje, @VolnychLuzek, @IDkObsazenost")
        sql.AppendLine("")
        sql.AppendLine("WHILE @@FETCH_STATUS = 0")
        sql.AppendLine("BEGIN")
        sql.AppendLine("")
        sql.AppendLine("	WHILE @ITER<@VolnychLuzek")
        sql.AppendLine("	BEGIN")
        sql.AppendLine("		INSERT INTO #PredpocitanePokoje (IDPokoje, IDkObsazenost)")
        sql.AppendLine("		VALUES (@IDPokoje, @IDkObsazenost)")
        sql.AppendLine("")
        sql.AppendLine("		SET @ITER = @ITER + 1")
        sql.AppendLine("	END")
        sql.AppendLine("")
        sql.AppendLine("	SET @ITER=0")
        sql.AppendLine("")
        sql.AppendLine("	FETCH NEXT FROM predpocetPokoju_cursor")
        sql.AppendLine("	INTO @IDPokoje, @VolnychLuzek, @IDkObsazenost")
        sql.AppendLine("")
        sql.AppendLine("END")
        sql.AppendLine("")
        sql.AppendLine("CLOSE predpocetPokoju_cursor")
        sql.AppendLine("DEALLOCATE predpocetPokoju_cursor")
        sql.AppendLine("")
        sql.AppendLine(";WITH CislovaneZadosti AS (")
        sql.AppendLine("	SELECT PZ.ID AS IDZadosti, ROW_NUMBER() OVER (ORDER BY PZ.ID) AS RN")
        sql.AppendLine("	FROM #PredaneZadosti PZ")
        sql.AppendLine("	INNER JOIN Zadosti Z ON Z.ID=PZ.ID")
        sql.AppendLine("	INNER JOIN " & catalog & ".dbo.Klienti K ON K.ID=Z.IDKlienti")
        sql.AppendLine("	WHERE K.Pohlavi='M'")
        sql.AppendLine(")")
        sql.AppendLine("INSERT INTO Ubytovani (IDKlienti, IDTypyOsob, IDProvozyBlok, IDKapacity, IDPokoje, Pristylka, Zacatek, Konec, Cena, IDkTypyUbytovani, IDZadosti, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
        sql.AppendLine("OUTPUT inserted.ID INTO @NovaUbytovani")
        sql.AppendLine("SELECT Z.IDKlienti, ISNULL(Z.IDTypyOsobSpecialni, @TypOsoby), POK.IDProvozyBlok, POK.IDKapacity, POK.ID, 0, ISNULL(Z.PlanOd,POR.Zacatek), ISNULL(Z.PlanDo, POR.Konec), 0, 'R', Z.ID, @IDUzivatele, GETDATE(), @IDUzivatele, GETDATE()")
        sql.AppendLine("FROM CislovaneZadosti CS")
        sql.AppendLine("INNER JOIN Zadosti Z ON Z.ID=CS.IDZadosti")
        sql.AppendLine("INNER JOIN Poradniky POR ON POR.ID=Z.IDPoradniky")
        sql.AppendLine("INNER JOIN #PredpocitanePokoje PP ON CS.RN=PP.ID")
        sql.AppendLine("INNER JOIN Pokoje POK ON POK.ID=PP.IDPokoje")
        '*****************************************************************************
        '******na závěr přepočítám ceny ubytování
        sql.AppendLine("")
        sql.AppendLine("--na závěr přepočítam ceny vytvořených ubytování")
        sql.AppendLine("UPDATE U")
        ' Prices are filled in only now, once the rows exist and the database functions can work
        ' from each stay's ID and dates.
        sql.AppendLine("SET U.Cena=dbo.VypoctiCenuUbytovani(U.ID, U.Zacatek, U.Konec), U.CelkovaCena=dbo.CelkovaCenaUbytovani(U.ID), Zmeneno=GETDATE()")
        sql.AppendLine("FROM Ubytovani U")
        sql.AppendLine("WHERE U.ID IN (SELECT ID FROM @NovaUbytovani)")
        sql.AppendLine("")
        sql.AppendLine("DROP TABLE #PredpocitanePokoje")
        sql.AppendLine("DROP TABLE #PredaneZadosti")

        ' The whole script is sent as one batch, so the women's pass, the recount and the men's
        ' pass run in that order within it.
        Call RemoteDB.SQL(sql.ToString)

    End Sub

    ''' <summary>
    ''' Cancels the active reservations of the given requests, then the overlapping 'L' stays in the
    ''' same rooms. It then reprices the other stays those 'L' rows overlapped.
    ''' </summary>
    Friend Shared Sub ZrusitRezervaceUZadosti(Poradnik As clsPoradnik,
                                              ZadostiIDs As ObservableCollection(Of Int32))
        '*****slouží k tomu, aby se zrušily předání žádosti
        '*****hlídá mi to, aby se ze všech OSA zrušily rezervace i ne-rezervace, ve kterých je žádost uvedena
        '*****aby se uvolnila lůžka, která se využila k rezervaci či ne-rezervaci

        Dim sql As New StringBuilder
        Dim catalog As String = clsPripojeni.ActualSystemCatalog
        Dim i As Int32 = 1

        ' This user ID is recorded as the canceller and modifier of every row changed below.
        sql.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " & clsSQLDatabase.NotNull(Logged))
        sql.AppendLine("DECLARE @IDPoradnik AS SMALLINT = " & Poradnik.ID)
        sql.AppendLine("CREATE TABLE #PredaneZadosti (ID INT)")
        sql.AppendLine("CREATE TABLE #ZrusenaUbytovani (ID INT, IDPokoje SMALLINT, Zacatek DATE, Konec DATE)")
        sql.AppendLine("CREATE TABLE #ZrusenaNL (ID INT, IDPokoje SMALLINT, Zacatek DATE, Konec DATE)")
        sql.AppendLine("")
        sql.AppendLine("--naplním si tabulku IDčky žádostí v pořadí, v jakém byly předány")
        sql.AppendLine("INSERT INTO #PredaneZadosti VALUES")

        For Each ZadostID In ZadostiIDs
            If i Mod 1000 = 0 Then 'při větším počtu řádků to hodí chybu, takže přidám dalších insert
                sql.AppendLine("")
                sql.AppendLine("")
                sql.AppendLine("INSERT INTO #PredaneZadosti VALUES")
                sql.Append("(" & ZadostID & ")")
            Else
                If ZadostID = ZadostiIDs.First Then
                    sql.Append("(" & ZadostID & ")")
                Else
                    sql.Append(",(" & ZadostID & ")")
                End If
            End If

            i += 1
        Next
        '***ukončí a vyplní zrušené ubytování a zrušené návazné ubytování
        sql.AppendLine("")
        ' Every active 'R' row of the given requests is marked cancelled, and its room and dates are kept
        ' in #ZrusenaUbytovani for the two steps that follow.
        sql.AppendLine("UPDATE U")
        sql.AppendLine("SET U.Zruseno=GETDATE(), U.IDUzivateleZrusil=@IDUzivatele, U.Zmeneno=GETDATE(), U.Zmenil=@IDUzivatele")
        sql.AppendLine("OUTPUT inserted.ID, inserted.IDPokoje, inserted.Zacatek, inserted.Konec INTO #ZrusenaUbytovani (ID, IDPokoje, Zacatek, Konec)")
        sql.AppendLine("FROM #PredaneZadosti PZ")
        sql.AppendLine("INNER JOIN Zadosti Z ON Z.ID=PZ.ID")
        sql.AppendLine("INNER JOIN Ubytovani U ON U.IDZadosti=Z.ID")
        sql.AppendLine("WHERE U.IDkTypyUbytovani='R' AND U.Zruseno IS NULL")
        sql.AppendLine("")
        ' An active 'L' stay is cancelled when it shares a room with a just-cancelled reservation
        ' and their periods overlap. The test treats Konec as exclusive, so a cancelled stay
        ' ending on the 5th and an 'L' stay starting on the 5th do not overlap.
        sql.AppendLine("UPDATE U")
        sql.AppendLine("SET U.Zruseno=GETDATE(), U.IDUzivateleZrusil=@IDUzivatele, U.Zmeneno=GETDATE(), U.Zmenil=@IDUzivatele")
        sql.AppendLine("OUTPUT inserted.ID, inserted.IDPokoje, inserted.Zacatek, inserted.Konec INTO #ZrusenaNL (ID, IDPokoje, Zacatek, Konec)")
        sql.AppendLine("FROM #ZrusenaUbytovani ZU")
        sql.AppendLine("INNER JOIN Ubytovani U ON U.IDPokoje=ZU.IDPokoje AND U.Konec>ZU.Zacatek AND U.Zacatek<ZU.Konec AND U.Zruseno IS NULL")
        sql.AppendLine("WHERE U.IDkTypyUbytovani='L'")
        ' Active stays other than 'L' that overlapped a cancelled 'L' stay get a new price,
        ' rounded to the number of places in the PocetMistZaokrouhleni parameter. The WHERE clause
        ' keeps the 'L' rows themselves out of this update.
        sql.AppendLine("UPDATE U")
        sql.AppendLine("SET Cena=ROUND(dbo.VypoctiCenuUbytovani(U.ID, U.Zacatek, U.Konec)," & clsSQLDatabase.NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & "), Zmeneno=GetDate(), Zmenil=" & Logged)
        sql.AppendLine("FROM #ZrusenaNL ZU")
        sql.AppendLine("INNER JOIN Ubytovani U ON U.IDPokoje=ZU.IDPokoje AND U.Konec>ZU.Zacatek AND U.Zacatek<ZU.Konec AND U.Zruseno IS NULL")
        sql.AppendLine("WHERE U.IDkTypyUbytovani<>'L'")


        Call RemoteDB.SQL(sql.ToString)

        ' Runs only after the batch has returned, so it sees the rows as cancelled.
        Call TableBasedCollection(Of clsUbytovani, Int32).UpdateSharedTable()

    End Sub

    ''' <summary>
    ''' Returns the distinct floor numbers of rooms whose IDProvozyBlok equals the block's Provoz
    ''' ID, highest first unless ascending order is requested.
    ''' </summary>
    Friend Shared Function DejPatraBloku(Blok As clsBlok,
                                         Optional Razeni As SmerRazeni = SmerRazeni.Sestupne) As List(Of Int16)
        Dim dt As DataTable
        Dim sql As String = "SELECT DISTINCT Patro FROM Pokoje WHERE IDProvozyBlok=" & Blok.Provoz.ID & " ORDER BY Patro "
        Dim patra As List(Of Int16)

        If Razeni = SmerRazeni.Sestupne Then
            sql &= "DESC"
        Else
            sql &= "ASC"
        End If

        dt = mRemoteDB.SQL(sql)

        ' A block with no rooms yields Nothing rather than an empty list, so callers must test for
        ' Nothing before iterating.
        If dt.Rows.Count > 0 Then
            patra = New List(Of Int16)

            For Each row As DataRow In dt.Rows
                patra.Add(CShort(row("Patro")))
            Next

            Return patra
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Holds the options for bulk checkout and billing as bindable properties. Each setter stores
    ''' the value and raises change notification with the property name as a literal string, so
    ''' renaming a property means changing that string too.
    ''' </summary>
    Public Class ParametryHromadnehoOdhlaseniVyuctovani
        Inherits clsViewModelBase

        ''' <summary>
        ''' Each member's value is the character code of its letter (V is 86, S is 83, B is 66),
        ''' which fits the Byte base type.
        ''' </summary>
        Public Enum AplikovatNaUbytovaniEnum As Byte
            VsechnaZobrazena = Asc("V")
            PouzeSNavazujicim = Asc("S")
            PouzeBezNavazujiciho = Asc("B")
        End Enum

        Public Property AplikovatNaUbytovani() As AplikovatNaUbytovaniEnum
            Get
                Return mAplikovatNaUbytovani
            End Get
            Set(value As AplikovatNaUbytovaniEnum)
                mAplikovatNaUbytovani = value

                OnPropertyChanged("AplikovatNaUbytovani")
            End Set
        End Property
        ''' <summary>
        ''' Defaults to all displayed stays.
        ''' </summary>
        Private mAplikovatNaUbytovani As AplikovatNaUbytovaniEnum = AplikovatNaUbytovaniEnum.VsechnaZobrazena

        Public Property NavazujiciUbytVRozmeziDnu() As Int32
            Get
                Return mNavazujiciUbytVRozmeziDnu
            End Get
            Set(value As Int32)
                mNavazujiciUbytVRozmeziDnu = value

                OnPropertyChanged("NavazujiciUbytVRozmeziDnu")
            End Set
        End Property
        ''' <summary>
        ''' Defaults to a range of one day.
        ''' </summary>
        Private mNavazujiciUbytVRozmeziDnu As Int32 = 1

        Public Property VratitKauci() As Boolean
            Get
                Return mVratitKauci
            End Get
            Set(value As Boolean)
                mVratitKauci = value

                OnPropertyChanged("VratitKauci")
            End Set
        End Property
        Private mVratitKauci As Boolean = False

        Public Property ProvestVyuctovani() As Boolean
            Get
                Return mProvestVyuctovani
            End Get
            Set(value As Boolean)
                mProvestVyuctovani = value

                OnPropertyChanged("ProvestVyuctovani")
            End Set
        End Property
        Private mProvestVyuctovani As Boolean = False

        Public Property VyuctovaniPouzeSDostatecnymStavemKonta() As Boolean
            Get
                Return mVyuctovaniPouzeSDostatecnymStavemKonta
            End Get
            Set(value As Boolean)
                mVyuctovaniPouzeSDostatecnymStavemKonta = value

                OnPropertyChanged("VyuctovaniPouzeSDostatecnymStavemKonta")
            End Set
        End Property
        Private mVyuctovaniPouzeSDostatecnymStavemKonta As Boolean = False

        Public Property PreplatekDluhDoInkasa() As Boolean
            Get
                Return mPreplatekDluhDoInkasa
            End Get
            Set(value As Boolean)
                mPreplatekDluhDoInkasa = value

                OnPropertyChanged("PreplatekDluhDoInkasa")
            End Set
        End Property
        Private mPreplatekDluhDoInkasa As Boolean = False

        Public Property OdhlaseniVyuctovanych() As Boolean
            Get
                Return mOdhlaseniVyuctovanych
            End Get
            Set(value As Boolean)
                mOdhlaseniVyuctovanych = value

                OnPropertyChanged("OdhlaseniVyuctovanych")
            End Set
        End Property
        Private mOdhlaseniVyuctovanych As Boolean = False

        Public Property NeodhlasovatDluzniky() As Boolean
            Get
                Return mNeodhlasovatDluzniky
            End Get
            Set(value As Boolean)
                mNeodhlasovatDluzniky = value

                OnPropertyChanged("NeodhlasovatDluzniky")
            End Set
        End Property
        ''' <summary>
        ''' Debtors are kept from checkout by default; every other Boolean option in this class
        ''' starts False.
        ''' </summary>
        Private mNeodhlasovatDluzniky As Boolean = True

    End Class

    ''' <summary>
    ''' Billing options as plain public fields, with no change notification.
    ''' </summary>
    Public Class ParametryVyuctovani
        Public MergeResultsBack As Boolean = True

        Public VynulovatPodkonta As New List(Of clsTypKonta)

        ''' <summary>
        ''' Starts at Decimal.MinValue rather than zero, so a default instance can be told apart
        ''' from one where the deposit was set to zero.
        ''' </summary>
        Public NastavitKauciNa As Decimal = Decimal.MinValue

        Public SplatneIhned As Boolean = False

        ''' <summary>
        ''' Zesplatnit vše, tj. dluhy i přeplatky.
        ''' </summary>
        Public ZesplatnitVse As Boolean = False

    End Class

    ''' <summary>
    ''' Použije se ve stránce přeplatkové ubytování -> odhlásit na nulu, kde se má uživateli zobrazit, jestli je
    ''' důležitější vyplatit klientovi přeplatek nebo vzít od něj dluh.
    ''' </summary>
    Public Class VysledkyOdhlaseniNanecisto
        Public Property CelkovyDluh As Decimal
        Public Property HavniKonto As Decimal
        ''' <summary>
        ''' Both differences are computed on every read from the two stored amounts. With
        ''' CelkovyDluh 1200 and HavniKonto 800, DluhMinusKonto is 400 and KontoMinusDluh is -400.
        ''' </summary>
        Public ReadOnly Property DluhMinusKonto As Decimal
            Get
                Return CelkovyDluh - HavniKonto
            End Get
        End Property
        Public ReadOnly Property KontoMinusDluh As Decimal
            Get
                Return HavniKonto - CelkovyDluh
            End Get
        End Property
    End Class


End Class
