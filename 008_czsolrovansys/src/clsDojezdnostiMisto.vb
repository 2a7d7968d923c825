' Reads a fixed-width text export of places, postal codes and travel minutes into a DataTable. It
' then pairs those rows with each municipality part in colCastiObce and stores the matched minutes
' through colDojezdnostiMista.UlozDojezdnostMisto. A row is looked up by exact postal code, then
' by shorter code prefixes, then by the first word of the place name, and it is accepted only when
' Similarity of the place names beats that pass's threshold. Parts outside the Czech Republic get
' a fixed 1000 minutes. The batch methods report progress to the core object and reset it with -1
' in a Finally block.
Imports cz.solrovan.common

Public Class clsDojezdnostiMisto
    Inherits cz.solrovan.common.DataRowBasedObject

    Public Enum CHAPSSloupec
        Prumer = 0
        Minimum = 1
        Maximum = 2
    End Enum

    'Slouží ve třídě kolekce k reprezentaci statických vlastností (případně metod)
    Private Shared ReadOnly mDelky As DelkyRetezcu = New DelkyRetezcu()

    'Třída pro délku řetězců
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        ''' <summary>
        ''' 50 is the same limit that the Nazev setter cuts values to.
        ''' </summary>
        Public ReadOnly Property Nazev() As Integer
            Get
                Return 50
            End Get
        End Property
    End Class

    'Při načítání se upraví parametry (nad ten z objektu, pokud existuje)
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        'Vlastní objekt to má celé uložené v Lookupech, není tedy třeba i žádný shared
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStaticNoUpdate
        ' Replaces the TOP 0 query set in GetLoadParams, so the initial load fetches every row of
        ' the table.
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM DojezdnostiMista"
    End Sub

    Public Overrides ReadOnly Property ToStringP() As String
        Get
            Return Nazev
        End Get
    End Property

    'Tato metoda přebírá data z CHAPSu
    Public Function NactiDataZChapsDoTabulky(ByVal NazevSouboru As String) As DataTable
        'Na tenhle konkrétní tvar CHAPSu se to asi píše blbě...

        'Načtení souboru
        Dim CHAPSObsah As String = My.Computer.FileSystem.ReadAllText(NazevSouboru, System.Text.Encoding.Default).Replace(vbCrLf, vbCr)
        Dim Obsah As String = CHAPSObsah
        ' CRLF was first turned into CR, so both CRLF and bare CR end a line; a bare LF does not
        ' split lines.
        Dim Radky() As String = Obsah.Split(vbCr)

        'Velikost sloupců
        Dim ZacatekPSC As Integer
        Dim DelkaPSC As Integer
        Dim ZacatekObcePredPredtypem As Integer
        Dim DelkaObcePredPredtypem As Integer
        Dim ZacatekMinut As Integer
        Dim DelkaMinut As Integer

        'Načtení dat
        Dim Zahlavi As Boolean = True
        Dim Tabulka As New DataTable
        With Tabulka
            .Columns.Add("PSC", GetType(String))
            .Columns.Add("Obec", GetType(String))
            .Columns.Add("Minuty", GetType(Integer))
        End With
        ' The first line is always taken as the header, even if it is blank, and only it sets the
        ' column positions.
        For Each Radka In Radky
            If Zahlavi Then
                ' Each column starts at the first occurrence of its letter (P, M, D) in the
                ' header, and its width runs up to the next space, so it equals the length of that
                ' header word.
                If Radka.IndexOf("P") >= 0 Then
                    ZacatekPSC = Radka.IndexOf("P")
                    DelkaPSC = Radka.IndexOf(" ", ZacatekPSC) - ZacatekPSC
                End If
                ZacatekObcePredPredtypem = Radka.IndexOf("M")
                DelkaObcePredPredtypem = Radka.IndexOf(" ", ZacatekObcePredPredtypem) - ZacatekObcePredPredtypem
                ZacatekMinut = Radka.IndexOf("D")
                ' The D column may be last with no trailing space, so its width then runs to the
                ' end of the header line.
                If Radka.IndexOf(" ", ZacatekMinut) >= 0 Then
                    DelkaMinut = Radka.IndexOf(" ", ZacatekMinut) - ZacatekMinut
                Else
                    DelkaMinut = Radka.Length - ZacatekMinut
                End If
                Zahlavi = False
            Else
                If Radka.Trim <> "" Then
                    Dim NoviRadek As DataRow = Tabulka.NewRow
                    ' If the header had no P, DelkaPSC stays 0 and every row gets an empty postal
                    ' code.
                    NoviRadek("PSC") = IIf(DelkaPSC = 0, "", MySubString(Radka, ZacatekPSC, DelkaPSC))
                    NoviRadek("Obec") = MySubString(Radka, ZacatekObcePredPredtypem, DelkaObcePredPredtypem).Trim
                    ' Rows.Add is inside the Try, so a line whose minutes do not parse as an
                    ' integer is logged and left out of the table.
                    Try
                        NoviRadek("Minuty") = CInt(MySubString(Radka, ZacatekMinut, DelkaMinut).Trim)
                        Tabulka.Rows.Add(NoviRadek)
                    Catch ex As Exception
                        clsLogError.LogError(ex, Radka)
                        NoviRadek = Nothing
                    End Try
                End If
            End If
        Next
        'Vrácení načtených dat
        Return Tabulka
    End Function

    'Metoda načte data z tabulky do objektů
    Public Sub ParujDojezdnostiZTabulky(ByVal Tabulka As DataTable)
        ' The Finally block resets progress with -1 even when pairing throws.
        Try
            'Sesbírání všech informací, k nimž bude docházet
            Dim ČR As clsStat = clsParametr.Jadro.CeskaRepublika.Hodnota
            Dim VšechnyČástiObcí As colCastiObce = colCastiObce.VsechnyCastiObci
            Dim Pocet As Integer = VšechnyČástiObcí.Count

            'Naplnění změnami
            For i As Integer = 0 To Pocet - 1
                Dim CastObce As clsCastObce = VšechnyČástiObcí.ItemAt(i)
                ' The progress value is i / Pocet * 100; an empty collection skips the loop, so
                ' there is no division by zero.
                clsJadroISKAM.GetJadro.SetProgress((i / Pocet) * 100, CastObce.ToString)

                ' Is compares references, so only parts whose state is the very instance held as
                ' CeskaRepublika are paired by data.
                If CastObce.Obec.Stat Is ČR Then
                    Dim Obec As String = CastObce.Obec.Mesto
                    If Obec Is Nothing Then Obec = ""
                    ' The part name is appended unless the city name already contains it, e.g.
                    ' city "Praha" with part "Libeň" gives "Praha Libeň".
                    If Not Obec.Contains(CastObce.Nazev) Then Obec = Obec + " " + CastObce.Nazev
                    Dim PSC As String = ""
                    ' Only the first non-empty postal code of the part is used.
                    If CastObce.PSC.Count > 0 Then
                        'Získání PSC
                        For Each Osada As clsPSC In CastObce.PSC
                            If Osada.PSC <> "" Then
                                PSC = Osada.PSC
                                Exit For
                            End If
                        Next
                    End If
                    If Obec <> "" AndAlso PSC <> "" Then
                        Dim Rows() As DataRow
                        Dim PodobnostHranice As Single = 0.8
                        ' j = 5 matches the whole code, j = 4 and 3 match code prefixes, and j = 2
                        ' switches to matching by name; the first pass that stores a value ends
                        ' the loop.
                        For j As Integer = 5 To 2 Step -1
                            ' In the code, spaces are removed and quotes doubled to keep the
                            ' Select expression valid, e.g. "110 00" becomes "11000".
                            If j = 5 Then
                                'Nejlepší je právní PSC
                                Rows = Tabulka.Select("PSC = '" & PSC.Replace(" ", "").Replace("'", "''") & "'")
                                PodobnostHranice = 0.3
                            ElseIf j = 2 Then
                                'Tohle je vlastně opravný výstup, místo z něj neumožnění dojezdu
                                Dim Dojezdnost As clsDojezdnost = colDojezdnosti.DejDojezdnost(CastObce, Me)
                                ' The name search runs only when no positive travel time is stored
                                ' for this part yet.
                                If (Not Dojezdnost Is Nothing) AndAlso (Dojezdnost.PocetMinut > 0) Then Exit For
                                Dim ObecFormatovaná As String = Obec.Trim
                                If ObecFormatovaná = "" Then Exit For
                                ' Only the first word of the place name is searched, e.g. "Praha
                                ' Libeň" searches "*Praha*".
                                If ObecFormatovaná.Contains(" ") Then ObecFormatovaná = ObecFormatovaná.Substring(0, ObecFormatovaná.IndexOf(" "))
                                Rows = Tabulka.Select("Obec LIKE '*" & ObecFormatovaná.Replace("'", "''") & "*'")
                                PodobnostHranice = 0.8
                            Else
                                ' Prefix of j digits, e.g. "11000" gives "1100*" at j = 4 and
                                ' "110*" at j = 3.
                                Rows = Tabulka.Select("PSC LIKE '" & Left(PSC.Replace(" ", ""), j).Replace("'", "''") & "*'")
                                PodobnostHranice = 0.5
                            End If
                            If Rows.Length > 0 Then
                                'Podobných PSC je více, je třeba najít nejvhodnější
                                Dim MaxPodobnost As Single = Single.MinValue
                                Dim MinutyZaTo As Integer
                                For Each Row As DataRow In Rows
                                    ' With Obec "Praha Libeň" and a row "Praha 8": one of two
                                    ' words matches (1) and "8" is missing from Obec (-0.1), so
                                    ' 0.9 / 2 = 0.45, which passes only the 0.3 threshold of the
                                    ' exact-code pass.
                                    Dim PodobnostTexty As Single = Similarity(Obec, Row("Obec"))
                                    If (PodobnostTexty > PodobnostHranice) AndAlso (PodobnostTexty > MaxPodobnost) Then
                                        MinutyZaTo = Row("Minuty")
                                        MaxPodobnost = PodobnostTexty
                                    End If
                                Next
                                ' A best row with 0 minutes counts as no match, so the next,
                                ' looser pass is tried.
                                If (MaxPodobnost <> Single.MinValue) And (MinutyZaTo <> 0) Then
                                    colDojezdnostiMista.UlozDojezdnostMisto(CastObce, Me, MinutyZaTo)
                                    Exit For
                                End If

                            End If
                        Next
                    End If
                Else
                    'U cizích zemí automaticky nastavujeme na 1000 minut (a pokud je cokoliv nastaveno, vrací to nastavené)
                    colDojezdnostiMista.UlozDojezdnostMisto(CastObce, Me, 1000)
                End If
            Next
            clsJadroISKAM.GetJadro.SetProgress(100, "Párování bylo úspěšně dokončeno")
            ' Keeps the final message visible for two seconds before the Finally block clears it.
            System.Threading.Thread.Sleep(2000)
        Finally
            clsJadroISKAM.GetJadro.SetProgress(-1, "")
        End Try
    End Sub
    Private Function MySubString(ByVal Text As String, ByVal Start As Integer, ByVal Length As Integer) As String
        Try
            ' A Start past the end gives an empty string, and a Length reaching past the end is
            ' cut to the rest of the text.
            If Start > Text.Length Then
                Return ""
            ElseIf (Start + Length) > Text.Length Then
                Return Text.Substring(Start)
            Else
                Return Text.Substring(Start, Length)
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function
    Private Function Similarity(ByVal Text1 As String, ByVal Text2 As String) As Single
        Try
            Dim Slova1() As String = TextToWords(Text1)
            Dim Slova2() As String = TextToWords(Text2)
            Dim Shoda As Single = 0
            Dim Delka As Integer = 0
            For Each Slovo As String In Slova1
                ' Only words of the first text that are not blank, not bracketed and not numeric
                ' count towards the length; each one also found among the second text's words adds
                ' 1.
                If (Slovo.Trim <> "") AndAlso (Not Slovo.StartsWith("[")) AndAlso (Not IsNumeric(Slovo)) Then
                    Delka += 1
                    If Array.IndexOf(Slova2, Slovo) >= 0 Then Shoda += 1
                End If
            Next
            For Each Slovo As String In Slova2
                ' Each word of the second text that is missing from the first costs 0.1, numbers
                ' included, so extra words in a table row lower the score.
                If Not Slovo.StartsWith("[") Then
                    If Array.IndexOf(Slova1, Slovo) < 0 Then Shoda -= 0.1
                End If
            Next
            ' With no countable words the score is 0, which never beats any threshold used above.
            If Delka = 0 Then
                Return 0
            Else
                Return Shoda / Delka
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function

    Private Function TextToWords(ByVal Text As String) As String()
        Try
            Dim Oddelovace() As Char = {" ", "/", ",", ".", "-"}
            ' Abbreviations become whole words followed by a space, so "n.Vlt." splits into "nad"
            ' and "Vltavou".
            Text = Text.Replace("n.", "nad ").Replace("p.", "pod ").Replace("Vlt.", "Vltavou ").Replace("Met.", "Metují ")
            Text = Text.Replace("Orl.", "Orlicí ").Replace("Sáz.", "Sázavou ").Replace("Mor.", "Moravou ")
            Text = Text.Replace("Jiz.", "Jizerou ")
            ' Shortening "[*SK-" to "[" makes such tokens start with "[" so Similarity skips them.
            Text = Text.Replace("[*SK-", "[") 'I když se nemění, kvůli podobné vzdálenosti
            ' Adjacent separators yield empty tokens, which Similarity skips in the first text.
            Return Text.Trim.Split(Oddelovace)
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function

    Public Sub NastavCizimObcim1000Minut()
        Try
            Dim ČR As clsStat = clsParametr.Jadro.CeskaRepublika.Hodnota
            Dim VšechnyČástiObcí As colCastiObce = colCastiObce.VsechnyCastiObci
            Dim Pocet As Integer = VšechnyČástiObcí.Count

            'Naplnění změnami
            For i As Integer = 0 To Pocet - 1
                Dim CastObce As clsCastObce = VšechnyČástiObcí.ItemAt(i)
                ' Progress is updated only for foreign parts, so the bar advances in jumps.
                If Not CastObce.Obec.Stat Is ČR Then
                    clsJadroISKAM.GetJadro.SetProgress((i / Pocet) * 100, CastObce.ToString)

                    colDojezdnostiMista.UlozDojezdnostMisto(CastObce, Me, 1000)
                End If
            Next
            clsJadroISKAM.GetJadro.SetProgress(100, "Nastavení bylo úspěšně dokončeno")
            System.Threading.Thread.Sleep(2000)
        Finally
            clsJadroISKAM.GetJadro.SetProgress(-1, "")
        End Try
    End Sub

    Public Sub PrepocitejBodyDojezdnost()
        Try
            Dim VšechnyČástiObcí As colCastiObce = colCastiObce.VsechnyCastiObci
            Dim Pocet As Integer = VšechnyČástiObcí.Count

            'Naplnění změnami
            For i As Integer = 0 To Pocet - 1
                Dim CastObce As clsCastObce = VšechnyČástiObcí.ItemAt(i)
                clsJadroISKAM.GetJadro.SetProgress((i / Pocet) * 100, CastObce.ToString)

                Dim Dojezdnost As clsDojezdnost = colDojezdnosti.DejDojezdnost(CastObce, Me)
                If Not Dojezdnost Is Nothing Then
                    Dim Body As Integer = clsDojezdnost.BodyZaDojezdnost(Dojezdnost.PocetMinut)
                    ' Points are derived again from the stored minutes and written only when they
                    ' differ from the stored points.
                    If Body <> Dojezdnost.Body Then SystemDB.UlozDojezdnost(CastObce, Me, Dojezdnost.PocetMinut, Body)
                End If
            Next
            clsJadroISKAM.GetJadro.SetProgress(100, "Nastavení bylo úspěšně dokončeno")
            System.Threading.Thread.Sleep(2000)
        Finally
            clsJadroISKAM.GetJadro.SetProgress(-1, "")
        End Try
    End Sub

#Region "Konstruktory"
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim Vratit As DataRowBasedObject.LoadParams
        Vratit.LoadCommandForAllMembers = "SELECT * FROM DojezdnostiMista WHERE 1=1"
        Vratit.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM DojezdnostiMista"
        Vratit.PrimaryKeyNameForQuery = "ID"
        Vratit.SharedCollectionLoadType = cz.solrovan.common.DataRowBasedObject.SharedCollectionLoadTypes.SmallStaticNoUpdate
        Vratit.ConnectionName = "System"
        Vratit.TableName = "DojezdnostiMista"
        Vratit.HasValue = True
        Vratit.HasColumnZmenil = False
        Vratit.HasColumnZmeneno = False
        Vratit.CollectionName = "colDojezdnostiMista"

        ' Called last so that its settings override the defaults set above.
        UpravLoadParams(Vratit)
        Return Vratit
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub
#End Region
#Region "Public properties"
    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID() As Short
        Get
            Return CType(Me("ID"), Short)
        End Get
    End Property

    Public Property Nazev() As String
        Get
            Return CType(Me("Nazev"), String)
        End Get
        Set(ByVal Value As String)
            If Me.MenimHodnotuPropertky("Nazev", Value) = False Then
                Exit Property
            End If
            If (Not (Value) Is Nothing) Then
                ' Cut to 50 characters, the length reported by MaximalniDelka.Nazev.
                Value = Left(Value, 50)
            End If
            Me("Nazev") = Value
        End Set
    End Property

#End Region
End Class
