' Compares and aligns SQL Server schemas between the local connections and a reference server, and
' keeps a numbered log of change scripts in DBVerze and DBSkripty. DotazProRychlePorovnaniTabulek
' produces one checksum per table or view on each side, and DejRozdilneTabulky lists the names
' whose checksums disagree. For each listed name, VytvorChybejiciTabulku or OpravTabulku reads
' sp_help output and builds DDL. The growing script is replayed on the target inside BEGIN TRAN …
' ROLLBACK TRAN and the checksums are compared again, round after round, until nothing differs or
' a round adds nothing. Version numbers decide when stored scripts must be replayed from one side
' to the other.
Imports System.Xml, System.Data.OleDb, System.IO
Imports cz.solrovan.common, System.Text, System.Threading, System.Windows.Controls, System.Windows

Public Class clsPorovnaniDatabazi
    ''' <summary>
    ''' Registers the "RIN" connection again on every call, then reads MAX(ID) of DBVerze from it
    ''' and from the "System" connection. Both tables need at least one row, because a NULL maximum
    ''' cannot be stored in the Integer locals.
    ''' </summary>
    Private Shared Function DejVerzeDatabaze() As Verze
        clsSQLDatabase.InitConnection("RIN", "Data Source=dbserver.example;Initial Catalog=SyvaZa4;User ID=<user>;Password=<password>;")
        Dim RinDB As clsSQLDatabase = clsSQLDatabase.GetDatabase("RIN")
        Dim MyDB As clsSQLDatabase = clsSQLDatabase.GetDatabase("System")
        Dim MojeVerze As Integer = MyDB.SQL("SELECT MAX(ID) FROM DBVerze").Rows(0)(0)
        Dim VerzeNaRINovi As Integer = RinDB.SQL("SELECT MAX(ID) FROM DBVerze").Rows(0)(0)
        Dim V As New Verze
        V.MyVer = MojeVerze
        V.RinVer = VerzeNaRINovi
        Return V
    End Function

    ''' <summary>
    ''' Each call runs both version queries again, so the result reflects the current state of the
    ''' servers.
    ''' </summary>
    Public Shared Function JeNaRINoviStejnaVerzeDatabaze() As Boolean
        Dim V As Verze = DejVerzeDatabaze()
        Return V.RinVer = V.MyVer
    End Function

    ''' <summary>
    ''' Returns True only when the "RIN" side is strictly ahead, for example RIN 43 against local
    ''' 41. A lower RIN number also gives False.
    ''' </summary>
    Public Shared Function JeNaRINoviNovaVerzeDatabaze() As Boolean
        Dim V As Verze = DejVerzeDatabaze()
        Return V.RinVer > V.MyVer
    End Function

    ''' <summary>
    ''' The variable MyDB is bound to the "RIN" connection and RinDB to "System". The scripts and
    ''' version rows run on "RIN", and only the version rows run on "System". Nothing is written
    ''' when the two version numbers differ or when there are no scripts; an error dialog is shown
    ''' instead.
    ''' </summary>
    Public Shared Sub ZapisNovouVerziNaRINa(Skripty As IEnumerable(Of ZmenaVDatabazi))
        Dim V As Verze = DejVerzeDatabaze()
        Dim MyDB As clsSQLDatabase = clsSQLDatabase.GetDatabase("RIN")
        Dim RinDB As clsSQLDatabase = clsSQLDatabase.GetDatabase("System")
        If V.MyVer <> V.RinVer Then
            clsJadroISKAM.GetJadro.ErrorDialog("Lokální databáze nemá stejné číslo verze (" & V.MyVer & "), jako databáze na RINovi (" & V.RinVer & ").")
        ElseIf Skripty Is Nothing OrElse Skripty.Count = 0 Then
            clsJadroISKAM.GetJadro.ErrorDialog("Není co zapsat, nejsou předány žádné změny")
        Else
            Dim VKodu As String
            ' The new ID follows the RIN number. If both sides are at 41, the new version and all
            ' its DBSkripty rows get 42.
            Dim NovaVerze As Integer = V.RinVer + 1
            Dim VDotazu As New Text.StringBuilder()
            VDotazu.AppendLine("INSERT INTO DBVerze (ID, Zmenil, Zmeneno) VALUES (" & clsSQLDatabase.NotNull(NovaVerze) & "," & clsSQLDatabase.NotNull(clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID) & ",GetDate())")
            For Each S As ZmenaVDatabazi In Skripty
                VDotazu.AppendLine("INSERT INTO DBSkripty (IDDBVerze, Pripojeni, Skript) ")
                VDotazu.AppendLine("VALUES (" & clsSQLDatabase.NotNull(NovaVerze) & "," & clsSQLDatabase.NotNull(S.Pripojeni.ToString) & "," & clsSQLDatabase.NotNull(S.Skript) & ")")
            Next
            ' This snapshot is taken before the loop below appends the scripts, so VKodu holds
            ' only the DBVerze and DBSkripty INSERTs, while VDotazu ends up holding the inserts
            ' followed by every script.
            VKodu = VDotazu.ToString
            For Each S As ZmenaVDatabazi In Skripty
                ' Each script is preceded by a USE of the catalog belonging to its connection
                ' enum. This lets one batch touch several databases, with every script running in
                ' the database it was recorded for.
                VDotazu.AppendLine("USE [" & clsSQLDatabase.GetDatabase(S.Pripojeni.ToString).InitCatalog & "]")
                VDotazu.AppendLine(S.Skript)
            Next
            ' The version record and all scripts go to "RIN" as a single transactional call.
            ' "System" receives the bookkeeping rows only after that call returns.
            MyDB.SQL(VDotazu.ToString(), New clsSQLDatabase.QueryParams With {.Transaction = True})
            'neloguju, protože by se pak nedala připojit lokální databáze k síťové následným řádkem, protože by logovací tabulka byla už vytvořená
            RinDB.SQL(VKodu)
        End If
    End Sub

    ''' <summary>
    ''' stáhne si data z databáze na RINovi a zapíše je v lokální databázi
    ''' </summary>
    Public Shared Sub AktualizujMouDatabaziPodleRINa()
        ' The variable names are swapped here too: MyDB reads from "RIN" and RinDB writes to
        ' "System". Each version newer than the local maximum is copied together with its scripts
        ' and then executed locally.
        Dim V As Verze = DejVerzeDatabaze()
        Dim MyDB As clsSQLDatabase = clsSQLDatabase.GetDatabase("RIN")
        Dim RinDB As clsSQLDatabase = clsSQLDatabase.GetDatabase("System")

        ' Versions are taken in ascending ID order and each one is sent as a separate call. A
        ' failure at one version leaves the earlier versions already sent. For example, with local
        ' 40 and RIN 43, versions 41, 42 and 43 are applied in that order.
        For Each ZdrojovaVerze As DataRow In MyDB.SQL("SELECT * FROM DBVerze WHERE ID>" & V.MyVer & " ORDER BY ID").Rows
            Dim Skripty As DataTable = MyDB.SQL("SELECT * FROM DBSkripty WHERE IDDBVerze=" & CInt(ZdrojovaVerze("ID")))
            Dim SeznamSkriptu As New List(Of ZmenaVDatabazi)
            For Each DR As DataRow In Skripty.Rows
                ' The stored Pripojeni text is turned back into the enum by name. Enum.Parse
                ' throws for a name the enum lacks, which stops the whole update.
                SeznamSkriptu.Add(New ZmenaVDatabazi(CType([Enum].Parse(GetType(clsPripojeni.DatabazeEnum), DR("Pripojeni")), clsPripojeni.DatabazeEnum)) With {.Skript = DR("Skript")})
            Next
            Dim VDotazu As New Text.StringBuilder()
            ' The source ID is kept rather than a new one, so after the loop the local MAX(ID)
            ' equals the RIN maximum and JeNaRINoviStejnaVerzeDatabaze returns True.
            VDotazu.AppendLine("INSERT INTO DBVerze (ID, Zmenil, Zmeneno) VALUES (" & clsSQLDatabase.NotNull(ZdrojovaVerze("ID")) & "," & clsSQLDatabase.NotNull(clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID) & ",GetDate())")
            For Each S As ZmenaVDatabazi In SeznamSkriptu
                VDotazu.AppendLine("INSERT INTO DBSkripty (IDDBVerze, Pripojeni, Skript) ")
                VDotazu.AppendLine("VALUES (" & clsSQLDatabase.NotNull(ZdrojovaVerze("ID")) & "," & clsSQLDatabase.NotNull(S.Pripojeni.ToString) & "," & clsSQLDatabase.NotNull(S.Skript) & ")")
            Next
            For Each S As ZmenaVDatabazi In SeznamSkriptu
                VDotazu.AppendLine("USE [" & clsSQLDatabase.GetDatabase(S.Pripojeni.ToString).InitCatalog & "]")
                VDotazu.AppendLine(S.Skript)
            Next
            ' As in ZapisNovouVerziNaRINa, each script runs after a USE of its own catalog, and
            ' the version rows come first in the same transactional batch.
            RinDB.SQL(VDotazu.ToString(), New clsSQLDatabase.QueryParams With {.Transaction = True})
            'neloguju, protože by se pak nedala připojit lokální databáze k síťové následným řádkem, protože by logovací tabulka byla už vytvořená
        Next
    End Sub

    ''' <summary>
    ''' Produces a text report of differences only and builds no scripts. Here RIN is the master
    ''' side, so the report describes what the local databases lack compared with RIN.
    ''' </summary>
    Public Shared Function RozdilneTabulkyNaRINovi() As String
        clsSQLDatabase.InitConnection("RIN", "Data Source=dbserver.example;Initial Catalog=SyvaZa4;User ID=<user>;Password=<password>;")
        Dim RIN As clsSQLDatabase = clsSQLDatabase.GetDatabase("RIN")
        Dim RozdilneTabulky As New List(Of ZmenaVDatabazi)()
        Dim HlaseniChyb As New List(Of String)
        For Each P As KeyValuePair(Of clsPripojeni.DatabazeEnum, String) In clsPripojeni.SeznamDatabazi
            Select Case P.Key
                ' Siroty and System are never compared, in this method and in all the comparison
                ' methods below.
                Case clsPripojeni.DatabazeEnum.Siroty, clsPripojeni.DatabazeEnum.System
                    'nedělá nic
                Case Else
                    Dim VaseDB As clsSQLDatabase = clsSQLDatabase.GetDatabase(P.Key.ToString)
                    ' A database that is not connected is skipped silently, so it adds nothing to
                    ' the report.
                    If VaseDB.State <> clsSQLDatabase.States.Connected Then Continue For
                    ' The checksum query runs on RIN after a USE of the local catalog name. The
                    ' surrounding transaction is rolled back, so nothing done in the batch is
                    ' kept.
                    Dim KontrolniData As DataTable = RIN.SQL("BEGIN TRAN" & vbCrLf &
                                                                          "USE [" & VaseDB.InitCatalog & "]" & vbCrLf &
                                                                          DotazProRychlePorovnaniTabulek() & vbCrLf &
                                                                          " ROLLBACK TRAN")

                    Dim DataNaAnalyzu As DataTable = VaseDB.SQL(DotazProRychlePorovnaniTabulek)
                    ' The RIN rows are the master, so a name appears in the list when it exists on
                    ' RIN but is missing locally or has a different checksum. Objects found only
                    ' locally are never reported.
                    Dim Rozdilne As List(Of String) = DejRozdilneTabulky(KontrolniData, DataNaAnalyzu)
                    For Each Radek As String In Rozdilne
                        ' A name absent from the local checksum rows counts as missing, and any
                        ' other listed name counts as a different definition.
                        If DataNaAnalyzu.Select("TABLE_NAME=" & clsSQLDatabase.NotNullFiltr(Radek)).Length = 0 Then
                            HlaseniChyb.Add("Chybí tabulka/pohled " & Radek)
                        Else
                            HlaseniChyb.Add("Jiná definice tabulky/pohledu " & Radek)
                        End If
                    Next
            End Select
        Next
        ' Returns an empty string when no database differs.
        Return Join(HlaseniChyb.ToArray, vbCrLf)
    End Function

    ''' <summary>
    ''' Srovná data s databází na RINovi
    ''' </summary>
    ''' <returns>Seznam změn v databázi, které je potřeba na RINovi provést</returns>
    Public Shared Function SrovnejSRINem() As List(Of ZmenaVDatabazi)
        ' The local database is the master and RIN the target. The result holds one script per
        ' database; running it on RIN would make its checksums equal the local ones. Nothing is
        ' returned after any failure.
        clsSQLDatabase.InitConnection("RIN", "Data Source=dbserver.example;Initial Catalog=SyvaZa4;User ID=<user>;Password=<password>;")
        Dim RIN As clsSQLDatabase = clsSQLDatabase.GetDatabase("RIN")
        Dim RozdilneTabulky As New List(Of ZmenaVDatabazi)()
        For Each P As KeyValuePair(Of clsPripojeni.DatabazeEnum, String) In clsPripojeni.SeznamDatabazi
            Dim Dotaz As New Text.StringBuilder()
            ' Holds the length of Dotaz after the previous round. A round that adds no text would
            ' produce the same differences again forever, so the check below stops instead.
            Dim PocetZnakuDotazu As Integer = 0
            Select Case P.Key
                Case clsPripojeni.DatabazeEnum.Siroty, clsPripojeni.DatabazeEnum.System
                    'nedělá nic
                Case Else
                    Dim VaseDB As clsSQLDatabase = clsSQLDatabase.GetDatabase(P.Key.ToString)
                    If VaseDB.State <> clsSQLDatabase.States.Connected Then Continue For
                    ' The local checksums are read once, because the local side is never changed
                    ' during the loop.
                    Dim VaseData As DataTable = VaseDB.SQL(DotazProRychlePorovnaniTabulek)
                    While True
                        ' The scripts gathered so far run before the checksum query inside a
                        ' transaction that is rolled back. The checksums therefore show RIN as it
                        ' would be after the proposed changes, without changing it.
                        Dim KontrolniData As DataTable = RIN.SQL("BEGIN TRAN" & vbCrLf &
                                                                          "USE [" & VaseDB.InitCatalog & "]" & vbCrLf &
                                                                          Dotaz.ToString & DotazProRychlePorovnaniTabulek() & vbCrLf &
                                                                          " ROLLBACK TRAN")

                        ' Master is the local data, so only objects present locally are brought
                        ' over. Objects found only on RIN are left alone.
                        Dim Rozdilne As List(Of String) = DejRozdilneTabulky(VaseData, KontrolniData)

                        If Rozdilne.Count = 0 Then
                            'sjednoceno
                            If Dotaz.Length > 0 Then RozdilneTabulky.Add(New ZmenaVDatabazi(P.Key) With {.Skript = Dotaz.ToString})
                            Exit While
                        Else
                            For Each T As String In Rozdilne
                                ' A name missing from the simulated RIN state gets a CREATE
                                ' script. A name that exists there with a different checksum gets
                                ' ALTER statements.
                                If KontrolniData.Select("TABLE_NAME=" & clsSQLDatabase.NotNullFiltr(T)).Length = 0 Then
                                    'chybí tabulka
                                    Dim DotazProVytvoreniTabulky As String = VytvorChybejiciTabulku(VaseDB, T)
                                    If DotazProVytvoreniTabulky Is Nothing Then
                                        clsJadroISKAM.GetJadro.ErrorDialog("Nepovedlo se sestavit vytvářecí dotaz pro tabulku " & T)
                                        Return Nothing
                                    Else
                                        Dotaz.AppendLine(DotazProVytvoreniTabulky)
                                    End If
                                Else
                                    'jiná tabulka => pokusit se ji sjednotit
                                    Dim Oprava As String = OpravTabulku(VaseDB, RIN, T, "USE [" & VaseDB.InitCatalog & "]" & vbCrLf & Dotaz.ToString)
                                    If Oprava Is Nothing Then
                                        clsJadroISKAM.GetJadro.ErrorDialog("Nepovedlo se sestavit dotaz pro opravu tabulky " & T)
                                        Return Nothing
                                    Else
                                        Dotaz.AppendLine(Oprava)
                                    End If
                                End If
                            Next
                            ' For example, if round one grows Dotaz from 0 to 350 characters and
                            ' round two still finds differences but Dotaz stays at 350, the
                            ' structure cannot be aligned and the method stops.
                            If PocetZnakuDotazu = Dotaz.Length Then
                                clsJadroISKAM.GetJadro.ErrorDialog("Nepodařilo se sjednotit strukturu databáze (tabulky " & Join(Rozdilne.ToArray, ",") & ").")
                                Return Nothing
                            End If
                            PocetZnakuDotazu = Dotaz.Length
                        End If
                    End While
            End Select
        Next
        Return RozdilneTabulky
    End Function


    ''' <summary>
    ''' Vytvoří chybějící tabulku nebo pohled
    ''' </summary>
    ''' <returns>Dotaz pro vytvoření tabulky nebo pohledu, Nothing pokud nejde o tabulku ani pohled</returns>
    Private Shared Function VytvorChybejiciTabulku(DB As clsSQLDatabase, Nazev As String) As String
        'musíme ji takplétit nějak ručně (vcetně indexů a
        Dim V As New StringBuilder
        ' The code reads these sp_help result sets: 0 holds the object type, 1 the columns, 2 the
        ' identity data, 5 the indexes and 6 the constraints. Sets 5 and 6 are read only after
        ' their presence is checked.
        Dim Data As DataSet = DB.SQLDS("EXEC sp_help " & clsSQLDatabase.NotNull(Nazev), New clsSQLDatabase.QueryParams())
        If CStr(Data.Tables(0).Rows(0)("Type")) = "user table" Then
            V.AppendLine("CREATE TABLE [" & Nazev & "] (")
            Dim Prvni As Boolean = True
            ' The Prvni flag puts commas only between column definitions, so the list has no
            ' leading comma.
            For Each DR As DataRow In Data.Tables(1).Rows
                If Not Prvni Then
                    V.AppendLine(",")
                Else
                    Prvni = False
                End If
                V.Append(RowDefinition(DR, Data))
            Next

            ' With no index result set the table is closed right away, with no key or index
            ' statements.
            If Data.Tables.Count > 5 Then
                'primární klíče
                For Each DR As DataRow In Data.Tables(5).Select("index_description LIKE '%primary key%'")
                    V.AppendLine(",")
                    V.Append("PRIMARY KEY ")
                    If CStr(DR("index_description")).Contains("nonclustered") Then
                        V.Append("NONCLUSTERED ")
                    Else
                        V.Append("CLUSTERED ")
                    End If
                    ' sp_help marks descending key columns with "(-)". For example "ID, Datum(-)"
                    ' becomes "(ID, Datum DESC)".
                    V.Append("(" & CStr(DR("index_keys")).Replace("(-)", " DESC") & ")")
                Next
                ' The table is closed here, before the index loop, because the remaining indexes
                ' need the table and are written as separate CREATE INDEX statements after it.
                V.AppendLine(")")
                'indexy
                For Each DR As DataRow In Data.Tables(5).Select("index_description NOT LIKE '%primary key%'")
                    V.Append("CREATE ")
                    If CStr(DR("index_description")).Contains("unique") Then
                        V.Append("UNIQUE ")
                    End If
                    If CStr(DR("index_description")).Contains("nonclustered") Then
                        V.Append("NONCLUSTERED ")
                    Else
                        V.Append("CLUSTERED ")
                    End If
                    V.Append("INDEX " & DR("index_name") & " ON [" & Nazev & "] ")
                    V.AppendLine("(" & CStr(DR("index_keys")).Replace("(-)", " DESC") & ")")
                Next
            Else
                V.AppendLine(")")
            End If
            Return V.ToString
        ElseIf CStr(Data.Tables(0).Rows(0)("Type")) = "view" Then
            ' A view is rebuilt from its stored definition text. GO lines are placed around it
            ' because a CREATE VIEW statement must be the only statement in its batch.
            Dim S As String = DB.SQL("SELECT VIEW_DEFINITION FROM INFORMATION_SCHEMA.VIEWS WHERE TABLE_NAME=" & clsSQLDatabase.NotNull(Nazev)).Rows(0)(0)
            V.AppendLine()
            V.AppendLine("GO")
            V.AppendLine(S)
            V.AppendLine("GO")
            ' Views whose names end in "FT" also get a unique clustered index on their ID column.
            If Nazev.EndsWith("FT") Then
                'u sloupců FT pohledů přidávám primární klíč
                V.AppendLine("CREATE UNIQUE CLUSTERED INDEX [ID] ON " & Nazev & " ([ID])")
                V.AppendLine("GO")
            End If
            Return V.ToString
        Else
            ' Any object type other than a user table or a view yields Nothing, which the callers
            ' report as an error and then stop.
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds one column clause from a row of sp_help result set 1, in the form name, type, size,
    ''' nullability, identity and default, for example "Cena decimal(10,2) NOT NULL DEFAULT ((0))".
    ''' </summary>
    Private Shared Function RowDefinition(DR As DataRow, DS As DataSet) As String
        Dim V As New StringBuilder
        Dim TypPromenne As String = DR("Type")
        V.Append(DR("Column_name") & " " & TypPromenne)
        Select Case TypPromenne
            Case "varchar", "varbinary", "char", "binary"
                ' A Length of -1 means MAX. Otherwise Length is used as the size.
                If DR("Length") = -1 Then
                    V.Append("(MAX)")
                Else
                    V.Append("(" & CStr(DR("Length")) & ")")
                End If
            Case "nvarchar", "nchar"
                If DR("Length") = -1 Then
                    V.Append("(MAX)")
                Else
                    ' For nvarchar and nchar, sp_help reports Length in bytes, two per character,
                    ' so 100 becomes nvarchar(50).
                    V.Append("(" & CInt(DR("Length")) / 2 & ")")
                End If
            Case "decimal", "numeric"
                V.Append("(" & CStr(DR("Prec")) & "," & CStr(DR("Scale")) & ")")
        End Select
        ' Any Nullable value other than "yes" is written as NOT NULL.
        If DR("Nullable") = "yes" Then
            V.Append(" NULL")
        Else
            V.Append(" NOT NULL")
        End If
        'identity (jsou-li sloupce s vlastností identity
        If DS.Tables(2).Select("Identity=" & clsSQLDatabase.NotNullFiltr(DR("Column_name"))).Length > 0 Then
            ' Seed and increment are read from the first row of the identity result set. That set
            ' is already filtered to this column.
            V.Append(" IDENTITY (" & DS.Tables(2).Rows(0)("Seed") & "," & DS.Tables(2).Rows(0)("Increment") & ")")
        End If
        'togo default
        If DS.Tables.Count > 6 Then
            ' A default is added only when exactly one "DEFAULT on column <name>" constraint
            ' matches. constraint_keys supplies the default expression text.
            If DS.Tables(6).Select("constraint_type='DEFAULT on column " & CStr(DR("Column_name")) & "'").Length = 1 Then
                'ok
                Dim modifiedDR As DataRow = DS.Tables(6).Select("constraint_type='DEFAULT on column " & CStr(DR("Column_name")) & "'")(0)

                V.Append(" DEFAULT " & CStr(modifiedDR("constraint_keys")))
            End If
        End If

        Return V.ToString
    End Function

    ''' <summary>
    ''' ALTER COLUMN does not accept the IDENTITY or DEFAULT parts, so the full definition is cut
    ''' after its NULL or NOT NULL. For example "Cena decimal(10,2) NOT NULL DEFAULT ((0))" becomes
    ''' "Cena decimal(10,2) NOT NULL".
    ''' </summary>
    Private Shared Function DefiniceSloupceProZmenu(DR As DataRow, DS As DataSet) As String
        Dim Definice As String = RowDefinition(DR, DS)
        Dim Nulovost As String = If(CStr(DR("Nullable")) = "yes", " NULL", " NOT NULL")
        Return Definice.Substring(0, Definice.IndexOf(Nulovost, StringComparison.Ordinal) + Nulovost.Length)
    End Function

    ''' <summary>
    ''' Compares whole key entries, ignoring case and the "(-)" descending marker. For example "ID,
    ''' Datum(-)" matches "datum" but not "Dat".
    ''' </summary>
    Private Shared Function JeSloupecVKlicich(Klice As String, Sloupec As String) As Boolean
        For Each K As String In Klice.Split(","c)
            If String.Equals(K.Replace("(-)", "").Trim(), Sloupec, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Data describes the wanted table, read from MyDB. ModifikovanaData describes the target table
    ''' after the given script is replayed in a rolled-back transaction. The DDL built here moves
    ''' the target toward the wanted definition, and Nothing comes back when no DDL was needed.
    ''' </summary>
    Private Shared Function OpravTabulku(MyDB As clsSQLDatabase, RemDB As clsSQLDatabase, Nazev As String, DotazProOpravuDatabaze As String) As String
        'u tabulek - sloupce indexy
        'u pohledů - jejich obsah 
        'ostatní co existuje jen na RINovi nechat být
        Dim V As New StringBuilder
        Dim Data As DataSet = MyDB.SQLDS("EXEC sp_help " & clsSQLDatabase.NotNull(Nazev))
        Dim ModifikovanaData As DataSet = RemDB.SQLDS("BEGIN TRAN" & vbCrLf &
                                                      DotazProOpravuDatabaze &
                                                      "EXEC sp_help " & clsSQLDatabase.NotNull(Nazev) & vbCrLf &
                                                      " ROLLBACK TRAN")

        If CStr(Data.Tables(0).Rows(0)("Type")) = "user table" Then
            'smazat přebytečné sloupce nejdříve
            For Each DR As DataRow In ModifikovanaData.Tables(1).Rows
                ' A column found only on the target is removed in three steps: its default
                ' constraint, then the indexes that use it, then the column. SQL Server refuses to
                ' drop a column that a default or an index still references.
                If Data.Tables(1).Select("Column_name=" & clsSQLDatabase.NotNullFiltr(CStr(DR("Column_name")))).Length = 0 Then
                    'budu mazat

                    'nejdříve DEFAULT NA 0
                    For Each RR As DataRow In If(ModifikovanaData.Tables.Count > 6, ModifikovanaData.Tables(6).Select("constraint_type='DEFAULT on column " & CStr(DR("Column_name")) & "'"), New DataRow() {})
                        V.AppendLine("ALTER TABLE [" & Nazev & "] DROP CONSTRAINT " & CStr(RR("constraint_name")))
                    Next

                    'pak všechny vazby s ním v indexech (s nejvyšší pravděpodobností budou mít jen jeden)
                    For Each RR As DataRow In If(ModifikovanaData.Tables.Count > 5, ModifikovanaData.Tables(5).Select("index_keys LIKE '%" & CStr(DR("Column_name")) & "%'"), New DataRow() {}) 'filtruju už jen na tabulky, kterým to nenáleží
                        ' The LIKE filter also matches substrings, for example "ID" inside
                        ' "IDKlient", so only indexes whose key list really contains the column
                        ' are dropped.
                        If Not JeSloupecVKlicich(CStr(RR("index_keys")), CStr(DR("Column_name"))) Then Continue For
                        V.AppendLine("DROP INDEX " & CStr(RR("index_name")) & " ON [" & Nazev & "]")
                    Next

                    'pak smazat sloupec
                    V.AppendLine("ALTER TABLE [" & Nazev & "] DROP COLUMN " & CStr(DR("Column_name")))
                End If
            Next
            'zda existuje sloupec, který není u mne
            Dim BylaPridavanaVazba As Boolean = False
            ' A column missing on the target is added with its full definition, including identity
            ' and default. The flag then postpones the index and default sync.
            For Each DR As DataRow In Data.Tables(1).Rows
                If ModifikovanaData.Tables(1).Select("Column_name=" & clsSQLDatabase.NotNullFiltr(CStr(DR("Column_name")))).Length = 0 Then
                    'chybí mi
                    V.AppendLine("ALTER TABLE [" & Nazev & "] ADD " & RowDefinition(DR, Data))
                    BylaPridavanaVazba = True
                Else
                    'nechybí => zkontroluju, zda má stejný datový typ, jinak ho upravím
                    Dim MyRow As DataRow = ModifikovanaData.Tables(1).Select("Column_name=" & clsSQLDatabase.NotNullFiltr(CStr(DR("Column_name"))))(0)
                    ' Type, length, precision, scale and nullability are compared, and a NULL size
                    ' counts as 0. Any mismatch produces an ALTER COLUMN carrying the wanted type
                    ' and nullability.
                    If MyRow("Type") <> DR("Type") OrElse
                        clsGlobalTools.IsNull(MyRow("Length"), 0) <> clsGlobalTools.IsNull(DR("Length"), 0) OrElse
                        clsGlobalTools.IsNull(MyRow("Prec"), 0) <> clsGlobalTools.IsNull(DR("Prec"), 0) OrElse
                        clsGlobalTools.IsNull(MyRow("Scale"), 0) <> clsGlobalTools.IsNull(DR("Scale"), 0) OrElse
                        MyRow("Nullable") <> DR("Nullable") Then
                        V.AppendLine("ALTER TABLE [" & Nazev & "] ALTER COLUMN " & DefiniceSloupceProZmenu(DR, Data))
                    End If
                End If
            Next
            ' When a column was added, indexes and defaults are left for later. The caller's next
            ' round compares again with this script applied and then reaches the branch below.
            If BylaPridavanaVazba Then
                'tady se neřeší
                Return V.ToString
            Else
                ' Indexes are matched by their key list, not by name. An index on the same keys
                ' under another name counts as present.
                For Each DR As DataRow In If(Data.Tables.Count > 5, Data.Tables(5).Select(), New DataRow() {})
                    If ModifikovanaData.Tables.Count < 6 OrElse ModifikovanaData.Tables(5).Select("index_keys=" & clsSQLDatabase.NotNullFiltr(DR("index_keys"))).Length = 0 Then
                        'vytvořit vazbu
                        V.AppendLine(DotazProVytvoreniIndexu(DR("index_description"), DR("index_keys"), DR("index_name"), Nazev))
                    End If
                Next
                For Each DR As DataRow In If(Data.Tables.Count > 6, Data.Tables(6).Select(), New DataRow() {})
                    ' Only default constraints are synced. Each missing one is added without a
                    ' name, for the column named in constraint_type after the "DEFAULT on column "
                    ' prefix.
                    If CStr(DR("constraint_type")).StartsWith("DEFAULT on column") Then
                        If ModifikovanaData.Tables.Count < 7 OrElse ModifikovanaData.Tables(6).Select("constraint_type=" & clsSQLDatabase.NotNullFiltr(DR("constraint_type"))).Length = 0 Then
                            'vytvořit vazbu
                            V.AppendLine("ALTER TABLE [" & Nazev & "] " & "ADD DEFAULT " & DR("constraint_keys") & " FOR " & CStr(DR("constraint_type")).Replace("DEFAULT on column ", ""))
                        End If
                    End If
                Next
            End If
        ElseIf CStr(Data.Tables(0).Rows(0)("Type")) = "view" Then
            'opravit pohled 
            Dim DefinicePohledu As String = MyDB.SQL("SELECT VIEW_DEFINITION FROM INFORMATION_SCHEMA.VIEWS WHERE TABLE_NAME=" & clsSQLDatabase.NotNull(Nazev)).Rows(0)(0)
            V.AppendLine()
            V.AppendLine("GO")
            ' The stored text is turned into an ALTER VIEW. The replacement is case-sensitive, so
            ' only the exact text "CREATE VIEW" is changed.
            V.AppendLine(DefinicePohledu.Replace("CREATE VIEW", "ALTER VIEW"))
            V.AppendLine("GO")
            If Nazev.EndsWith("FT") Then
                'u sloupců FT pohledů přidávám primární klíč
                V.AppendLine("CREATE UNIQUE CLUSTERED INDEX [ID] ON " & Nazev & " ([ID])")
                V.AppendLine("GO")
            End If
        End If

        ' Nothing tells the caller that no DDL could be built, and the caller then stops with an
        ' error.
        If V.Length = 0 Then
            Return Nothing
        Else
            Return V.ToString
        End If
    End Function

    ''' <summary>
    ''' Primary keys are added through ALTER TABLE without using the index name. Other indexes
    ''' become CREATE [UNIQUE] CLUSTERED or NONCLUSTERED INDEX statements. The primary key check
    ''' comes first, so a unique primary key description never reaches the CREATE branch.
    ''' </summary>
    Private Shared Function DotazProVytvoreniIndexu(Popis As String, Keys As String, Nazev As String, Tabulka As String) As String
        Dim V As New StringBuilder
        If Popis.Contains("primary key") Then
            V.Append("ALTER TABLE " & Tabulka & " ADD PRIMARY KEY (" & Keys.Replace("(-)", " DESC") & ")" & vbCrLf)
        Else
            V.Append("CREATE ")
            If Popis.Contains("unique") Then
                V.Append("UNIQUE ")
            End If
            If Popis.Contains("nonclustered") Then
                V.Append("NONCLUSTERED ")
            Else
                V.Append("CLUSTERED ")
            End If
            V.Append("INDEX " & Nazev & " ON " & Tabulka)
            V.AppendLine(" (" & Keys.Replace("(-)", " DESC") & ")")
        End If
        Return V.ToString
    End Function

    ''' <summary>
    ''' The query returns one row per catalog and object name. Each row holds CHECKSUM_AGG over the
    ''' columns, the view text, the index keys, the check clauses, the foreign key column pairs and
    ''' the identity column names. It shows only that something differs, not what.
    ''' </summary>
    Private Shared Function DotazProRychlePorovnaniTabulek() As String
        Dim V As New StringBuilder
        V.AppendLine("SELECT TABLE_CATALOG, TABLE_NAME, CHECKSUM_AGG(check_sum) as check_sum")
        V.AppendLine("FROM (")
        V.AppendLine("-- tabulky")
        ' Defaults are normalised from "((0))" to "(0)", and xml columns are treated as
        ' varchar(8000). The CZECH_CS_AI collation makes the comparison case-sensitive but
        ' accent-insensitive.
        V.AppendLine("SELECT C.TABLE_CATALOG, C.TABLE_NAME, CHECKSUM_AGG(CHECKSUM(C.COLUMN_NAME COLLATE CZECH_CS_AI," &
                        " REPLACE(REPLACE(C.COLUMN_DEFAULT,'((','('),'))',')') COLLATE CZECH_CS_AI," &
                        " UPPER(C.IS_NULLABLE) COLLATE CZECH_CS_AI," &
                        " CASE WHEN C.DATA_TYPE='xml' THEN 'varchar' ELSE C.DATA_TYPE END COLLATE CZECH_CS_AI," &
                        " CASE WHEN C.DATA_TYPE='xml' THEN 8000 ELSE C.CHARACTER_MAXIMUM_LENGTH END," &
                    " CASE WHEN C.DATA_TYPE='decimal' THEN C.NUMERIC_PRECISION END," &
                    " CASE WHEN C.DATA_TYPE='decimal' THEN NUMERIC_SCALE END)) as check_sum")
        V.AppendLine("FROM INFORMATION_SCHEMA.COLUMNS C")
        ' Tables whose names start with KlientiZImportu are left out of the column and identity
        ' checksums.
        V.AppendLine("WHERE C.TABLE_NAME NOT LIKE 'KlientiZImportu%'")
        V.AppendLine("GROUP BY C.TABLE_CATALOG, C.TABLE_NAME")
        V.AppendLine("UNION ALL")
        V.AppendLine("-- pohledy")
        ' Spaces, line breaks and square brackets are removed before the checksum, so view
        ' definitions that differ only in formatting or quoting count as equal.
        V.AppendLine("SELECT TABLE_CATALOG, TABLE_NAME, CHECKSUM(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(VIEW_DEFINITION,' ',''),CHAR(10),''),CHAR(13),''),']',''),'[',''))")
        V.AppendLine("FROM INFORMATION_SCHEMA.VIEWS ")
        V.AppendLine("UNION ALL")
        V.AppendLine("-- indexy (hlídá i primární klíče)")
        V.AppendLine("SELECT TABLE_CATALOG, TABLE_NAME, CHECKSUM_AGG(CHECKSUM(keyno, c.name))as check_sum")
        V.AppendLine("FROM sysindexkeys col")
        V.AppendLine("INNER JOIN syscolumns c on c.colid =col.colid and c.id=col.id ")
        V.AppendLine("INNER JOIN sysindexes si ON si.id=col.id AND si.indid=col.indid AND NOT (si.root=0 AND si.indid=0) AND si.status<8388608")
        V.AppendLine("INNER JOIN INFORMATION_SCHEMA.TABLES t ON col.id=OBJECT_ID(TABLE_NAME)")
        V.AppendLine("GROUP BY TABLE_CATALOG, TABLE_NAME ")
        V.AppendLine("UNION ALL")
        V.AppendLine("-- check constraints")
        V.AppendLine("SELECT TC.TABLE_CATALOG, TC.TABLE_NAME, CHECKSUM_AGG(CHECKSUM(LOWER(CC.CHECK_CLAUSE)))")
        V.AppendLine("FROM INFORMATION_SCHEMA.CHECK_CONSTRAINTS CC")
        V.AppendLine("INNER JOIN  INFORMATION_SCHEMA.TABLE_CONSTRAINTS TC ON TC.CONSTRAINT_NAME = CC.CONSTRAINT_NAME ")
        V.AppendLine("GROUP BY TC.TABLE_CATALOG, TC.TABLE_NAME")
        V.AppendLine("UNION ALL")
        V.AppendLine("-- reference mezi tabulkami")
        V.AppendLine("SELECT T1.TABLE_CATALOG, T1.TABLE_NAME, CHECKSUM_AGG(CHECKSUM(C1.name, T2.TABLE_NAME, C2.name))")
        V.AppendLine("FROM sysreferences sfk")
        V.AppendLine("INNER JOIN INFORMATION_SCHEMA.TABLES T1 ON sfk.fkeyid = OBJECT_ID(T1.TABLE_NAME)")
        V.AppendLine("INNER JOIN INFORMATION_SCHEMA.TABLES T2 ON sfk.rkeyid = OBJECT_ID(T2.TABLE_NAME)")
        V.AppendLine("INNER JOIN syscolumns C1 ON C1.colid=fkey1 AND C1.id=OBJECT_ID(T1.TABLE_NAME)")
        V.AppendLine("INNER JOIN syscolumns C2 ON C2.colid=rkey1 AND C2.id=OBJECT_ID(T2.TABLE_NAME)")
        V.AppendLine("GROUP BY T1.TABLE_CATALOG, T1.TABLE_NAME ")
        V.AppendLine("UNION ALL")
        V.AppendLine("-- autoincrement sloupce (porovnává pouhou existenci a název sloupce, ne seed a increment, ale to stejně nejde moc změnit za chodu)")
        V.AppendLine("SELECT T.TABLE_CATALOG, T.TABLE_NAME, CHECKSUM_AGG(CHECKSUM(SC.name))")
        V.AppendLine("FROM syscolumns SC")
        V.AppendLine("INNER JOIN INFORMATION_SCHEMA.TABLES T ON SC.id=OBJECT_ID(T.TABLE_NAME) AND T.TABLE_TYPE='BASE TABLE'")
        V.AppendLine("WHERE (SC.status & 128) = 128")
        V.AppendLine("   AND T.TABLE_NAME NOT LIKE 'KlientiZImportu%'")
        V.AppendLine("GROUP BY T.TABLE_CATALOG, T.TABLE_NAME) T ")
        ' The dtproperties table is never compared.
        V.AppendLine("WHERE TABLE_NAME<>'dtproperties'")
        V.AppendLine("GROUP BY TABLE_CATALOG, TABLE_NAME ")
        V.AppendLine("ORDER BY TABLE_CATALOG, TABLE_NAME ")
        Return V.ToString
    End Function

    ''' <summary>
    ''' Only Master rows are examined, so objects found only in Slave are never listed. A missing
    ''' name starting with "_", or the name TEMP234214, is ignored, but such a name is still listed
    ''' if both sides have it with different checksums. A name with several Slave rows is not
    ''' listed.
    ''' </summary>
    Private Shared Function DejRozdilneTabulky(Master As DataTable, Slave As DataTable) As List(Of String)
        Dim Rozdilne As New List(Of String)()
        For Each DR As DataRow In Master.Rows
            Dim JmenoTabulky As String = DR("TABLE_NAME")
            Dim ShodneTabulkyNaSlave() As DataRow = Slave.Select("TABLE_NAME=" & clsSQLDatabase.NotNullFiltr(JmenoTabulky))
            If ShodneTabulkyNaSlave.Length = 0 AndAlso Not JmenoTabulky.StartsWith("_") AndAlso JmenoTabulky <> "TEMP234214" Then
                Rozdilne.Add(JmenoTabulky)
            End If
            If ShodneTabulkyNaSlave.Length = 1 AndAlso CInt(ShodneTabulkyNaSlave(0)("check_sum")) <> CInt(DR("check_sum")) Then
                Rozdilne.Add(JmenoTabulky)
            End If
        Next
        Return Rozdilne
    End Function
    ''' <summary>
    ''' porovná lokální databázi se vzdálenou
    ''' </summary>
    ''' <returns>True, pokud se podařilo databáze sjednotit</returns>
    Public Shared Function SrovnejDleMeDatabaze(IDVzdaleneSystemovaDatabaze As String, InfoCallback As Action(Of String, Integer)) As Boolean
        ' The target is the connection named by the argument. Its Pripojeni rows with Test=0 map
        ' each enum value to the catalog name used on that server. Changes are sent there only
        ' after every database has been aligned in simulation.
        Dim MyDB As clsSQLDatabase = clsSQLDatabase.GetDatabase(IDVzdaleneSystemovaDatabaze)
        Dim RozdilneTabulky As New List(Of ZmenaVDatabazi)()
        Dim SeznamDBPripojeni As New Dictionary(Of clsPripojeni.DatabazeEnum, String)
        Dim DT As DataTable = MyDB.SQL("SELECT * FROM Pripojeni WHERE Test=0")
        For Each DR As DataRow In DT.Rows
            Dim DBPripojeni As clsPripojeni.ParamValuePair = clsPripojeni.DejParamAndValue(DR)
            If Not DBPripojeni.IsSpecial Then
                Dim enumValue As clsPripojeni.DatabazeEnum
                If [Enum].TryParse(Of clsPripojeni.DatabazeEnum)(DBPripojeni.Param, enumValue) Then
                    ' Dictionary.Add throws when two rows parse to the same enum value.
                    SeznamDBPripojeni.Add(enumValue, DBPripojeni.Value)
                End If
            End If
        Next

        For Each P As KeyValuePair(Of clsPripojeni.DatabazeEnum, String) In clsPripojeni.SeznamDatabazi
            Dim Dotaz As New Text.StringBuilder()
            Dim PocetZnakuDotazu As Integer = 0
            Select Case P.Key
                Case clsPripojeni.DatabazeEnum.Siroty, clsPripojeni.DatabazeEnum.System
                    'nedělá nic
                Case Else
                    ' Databases for which the target has no catalog mapping are skipped.
                    If Not SeznamDBPripojeni.ContainsKey(P.Key) Then Continue For

                    Dim VasDB As clsSQLDatabase = clsSQLDatabase.GetDatabase(P.Key.ToString)
                    If VasDB.State <> clsSQLDatabase.States.Connected Then Continue For
                    Dim VasData As DataTable = VasDB.SQL(DotazProRychlePorovnaniTabulek)
                    While True
                        ' The USE takes the catalog name from the target's own Pripojeni table,
                        ' not the local InitCatalog, because the two servers may name the
                        ' databases differently.
                        Dim KontrolniData As DataTable = MyDB.SQL("BEGIN TRAN" & vbCrLf &
                                                                          "USE [" & SeznamDBPripojeni(P.Key) & "]" & vbCrLf &
                                                                          Dotaz.ToString() & DotazProRychlePorovnaniTabulek() & vbCrLf &
                                                                          " ROLLBACK TRAN")

                        Dim Rozdilne As List(Of String) = DejRozdilneTabulky(VasData, KontrolniData)

                        If Rozdilne.Count = 0 Then
                            'sjednoceno
                            If Dotaz.Length > 0 Then RozdilneTabulky.Add(New ZmenaVDatabazi(P.Key) With {.Skript = Dotaz.ToString})
                            Exit While
                        Else
                            For idxRozdil As Integer = 0 To Rozdilne.Count - 1
                                Dim T As String = Rozdilne(idxRozdil)
                                ' The progress value starts again in every round. For example, the
                                ' third of four differences gives 100*2/4 = 50.
                                InfoCallback.Invoke("Databáze " & SeznamDBPripojeni(P.Key) & " Vytvářím/opravuji tabulku " & T, 100 * idxRozdil / Rozdilne.Count)
                                If KontrolniData.Select("TABLE_NAME=" & clsSQLDatabase.NotNullFiltr(T)).Length = 0 Then
                                    'chybí tabulka
                                    Dim DotazProVytvoreniTabulky As String = VytvorChybejiciTabulku(VasDB, T)
                                    If DotazProVytvoreniTabulky Is Nothing Then
                                        clsJadroISKAM.GetJadro.ErrorDialog("Nepovedlo se sestavit vytvářecí dotaz pro tabulku " & T)
                                        Return False
                                    Else
                                        Dotaz.AppendLine(DotazProVytvoreniTabulky)
                                    End If
                                Else
                                    'jiná tabulka => pokusit se ji sjednotit
                                    Dim Oprava As String = OpravTabulku(VasDB, MyDB, T, "USE [" & SeznamDBPripojeni(P.Key) & "]" & vbCrLf & Dotaz.ToString)
                                    If Oprava Is Nothing Then
                                        clsJadroISKAM.GetJadro.ErrorDialog("Nepovedlo se sestavit dotaz pro opravu tabulky " & T)
                                        Return False
                                    Else
                                        Dotaz.AppendLine(Oprava)
                                    End If
                                End If
                            Next
                            If PocetZnakuDotazu = Dotaz.Length Then
                                clsJadroISKAM.GetJadro.ErrorDialog("Nepodařilo se sjednotit strukturu databáze (tabulky " & Join(Rozdilne.ToArray, ",") & ").")
                                Return False
                            End If
                            PocetZnakuDotazu = Dotaz.Length
                        End If
                    End While
            End Select
        Next
        ' This loop runs only when every database has aligned. Any earlier Return False leaves the
        ' target unchanged. Each script is sent in its own call after a USE of its catalog.
        For Each rozdil In RozdilneTabulky
            InfoCallback.Invoke("Aplikuji dotaz na databázi " & SeznamDBPripojeni(rozdil.Pripojeni), 0)
            MyDB.SQL("USE [" & SeznamDBPripojeni(rozdil.Pripojeni) & "]" & vbCrLf & rozdil.Skript)
        Next
        ' An empty message with 0 is the last callback of a successful run.
        InfoCallback.Invoke("", 0)
        Return True
    End Function

    ''' <summary>
    ''' Porovná lokální databázi s vaší
    ''' </summary>
    ''' <param name="IDVzdaleneSystemovaDatabaze">Vzdálená databáze (váš server)</param>
    ''' <returns>True, pokud jsou databáze shodné</returns>
    Public Shared Function PorovnejSMouDatabazi(IDVzdaleneSystemovaDatabaze As String) As Boolean
        ' The setup matches SrovnejDleMeDatabaze, but only one comparison is made per database and
        ' no fixes are built. Dotaz stays empty, so the target is checked as it is, and the first
        ' difference returns False.
        Dim MyDB As clsSQLDatabase = clsSQLDatabase.GetDatabase(IDVzdaleneSystemovaDatabaze)
        Dim RozdilneTabulky As New List(Of ZmenaVDatabazi)()
        Dim SeznamDBPripojeni As New Dictionary(Of clsPripojeni.DatabazeEnum, String)
        Dim DT As DataTable = MyDB.SQL("SELECT * FROM Pripojeni WHERE Test=0")
        For Each DR As DataRow In DT.Rows
            Dim DBPripojeni As clsPripojeni.ParamValuePair = clsPripojeni.DejParamAndValue(DR)
            If Not DBPripojeni.IsSpecial Then
                Dim enumValue As clsPripojeni.DatabazeEnum
                If [Enum].TryParse(Of clsPripojeni.DatabazeEnum)(DBPripojeni.Param, enumValue) Then
                    SeznamDBPripojeni.Add(enumValue, DBPripojeni.Value)
                End If
            End If
        Next

        For Each P As KeyValuePair(Of clsPripojeni.DatabazeEnum, String) In clsPripojeni.SeznamDatabazi
            Dim Dotaz As New Text.StringBuilder()
            Dim PocetZnakuDotazu As Integer = 0
            Select Case P.Key
                Case clsPripojeni.DatabazeEnum.Siroty, clsPripojeni.DatabazeEnum.System
                    'nedělá nic
                Case Else
                    If Not SeznamDBPripojeni.ContainsKey(P.Key) Then Continue For

                    Dim VasDB As clsSQLDatabase = clsSQLDatabase.GetDatabase(P.Key.ToString)
                    If VasDB.State <> clsSQLDatabase.States.Connected Then Continue For
                    Dim VasData As DataTable = VasDB.SQL(DotazProRychlePorovnaniTabulek)
                    Dim KontrolniData As DataTable = MyDB.SQL("BEGIN TRAN" & vbCrLf &
                                                                      "USE [" & SeznamDBPripojeni(P.Key) & "]" & vbCrLf &
                                                                      Dotaz.ToString() & DotazProRychlePorovnaniTabulek() & vbCrLf &
                                                                      " ROLLBACK TRAN")

                    Dim Rozdilne As List(Of String) = DejRozdilneTabulky(VasData, KontrolniData)
                    'tady je to jednoduché, pokud jsou 2 databáze rozdílné, jsou naprosto rozdílné
                    If Rozdilne.Count <> 0 Then Return False
            End Select
        Next
        Return True
    End Function

    ''' <summary>
    ''' Pairs a change script with the connection enum that picks its catalog. The connection is
    ''' fixed when the object is created, while the script can be set later.
    ''' </summary>
    Class ZmenaVDatabazi
        Private ReadOnly mPripojeni As clsPripojeni.DatabazeEnum
        Public Sub New(Pripojeni As clsPripojeni.DatabazeEnum)
            mPripojeni = Pripojeni
        End Sub
        Public ReadOnly Property Pripojeni As clsPripojeni.DatabazeEnum
            Get
                Return mPripojeni
            End Get
        End Property
        ''' <summary>
        ''' The T-SQL to run in that connection's catalog. It may contain GO lines from the view
        ''' scripts.
        ''' </summary>
        Public Property Skript As String
    End Class
    
    ''' <summary>
    ''' Holds the two MAX(ID) values that DejVerzeDatabaze reads from DBVerze: "System" in MyVer and
    ''' "RIN" in RinVer.
    ''' </summary>
    Private Class Verze
        Public Property MyVer As Integer
        Public Property RinVer As Integer
    End Class
End Class
