Imports CommonObjects
Imports cz.solrovan.common
Imports System.Text
Imports cz.solrovan.db

''' <summary>
''' Generates T-SQL text for SQL Server and never runs it: view searches, search handlers, and
''' batches that call dbo.VlozPlatbyAPohledavky to insert claims and payments or cancel them. The
''' search path goes from PocetFTPohleduBase, which counts a view's FT companions, to the count
''' overload of HledejVPohleduBase, which names them, to the full overload, which writes the batch.
''' DejZdrojeHledani runs that path through caller-supplied delegates, one handler per view. The
''' cancellation path fills the table variables in ZavolejStornoPohledavekCore, and its public
''' wrappers then append the procedure call and dbo.VystavVratky. Logged and Jadro supply the
''' current user and core object to every builder.
''' </summary>
Public Class DBBase
    ''' <summary>
    ''' The pattern matches every view whose name starts with Pohled followed by FT. For "vKlienti"
    ''' it counts vKlientiFT, vKlientiFT2 and so on, and the count then feeds the overload that
    ''' takes PocetFTPohledu.
    ''' </summary>
    Protected Shared Function PocetFTPohleduBase(Pohled As String) As String
        Dim sSql As New StringBuilder

        sSql.AppendLine("SELECT COUNT(*)")
        sSql.AppendLine("FROM INFORMATION_SCHEMA.VIEWS")
        sSql.AppendLine("WHERE TABLE_NAME LIKE '" & Pohled & "FT%'")

        Return sSql.ToString
    End Function

    ''' <summary>
    ''' With no exact parameters and an empty FT view list, the search uses only the LIKE filters
    ''' over the view itself, joined on P.ID.
    ''' </summary>
    Protected Shared Function HledejVPohleduBase(Pohled As String _
                                                 , CoHledat As String _
                                                 , Vlastnosti As VyhledavaciVlastnosti) _
                                                    As String
        Return HledejVPohleduBase(Pohled, CoHledat, Nothing, Vlastnosti, New String() {}, "P.ID")
    End Function

    Protected Shared Function HledejVPohleduBase(Pohled As String _
                                                 , CoHledat As String _
                                                 , PresneParametry As Dictionary(Of String, String) _
                                                 , Vlastnosti As VyhledavaciVlastnosti _
                                                 , PocetFTPohledu As Integer) _
                                                    As String

        ' A count of zero takes the same route as having no FT views, so the search runs only
        ' against the view itself.
        If PocetFTPohledu = 0 Then
            Return HledejVPohleduBase(Pohled, CoHledat, PresneParametry, Vlastnosti, New String() {}, "P.ID")
        Else
            ' The upper bound is the count minus one, so the array holds exactly PocetFTPohledu
            ' names. For "vKlienti" with 3 it holds vKlientiFT, vKlientiFT2 and vKlientiFT3, which
            ' is the naming that PocetFTPohleduBase counts.
            Dim FTPohledy(PocetFTPohledu - 1) As String
            For i As Integer = 1 To PocetFTPohledu
                If i = 1 Then
                    FTPohledy(i - 1) = Pohled & "FT"
                Else
                    FTPohledy(i - 1) = Pohled & "FT" & i
                End If
            Next
            Return HledejVPohleduBase(Pohled, CoHledat, PresneParametry, Vlastnosti, FTPohledy, "P.ID")

        End If
    End Function

    ''' <summary>
    ''' The search text is split into terms, and terms starting with "+" are kept out of full-text
    ''' matching. With FT views, the matching IDs are gathered into #FT, the view rows for them are
    ''' copied into #P, and the ranking runs on #P. Without FT views, the ranking runs straight on
    ''' the view. Both routes rank at most 51 rows, add a LIKE filter per term, add the exact
    ''' parameters and sort by relevance.
    ''' </summary>
    Protected Shared Function HledejVPohleduBase(Pohled As String _
                                                 , CoHledat As String _
                                                 , PresneParametry As Dictionary(Of String, String) _
                                                 , Vlastnosti As VyhledavaciVlastnosti _
                                                 , FTPohledy As String() _
                                                 , JoinColumn As String) _
                                                    As String
        Dim SystemCatalog As String = clsPripojeni.ActualSystemCatalog
        Dim sSql As New StringBuilder
        ' CoHledat must not be Nothing because Split is called on it. RemoveEmptyEntries turns "a
        ' b" into two terms, not three.
        Dim Podminky() As String = CoHledat.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        ' The first appended filter gets WHERE, and each branch below switches the keyword to AND
        ' after using it.
        Dim And_ As String = "WHERE "

        ' With no terms and no exact parameters the method returns Nothing, so callers must handle
        ' a missing batch. Exact parameters alone still produce a query.
        If Podminky.Length = 0 AndAlso (PresneParametry Is Nothing OrElse PresneParametry.Count = 0) Then Return Nothing

        Dim PocetNehvezdickovychPodminek As Integer = Podminky.Count(Function(x) Not x.StartsWith("+"))
        ' A single "+" term removes the TOP 1000 limit and the ORDER BY from every FT subquery.
        Dim HledamePresne As Boolean = Podminky.Any(Function(x) x.StartsWith("+"))
        ' The provoz filter applies only to vUbytovani. It is dropped when the hotel parameter
        ' ZobrazitVBleskuVsechnaUbytovani is on and the exact parameters include IDKlienti.
        Dim BudeFiltrovatPodleProvozu As Boolean = Pohled = "vUbytovani" AndAlso _
            Not (clsParametr.Hotel.ZobrazitVBleskuVsechnaUbytovani.Hodnota AndAlso PresneParametry IsNot Nothing AndAlso PresneParametry.ContainsKey("IDKlienti"))

        ' CONTAINS needs at least one term without "+", so a search made only of "+" terms falls
        ' back to the path without FT views.
        If PocetNehvezdickovychPodminek = 0 Then FTPohledy = New String() {}

        If FTPohledy.Length > 0 Then
            sSql.AppendLine("SELECT ID")
            sSql.AppendLine("INTO #FT")
            sSql.AppendLine("FROM (")
            ' Each FT view becomes a derived table named FTC1, FTC2 and so on, and UNION removes
            ' IDs that several views return.
            For i As Integer = 1 To FTPohledy.Length
                If i > 1 Then sSql.AppendLine("UNION")
                sSql.AppendLine("SELECT ID FROM (")
                If HledamePresne Then
                    sSql.AppendLine("SELECT ID FROM " & FTPohledy(i - 1))
                Else
                    ' Without "+" terms each view contributes at most the 1000 rows that come
                    ' first in its ORDER BY below.
                    sSql.AppendLine("SELECT TOP 1000 ID FROM " & FTPohledy(i - 1))
                End If

                ' #PPC exists here only because the statement that creates it is inserted at
                ' position 0 of the batch further down.
                If BudeFiltrovatPodleProvozu Then
                    sSql.AppendLine("INNER JOIN #PPC ON IDProvoz=IDProvozyBlok")
                End If

                Dim PodminkaHledat As New List(Of String)
                For Each s As String In Podminky
                    If s.StartsWith("+") Then Continue For
                    ' With end-of-word searching, each term also matches the reversed term
                    ' prefixed by an underscore. For example, novak becomes ("novak*" OR
                    ' "_kavon*").
                    If (Vlastnosti And VyhledavaciVlastnosti.PodporujeHledaniDleKonce) <> 0 Then
                        PodminkaHledat.Add("(""" & FTVyraz(s) & "*"" OR ""_" & FTVyraz(StrReverse(s)) & "*"")")
                    Else
                        ' Each term becomes a quoted prefix match. For example, ab"c becomes
                        ' "ab""c*" after FTVyraz doubles the quote.
                        PodminkaHledat.Add("""" & FTVyraz(s) & "*""")
                    End If
                Next

                ' All terms must match, because they are joined with AND inside one CONTAINS.
                sSql.AppendLine("WHERE CONTAINS(Hledat," _
                              & clsSQLDatabase.NotNull(Join(PodminkaHledat.ToArray, " AND ")) _
                              & ")")

                If Not HledamePresne Then
                    ' This one FT view is ordered by IDUbytovani rather than ID when picking its
                    ' first 1000 rows.
                    If FTPohledy(i - 1) = "vKlientiProVratniciFT" Then
                        sSql.AppendLine("ORDER BY IDUbytovani DESC")
                    Else
                        sSql.AppendLine("ORDER BY ID DESC")
                    End If
                End If
                sSql.AppendLine(") FTC" & i)
            Next

            sSql.AppendLine(") FT")

            ' #P holds the full view rows for the gathered IDs, matched on JoinColumn. The ranking
            ' SELECT further down reads from #P.
            sSql.AppendLine("SELECT P.* ")
            sSql.AppendLine("INTO #P")
            sSql.AppendLine("FROM #FT FT")
            sSql.AppendLine("INNER JOIN " & Pohled & " P ON " & JoinColumn & "=FT.ID")
        Else
            ' Relevance is the sum of dbo.Relevance over all terms, "+" terms included, divided by
            ' the number of terms. Two terms give "(+R1 +R2)/2", where the leading "+" is a unary
            ' plus.
            sSql.AppendLine("SELECT DISTINCT TOP 51 P.ID,")
            If Podminky.Length = 0 Then
                ' With exact parameters only, every row gets relevance 0.
                sSql.AppendLine("0 as Relevance")
            Else
                sSql.AppendLine("(")
                For Each s As String In Podminky
                    sSql.AppendLine("+dbo.Relevance(P.Hledat, " & clsSQLDatabase.NotNull(s) & ")")
                Next
                sSql.AppendLine(")/" & Podminky.Length & " as Relevance")
            End If

            ' The second column must match the ORDER BY that ends the batch, so both use the same
            ' flag test.
            If (Vlastnosti And VyhledavaciVlastnosti.PodporujeSeradit) <> 0 Then
                sSql.AppendLine(", Seradit")
            Else
                sSql.AppendLine(", Hledat")
            End If

            sSql.AppendLine("FROM " & Pohled & " P")
        End If

        ' Insert(0, ...) puts the #PPC creation before all other statements. The appended join
        ' attaches to the last FROM so far: the #P fill on the FT path, or the view itself on the
        ' other path.
        If BudeFiltrovatPodleProvozu Then
            sSql.Insert(0, "SELECT * INTO #PPC FROM " & SystemCatalog & ".dbo.ProvozyProCteni(" & Logged & ")" & vbCrLf)
            sSql.AppendLine("INNER JOIN #PPC PPC ON PPC.IDProvoz=P.IDBlokyProFiltr")
        ElseIf Pohled = "vPokoje" Then
            sSql.Insert(0, "SELECT * INTO #PPC FROM " & SystemCatalog & ".dbo.ProvozyProCteni(" & Logged & ")" & vbCrLf)
            sSql.AppendLine("INNER JOIN #PPC PPC ON PPC.IDProvoz=P.IDProvozyBlok")
        ElseIf Pohled = "vProvozy" Then
            sSql.Insert(0, "SELECT * INTO #PPC FROM " & SystemCatalog & ".dbo.ProvozyProCteni(" & Logged & ")" & vbCrLf)
            sSql.AppendLine("INNER JOIN #PPC PPC ON PPC.IDProvoz=P.IDProvozy")
        ElseIf Pohled = "vPrehledy" Then
            ' Remote users get no restriction on vPrehledy, because this branch appends nothing.
            If clsJadroISKAM.GetJadro.PrihlasenyUzivatel.IsRemote Then
            ElseIf clsOpravneni.Prehledy.ZobrazitVsechnyPrehledy Then
                sSql.AppendLine("INNER JOIN (SELECT ID FROM Prehledy WHERE Interni=0) I ON I.ID=P.ID ")
            Else
                ' #Prehledy gets personal assignments with Hodnota=1, plus group assignments for
                ' overviews that have no personal row at all. For example, if the group grants 5
                ' and the user has a personal row for 5 with Hodnota 0, then 5 is excluded.
                Dim PoleSoucast As New StringBuilder
                PoleSoucast.AppendLine("DECLARE @IDUzivatele SMALLINT = " & Logged)
                PoleSoucast.AppendLine("")
                PoleSoucast.AppendLine("--nastavení, která jsou specifická pro konkrétního uživatele, nebude přepisovat nasavení pro jeho skupinu")
                PoleSoucast.AppendLine("CREATE TABLE #OsobniNastaveni  (ID SMALLINT)")
                PoleSoucast.AppendLine("CREATE TABLE #Prehledy  (ID SMALLINT)")
                PoleSoucast.AppendLine("")
                PoleSoucast.AppendLine("INSERT INTO #OsobniNastaveni (ID)")
                PoleSoucast.AppendLine("SELECT PP.IDPrehledy")
                PoleSoucast.AppendLine("FROM PrehledyPrirazeni PP")
                PoleSoucast.AppendLine("WHERE PP.IDUzivatele=@IDUzivatele")
                PoleSoucast.AppendLine("")
                PoleSoucast.AppendLine("INSERT INTO #Prehledy (ID)")
                PoleSoucast.AppendLine("SELECT PP.IDPrehledy")
                PoleSoucast.AppendLine("FROM PrehledyPrirazeni PP")
                PoleSoucast.AppendLine("WHERE PP.IDUzivatele=@IDUzivatele AND Hodnota=1")
                PoleSoucast.AppendLine("")
                PoleSoucast.AppendLine("INSERT INTO #Prehledy (ID)")
                PoleSoucast.AppendLine("SELECT PP.IDPrehledy")
                PoleSoucast.AppendLine("FROM PrehledyPrirazeni PP")
                PoleSoucast.AppendLine("INNER JOIN Uzivatele U ON U.ID=@IDUzivatele")
                PoleSoucast.AppendLine("WHERE PP.IDUzivateleSkupiny=U.IDUzivateleSkupiny AND PP.Hodnota=1 AND ")
                PoleSoucast.AppendLine("PP.IDPrehledy NOT IN (SELECT ID FROM #OsobniNastaveni)")
                sSql.Insert(0, PoleSoucast.ToString)
                sSql.AppendLine("INNER JOIN #Prehledy PR ON PR.ID=P.ID")
            End If
        End If

        ' On the FT path the ranking SELECT comes after the joins above, which finished the
        ' statement that fills #P.
        If FTPohledy.Length > 0 Then
            sSql.AppendLine("SELECT DISTINCT TOP 51 P.ID,")
            If Podminky.Length = 0 Then
                sSql.AppendLine("0 as Relevance")
            Else
                sSql.AppendLine("(")
                For Each s As String In Podminky
                    sSql.AppendLine("+dbo.Relevance(P.Hledat, " & clsSQLDatabase.NotNull(s) & ")")
                Next
                sSql.AppendLine(")/" & Podminky.Length & " as Relevance")
            End If

            If (Vlastnosti And VyhledavaciVlastnosti.PodporujeSeradit) <> 0 Then
                sSql.AppendLine(", Seradit")
            Else
                sSql.AppendLine(", Hledat")
            End If

            sSql.AppendLine("FROM #P P")
        End If

        ' Every term also becomes a LIKE filter. The "+" is stripped only when more characters
        ' follow it, so a lone "+" is searched as "+".
        For Each s As String In Podminky
            Dim tojePlus As Boolean = s.StartsWith("+")
            If tojePlus AndAlso s.Length > 1 Then s = s.Substring(1)

            ' A "+" term without PodporujePlus falls through to the Hledat branches with its "+"
            ' already removed.
            If (Vlastnosti And VyhledavaciVlastnosti.PodporujePlus) <> 0 AndAlso tojePlus Then
                ' The pattern "% term%" needs a space before the term. The collation makes the
                ' match case- and accent-insensitive.
                sSql.AppendLine(And_ & " P.HledatPlus LIKE " & clsSQLDatabase.NotNull("% " & s & "%") & " COLLATE Latin1_General_100_CI_AI")
                And_ = "AND "
            ElseIf (Vlastnosti And VyhledavaciVlastnosti.PodporujeHledaniDleKonce) <> 0 Then
                ' With end-of-word searching, the term may either follow a space or precede one.
                sSql.AppendLine(And_ & " ((P.Hledat LIKE " & clsSQLDatabase.NotNull("% " & s & "%") & " COLLATE Latin1_General_100_CI_AI)")
                sSql.AppendLine("     OR (P.Hledat LIKE " & clsSQLDatabase.NotNull("%" & s & " %") & " COLLATE Latin1_General_100_CI_AI))")
                And_ = "AND "
            Else
                sSql.AppendLine(And_ & " P.Hledat LIKE " & clsSQLDatabase.NotNull("% " & s & "%") & " COLLATE Latin1_General_100_CI_AI")
                And_ = "AND "
            End If
        Next

        ' Keys are used as column names. A value starting with "(" is inserted as an IN list, so
        ' {"IDKlienti", "(1,2)"} gives P.IDKlienti IN (1,2), and any other value is compared with
        ' =.
        If PresneParametry IsNot Nothing Then
            For Each s As String In PresneParametry.Keys
                If PresneParametry(s).StartsWith("(") Then
                    sSql.AppendLine(And_ & "P." & s & " IN " & PresneParametry(s))
                Else
                    sSql.AppendLine(And_ & "P." & s & " = " & clsSQLDatabase.NotNull(PresneParametry(s)))
                End If

                And_ = " AND "
            Next
        End If

        ' Append rather than AppendLine keeps the following ", Seradit" or ", Hledat" on the same
        ' ORDER BY line.
        sSql.Append("ORDER BY Relevance DESC")

        If (Vlastnosti And VyhledavaciVlastnosti.PodporujeSeradit) <> 0 Then
            sSql.AppendLine(", Seradit")
        Else
            sSql.AppendLine(", Hledat")
        End If

        Return sSql.ToString
    End Function

    ''' <summary>
    ''' Zdroje hledání vyhledávače (clsCommonSignaler.Hledej), jeden na pohled, takže každý pohled
    ''' hledá ve svém vlákně. Pohled hledá text a přesné parametry vyhledávače, je-li filtr vyhledávače
    ''' prázdný nebo název typu jeho položek v adrese (např. -ubytovani), a nalezená ID předá vyhledávači
    ''' do sady výsledků toho typu.
    ''' </summary>
    ''' <param name="Pohledy">pohled a typ položek, jejichž ID pohled vrací</param>
    Protected Friend Shared Function DejZdrojeHledani(HledejVPohledu As Func(Of String, String, Dictionary(Of String, String), VyhledavaciVlastnosti, Integer, DataTable) _
                                                     , PocetFTPohledu As Func(Of String, Integer) _
                                                     , Pohledy As Dictionary(Of String, Type)) _
                                                        As List(Of clsCommonSignaler.HledejEventHandler)
        ' One handler is created per dictionary entry. Each handler passes no search properties
        ' and gets the FT view count for its view through the PocetFTPohledu delegate.
        Return Pohledy.Select(Function(P) New clsCommonSignaler.HledejEventHandler(
            Sub(sender As Object, e As clsCommonSignaler.HledejEventArgs)
                Dim SE As clsSearchEngine = e.SearchEngine
                Dim Filtr As String = clsTypeInfo.GetTypeInfo(P.Value).NazevObjektuProUrl.ToLower
                If SE.Filtr <> "" AndAlso SE.Filtr <> Filtr Then Return
                ' Výsledek hledání staršího textu vyhledávač zahodí.
                Dim CoHledat As String = SE.CoHledat
                SE.ProcessResultsAsDT(HledejVPohledu(P.Key, SE.FullText, SE.ExactParameters, VyhledavaciVlastnosti.Zadne, PocetFTPohledu(P.Key)), P.Value, CoHledat, Filtr)
            End Sub)).ToList
    End Function

    ''' <summary>
    ''' Doubling each double quote, as in a"b to a""b, keeps a term inside the quoted CONTAINS
    ''' phrase it is wrapped in.
    ''' </summary>
    Private Shared Function FTVyraz(s As String) As String
        Return s.Replace("""", """""")
    End Function

    ''' <summary>
    ''' This is 0 when nobody is logged in. GetJadro is called on every read, unlike in Jadro.
    ''' </summary>
    Protected Shared ReadOnly Property Logged() As Integer
        Get
            Return If(clsJadroISKAM.GetJadro.PrihlasenyUzivatel Is Nothing, 0, clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID)
        End Get
    End Property

    Protected Shared ReadOnly Property Jadro() As clsJadroISKAM
        Get
            ' The Static local keeps the first GetJadro result, and every later read of Jadro
            ' returns that same object.
            Static j As clsJadroISKAM = clsJadroISKAM.GetJadro
            Return j
        End Get
    End Property

    ''' <summary>
    ''' These fields name the table variables passed as named parameters of
    ''' dbo.VlozPlatbyAPohledavky. A field that is empty or Nothing equals "" in VB, so its
    ''' parameter is left out.
    ''' </summary>
    Public Structure NazvyTabulek
        Public Platby As String
        Public Pohledavky As String
        Public Uhrady As String
        Public PodKontaPrevody As String
    End Structure

    ''' <summary>
    ''' The values are distinct bits, so they can be combined with Or and are tested with And in the
    ''' search builder.
    ''' </summary>
    Public Enum VyhledavaciVlastnosti
        Zadne = 0
        PodporujePlus = 1
        PodporujeSeradit = 2
        PodporujeHledaniDleKonce = 4
        HledatJenJeLiZadanPrepinac = 8
    End Enum

    Public Shared Function ZavolejVlozPlatbyAPohledavky(Nazvy As NazvyTabulek) As String
        Dim Guid As Guid = Guid.NewGuid()
        ' The device is 0 when no terminal is set.
        Dim Zarizeni As Integer = If(Jadro.Terminal Is Nothing, 0, Jadro.Terminal.ID)
        Dim Uzivatel As Integer = Logged
        Dim CasStr As String = DateTime.UtcNow.AddMinutes(-5).ToString("yyyy-MM-dd HH")
        ' The password joins the upper-case GUID, the device number, the UTC hour taken five
        ' minutes earlier and a constant suffix, and only its SHA1 goes into the batch. At 12:03
        ' UTC the hour part is 11, and at 12:07 it is 12.
        Dim Pwd As String = Guid.ToString("D").ToUpper() & Zarizeni & CasStr & "<SHARED_SECRET>"

        Dim SQL As New StringBuilder
        Dim args As New clsSystemSignaler.UpravDotazNaZavolejPlatbyAPohledavkyEventArgs
        args.Nazvy = Nazvy
        args.SQL = SQL
        ' Handlers can write statements into SQL ahead of the EXEC. args.Nazvy is a copy of the
        ' structure, so any change a handler makes to it does not affect the parameters appended
        ' below.
        clsSystemSignaler.GetSignaler.OnUpravDotazNaZavolejPlatbyAPohledavky(args)

        SQL.Append("EXEC dbo.VlozPlatbyAPohledavky " _
                   & clsSQLDatabase.NotNull(Guid) & ", " _
                   & Zarizeni & ", " _
                   & Uzivatel & ", 0x" _
                   & clsSifrovani.SHA1str(Pwd))

        If Nazvy.Pohledavky <> "" Then SQL.Append(", @DoPohledavky=" & Nazvy.Pohledavky)
        If Nazvy.Platby <> "" Then SQL.Append(", @DoPlatby=" & Nazvy.Platby)
        If Nazvy.Uhrady <> "" Then SQL.Append(", @DoUhrady=" & Nazvy.Uhrady)
        If Nazvy.PodKontaPrevody <> "" Then SQL.Append(", @DoPodKontaPrevody=" & Nazvy.PodKontaPrevody)
        ' The closing line break lets callers append further statements straight after the EXEC.
        SQL.AppendLine()

        Return SQL.ToString
    End Function

    ''' <summary>
    ''' Unlike the method above, this one uses device 0 and user -6, raises no signaler event and
    ''' adds no closing line break.
    ''' </summary>
    Public Shared Function ZavolejVlozPlatbyAPohledavkyZWebu(Nazvy As NazvyTabulek) As String
        Dim Guid As Guid = Guid.NewGuid()
        Dim Zarizeni As Integer = 0
        Dim Uzivatel As Integer = -6
        Dim CasStr As String = DateTime.UtcNow.AddMinutes(-5).ToString("yyyy-MM-dd HH")
        Dim Pwd As String = Guid.ToString("D").ToUpper() & Zarizeni & CasStr & "<SHARED_SECRET>"

        Dim SQL As String = "EXEC dbo.VlozPlatbyAPohledavky " _
                            & clsSQLDatabase.NotNull(Guid) & ", " _
                            & Zarizeni & ", " _
                            & Uzivatel & ", 0x" _
                            & clsSifrovani.SHA1str(Pwd)

        If Nazvy.Pohledavky <> "" Then SQL &= ", @DoPohledavky=" & Nazvy.Pohledavky
        If Nazvy.Platby <> "" Then SQL &= ", @DoPlatby=" & Nazvy.Platby
        If Nazvy.Uhrady <> "" Then SQL &= ", @DoUhrady=" & Nazvy.Uhrady
        If Nazvy.PodKontaPrevody <> "" Then SQL &= ", @DoPodKontaPrevody=" & Nazvy.PodKontaPrevody

        Return SQL
    End Function

    Public Shared Function ProvedUhradySplatnychPohledavek() As String
        Return ProvedUhradySplatnychPohledavek("")
    End Function

    Protected Shared Function DejRandNumber() As String
        ' The Static Random is shared by all calls. Its Integer result is converted to String on
        ' return.
        Static rand As New Random
        Return rand.Next
    End Function

    Public Shared Function ProvedUhradySplatnychPohledavek(Where As String) As String
        Dim SQL As New StringBuilder
        Dim Nazvy As New NazvyTabulek
        ' The random suffix keeps the DECLARE from clashing when several of these batches end up
        ' in one script.
        Nazvy.Uhrady = "@DU_ProUhradySplatnychPohledavek" & DejRandNumber()

        SQL.AppendLine("DECLARE " & Nazvy.Uhrady & " as dbo.DoUhrady")
        SQL.AppendLine()
        SQL.AppendLine("INSERT INTO " & Nazvy.Uhrady & " (ID, IDTypyKont, Castka, Uhrazeno)")
        SQL.AppendLine("SELECT PN.ID, K.IDTypyKont, PN.Dluh, GetDate()")
        SQL.AppendLine("FROM Konta K")
        SQL.AppendLine("INNER JOIN PohledavkyNeuhrazene PN ON PN.IDKlienti = K.IDKlienti AND PN.JeSplatna = 1 AND PN.Dluh<>0")
        SQL.AppendLine("WHERE K.IDTypyKont = 0 AND K.Konto>0 ")

        If Where <> "" Then SQL.AppendLine("AND (" & Where & ")")

        SQL.AppendLine(ZavolejVlozPlatbyAPohledavky(Nazvy))


        Return SQL.ToString
    End Function

    Public Shared Function ZavolejStornoPohledavek(Where As String _
                                                   ) As String
        Return ZavolejStornoPohledavek(Where, "")
    End Function

    Private Shared Function ZavolejStornoPohledavekCore(Where As String _
                                                   , PredponaPromennych As String _
                                                   ) As StringBuilder
        Dim Sql As New StringBuilder

        Sql.AppendLine("DECLARE @" & PredponaPromennych & "DP DoPohledavky")
        Sql.AppendLine("DECLARE @" & PredponaPromennych & "DU DoUhrady")
        ' SELECT INTO from the empty table variables creates temp tables with the same columns.
        ' The final INSERT ... SELECT * back into the variables relies on that shape.
        Sql.AppendLine("SELECT * INTO #" & PredponaPromennych & "DP FROM @" & PredponaPromennych & "DP")
        Sql.AppendLine("SELECT * INTO #" & PredponaPromennych & "DU FROM @" & PredponaPromennych & "DU")

        Sql.AppendLine("INSERT INTO #" & PredponaPromennych & "DP (ID, IDKlienti, IDKarty, IDObjednavky, TypSluzby, Zkratka, Popis, IDZdroje, CastkaHotove, CastkaFaktura,  ")
        Sql.AppendLine(vbTab & "DUZP, SazbaDPH, IDProvozy,Splatnost," & vbTab & "IDPohledavkyDobr, KartaRucne, Vlozeno, Uhrazeno, IDTypyKontUhrazeno) ")
        Sql.AppendLine("SELECT NEWID(), P.IDKlienti, NULL, P.IDObjednavky, PP.TypSluzby, PP.Zkratka, LEFT(PP.Popis + ' - STORNO',50), P.IDZdroje, -P.CastkaHotove, -P.CastkaFaktura, ")
        Sql.AppendLine(vbTab & "P.DUZP, P.SazbaDPH,")
        Sql.AppendLine(vbTab & "P.IDProvozy, P.Splatnost,  P.ID, 0, GETDATE(), NULL, NULL") ' Komerční doklad se uhrazuje samostatně
        Sql.AppendLine("FROM Pohledavky P")
        Sql.AppendLine("LEFT JOIN Pohledavky PDobr ON PDobr.IDPohledavkyDobr=P.ID")
        Sql.AppendLine("INNER JOIN PopisyPohledavek PP ON PP.ID=P.IDPopisyPohledavek " & vbTab)
        ' A claim qualifies only if it is not itself a cancellation and nothing cancels it yet, so
        ' running the batch twice adds no second cancellation. Where may use aliases P, PP and
        ' PDobr.
        Sql.AppendLine("WHERE (P.IDPohledavkyDobr IS NULL AND PDobr.ID IS NULL) AND (" & Where & ")")

        ' Claims whose IDPohledavkySkrytaV points to an original just cancelled, for the same
        ' client, get their own cancellation, and its SkrytaV is set to the first cancellation's
        ' ID.
        Sql.AppendLine("INSERT INTO #" & PredponaPromennych & "DP (ID, IDKlienti, IDKarty, IDObjednavky, TypSluzby, Zkratka, Popis, IDZdroje, CastkaHotove, CastkaFaktura,  ")
        Sql.AppendLine(vbTab & "DUZP, SazbaDPH, IDProvozy,Splatnost," & vbTab & "IDPohledavkyDobr, KartaRucne, Vlozeno, Uhrazeno, IDTypyKontUhrazeno, SkrytaV) ")
        Sql.AppendLine("SELECT NEWID(), P.IDKlienti, NULL, P.IDObjednavky, PP.TypSluzby, PP.Zkratka, LEFT(PP.Popis + ' - STORNO',50), P.IDZdroje, -P.CastkaHotove, -P.CastkaFaktura, ")
        Sql.AppendLine(vbTab & "P.DUZP, P.SazbaDPH,")
        Sql.AppendLine(vbTab & "P.IDProvozy, P.Splatnost,  P.ID, 0, GETDATE(), NULL, NULL, DP.ID") ' Komerční doklad se uhrazuje samostatně
        Sql.AppendLine("FROM #" & PredponaPromennych & "DP DP")
        Sql.AppendLine("INNER JOIN Pohledavky PPu ON PPu.ID=DP.IDPohledavkyDobr")
        Sql.AppendLine("LEFT JOIN Pohledavky P ON P.IDPohledavkySkrytaV=PPu.ID AND P.IDKlienti=PPu.IDKlienti")
        Sql.AppendLine("INNER JOIN PopisyPohledavek PP ON PP.ID=P.IDPopisyPohledavek " & vbTab)
        Sql.AppendLine("LEFT JOIN Pohledavky PDobr ON PDobr.IDPohledavkyDobr=P.ID")
        Sql.AppendLine("WHERE (P.IDPohledavkyDobr IS NULL AND PDobr.ID IS NULL)")

        ' Each original gets a payment for what is still open. CastkaHotove 100 with payments of
        ' 30 gives a row of 70, and rows of 0 are removed next.
        Sql.AppendLine("INSERT INTO #" & PredponaPromennych & "DU (ID, IDTypyKont, Castka, Uhrazeno)")
        Sql.AppendLine("SELECT P.ID, dbo.DejTypKontaProTypSluzby(PP.TypSluzby), P.CastkaHotove - ISNULL(SUM(U.Castka),0), GETDATE()")
        Sql.AppendLine("FROM Pohledavky P")
        Sql.AppendLine("INNER JOIN PopisyPohledavek PP ON PP.ID=P.IDPopisyPohledavek")
        Sql.AppendLine("INNER JOIN #" & PredponaPromennych & "DP DP ON DP.IDPohledavkyDobr=P.ID ")
        Sql.AppendLine("LEFT JOIN Uhrady U ON U.IDPohledavky = P.ID ")
        Sql.AppendLine("GROUP BY P.ID, PP.TypSluzby, P.CastkaHotove")
        Sql.AppendLine("DELETE FROM #" & PredponaPromennych & "DU WHERE Castka=0")

        ' Each of those rows is mirrored on the cancellation with the amount negated, so 70
        ' becomes -70. At this point #DU holds only the rows for the open remainders.
        Sql.AppendLine("INSERT INTO #" & PredponaPromennych & "DU (ID, IDTypyKont, Castka, Uhrazeno)")
        Sql.AppendLine("SELECT DP.ID, DU.IDTypyKont, -DU.Castka, DU.Uhrazeno")
        Sql.AppendLine("FROM #" & PredponaPromennych & "DU DU")
        Sql.AppendLine("INNER JOIN #" & PredponaPromennych & "DP DP ON DP.IDPohledavkyDobr=DU.ID ")

        ' Existing payments are reversed on the cancellation with their original dates. In the
        ' example it gets -70 and -30, which together match its -100.
        Sql.AppendLine("INSERT INTO #" & PredponaPromennych & "DU (ID, IDTypyKont, Castka, Uhrazeno)")
        Sql.AppendLine("SELECT DP.ID, U.IDTypyKont, -U.Castka, U.Datum")
        Sql.AppendLine("FROM Pohledavky P")
        Sql.AppendLine("INNER JOIN #" & PredponaPromennych & "DP DP ON DP.IDPohledavkyDobr=P.ID ")
        Sql.AppendLine("INNER JOIN Uhrady U ON U.IDPohledavky = P.ID ")

        Sql.AppendLine("INSERT INTO @" & PredponaPromennych & "DP SELECT * FROM #" & PredponaPromennych & "DP")
        Sql.AppendLine("INSERT INTO @" & PredponaPromennych & "DU SELECT * FROM #" & PredponaPromennych & "DU")
        Sql.AppendLine("DROP TABLE #" & PredponaPromennych & "DP")
        Sql.AppendLine("DROP TABLE #" & PredponaPromennych & "DU")

        Return Sql
    End Function

    ''' <summary>
    ''' After the procedure call, dbo.VystavVratky is called only for cancellations whose Zdroje row
    ''' has Uhrazovat=1, using the logged user or -6 when nobody is logged in.
    ''' </summary>
    Public Shared Function ZavolejStornoPohledavek(Where As String _
                                                   , PredponaPromennych As String _
                                                   ) As String

        Dim Sql As StringBuilder = ZavolejStornoPohledavekCore(Where, PredponaPromennych)

        Sql.AppendLine(ZavolejVlozPlatbyAPohledavky(New NazvyTabulek With {.Pohledavky = "@" & PredponaPromennych & "DP", _
                                                                           .Uhrady = "@" & PredponaPromennych & "DU"}))

        Sql.AppendLine("DECLARE @" & PredponaPromennych & "DP2 GuidList")
        Sql.AppendLine("INSERT INTO @" & PredponaPromennych & "DP2")
        Sql.AppendLine("SELECT DP.ID")
        Sql.AppendLine("FROM @" & PredponaPromennych & "DP DP")
        Sql.AppendLine("INNER JOIN Zdroje Z ON Z.ID=DP.IDZdroje")
        Sql.AppendLine("WHERE Z.Uhrazovat=1")

        Dim UserID As Int16 = If(Jadro.PrihlasenyUzivatel IsNot Nothing, Jadro.PrihlasenyUzivatel.ID, -6)

        Sql.AppendLine("EXEC dbo.VystavVratky @" & PredponaPromennych & "DP2, 9," & clsSQLDatabase.NotNull(UserID) & ",''")

        Return Sql.ToString
    End Function

    ''' <summary>
    ''' Unlike the method above, this one passes every cancellation to dbo.VystavVratky with no
    ''' Zdroje filter, and always uses user -6.
    ''' </summary>
    Public Shared Function ZavolejStornoPohledavekZWebu(Where As String _
                                                   , PredponaPromennych As String _
                                                   ) As String

        Dim Sql As StringBuilder = ZavolejStornoPohledavekCore(Where, PredponaPromennych)

        Sql.AppendLine(ZavolejVlozPlatbyAPohledavkyZWebu(New NazvyTabulek With {.Pohledavky = "@" & PredponaPromennych & "DP", _
                                                                           .Uhrady = "@" & PredponaPromennych & "DU"}))

        Sql.AppendLine("DECLARE @" & PredponaPromennych & "DP2 GuidList")
        Sql.AppendLine("INSERT INTO @" & PredponaPromennych & "DP2")
        Sql.AppendLine("SELECT ID")
        Sql.AppendLine("FROM @" & PredponaPromennych & "DP")

        Const UserID As Int16 = -6

        Sql.AppendLine("EXEC dbo.VystavVratky @" & PredponaPromennych & "DP2, 9," & clsSQLDatabase.NotNull(UserID) & ",''")

        Return Sql.ToString
    End Function

    Public Shared Function PridejTextDoLogu(KousekSQL As String) As String
        Dim Sql As New StringBuilder
        Sql.AppendLine("UPDATE [" & clsPripojeni.ActualSystemCatalog & "].dbo.UlohyLogy")
        Sql.AppendLine("SET Zprava=ISNULL(Zprava,'') + CHAR(13) + CONVERT(VARCHAR,getdate(),108) + ' ' + " & KousekSQL & ",Zmeneno=GetDate(),Zmenil=" & Logged & "")
        Sql.AppendLine("WHERE ID=@IDLogu")

        Return Sql.ToString
    End Function

    ''' <summary>
    ''' The "#" prefix is added when missing. The triple cross join of sys.objects yields the object
    ''' count cubed rows, so 100 objects give up to 1,000,000. IDENTITY numbers the rows from 1 to
    ''' PocetRadku, as long as that many rows exist.
    ''' </summary>
    Protected Shared Function VytvorNumbersTabulku( _
            TempTableName As String, PocetRadku As Integer) As String
        If Not TempTableName.StartsWith("#") Then TempTableName = "#" & TempTableName

        Dim sSql As New StringBuilder

        sSql.AppendLine("SELECT TOP (" & PocetRadku & ") identity(int,1,1) as ID ")
        sSql.AppendLine("INTO " & TempTableName)
        sSql.AppendLine("FROM sys.objects O1")
        sSql.AppendLine("CROSS JOIN sys.objects O2")
        sSql.AppendLine("CROSS JOIN sys.objects O3")

        Return sSql.ToString
    End Function

End Class
