' Holds one row of the HotovostPokladny table, a cash record for one terminal, and prints it.
' Amounts come from StavPred and Castka, and StavPo is their sum. The previous record, found
' through SystemDB.DejIDPredchoziOperace, gives the opening balance and the start of the period
' for the two overview reports. Printing goes either to a character printer as marked-up text or
' to an A4 FlowDocument built from a header section, the cash overview table and a signature
' section. Creating records and computing sums are delegated to SystemDB, and loading is set up by
' GetLoadParams, which calls UpravLoadParams last.
Imports cz.solrovan.common
Imports System.Collections.ObjectModel
Imports System.Windows.Controls
Imports System.Windows.Documents

Public Class clsHotovostPokladny
	Inherits DataRowBasedObject

	''' <summary>
	''' Runs after GetLoadParams has filled its defaults, so the values set here replace them.
	''' </summary>
	Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
		MyBase.UpravLoadParams(LoadParams)
		LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
		' Replaces the default initial load, which returns no rows, with the ten newest records of
		' the current terminal, newest first. The terminal ID goes through clsSQLDatabase.NotNull
		' before it is concatenated into the SQL text.
		LoadParams.LoadCommandForInitialLoad = "SELECT TOP 10 * FROM HotovostPokladny WHERE IDTerminaly=" & clsSQLDatabase.NotNull(clsJadroISKAM.GetJadro.Terminal.ID) & " ORDER BY Zadano DESC"
		' Loading all members has no filter; the condition 1=1 matches every row.
		LoadParams.LoadCommandForAllMembers = "SELECT * FROM HotovostPokladny WHERE 1=1"
	End Sub

#Region " Pomocné funkce "

	''' <summary>
	''' Vrací stav hotovosti v pokladně po provedení daného záznamu (předávání služby, odvod nebo dotace pokladny)
	''' </summary>
	Public ReadOnly Property StavPo() As Decimal
		Get
			' Balance after this record. For example, StavPred 1000 and Castka -300 (a takings
			' transfer of 300) give 700; each operand first passes through
			' clsGlobalTools.NNDecimal.
			Return clsGlobalTools.NNDecimal(Me.StavPred) + clsGlobalTools.NNDecimal(Me.Castka)
		End Get
	End Property

	''' <summary>
	''' Vrací předchozí záznam pokladny, nebo Nothing, pokud žádný neexistuje
	''' </summary>
	Public Function DejPredchoziHotovostPokladnyStejnehoTypu() As clsHotovostPokladny
		'Takhle to bude i tak rychlé
		Dim IDPredchozi As Integer = SystemDB.DejIDPredchoziOperace(Me.ID)
		' The value -1 from SystemDB marks that this record has no predecessor.
		If IDPredchozi = -1 Then
			Return Nothing
		End If
		' Goes through the shared collection, so the record is returned by its ID and not read as
		' a separate row here.
		Return colHotovostPokladny.GetItem(IDPredchozi)
	End Function

	''' <summary>
	''' Stands in for a missing predecessor when the header is built, so that its StavPo prints as 0
	''' (0 + 0).
	''' </summary>
	Private Shared Function VirtualniPrvniHotovostPokladny() As clsHotovostPokladny
		' A Static local in a Shared function is one variable for the whole class, so every caller
		' receives the same object. That lets DejZacatekDokumentu recognise it by reference with
		' Is.
		Static HotovostPokladnyObjekt As clsHotovostPokladny = Nothing
		If HotovostPokladnyObjekt Is Nothing Then
			HotovostPokladnyObjekt = colHotovostPokladny.GetNewItem
			HotovostPokladnyObjekt.mRow("StavPred") = 0D
			HotovostPokladnyObjekt.mRow("Castka") = 0D
			' AcceptChanges marks the two zero values as unchanged, so the placeholder row is not
			' left with pending edits.
			HotovostPokladnyObjekt.mRow.AcceptChanges()
		End If
		Return HotovostPokladnyObjekt
	End Function

	Public Overrides ReadOnly Property ToStringP As String
		Get
			' Joins the type description, terminal name and entry time with " | ".
			Return Me.ZaznamyPokladnyPopis & " | " & Me.Terminal.Nazev & " | " & Me.Zadano.ToString
		End Get
	End Property

	''' <summary>
	''' Vrací aktuální stav pokladny pro daný terminál, i pokud předchozí záznam neobsahuje požadovaného stavu
	''' </summary>
	Public Shared Function AktualniStavPokladny(Terminal As clsTerminal) As Decimal
		' Delegates entirely to SystemDB and passes only the terminal ID, so Terminal must not be
		' Nothing.
		Return SystemDB.AktualniStavPokladny(Terminal.ID)
	End Function

	''' <summary>
	''' Jako uživatel zadaný při předání služby použi amUzivatel z parametrů programu.
	''' </summary>
	''' <param name="Prevzal">Uživatel, který převzal službu</param>
	''' <param name="HotovostPokladny">Hovtovost v pokladně</param>
	Public Shared Function ZadejPredaniSmeny(Prevzal As clsUzivatel, HotovostPokladny As Decimal) As clsHotovostPokladny
		' Creation and saving are done by SystemDB, which returns the new record.
		Return SystemDB.ZadejPredaniSmeny(Prevzal, HotovostPokladny)
	End Function

	''' <summary>
	''' Jako uživatel zadaný při předání služby použi amUzivatel z parametrů programu.
	''' </summary>
	''' <param name="Prevzal">Uživatel, který převzal službu</param>
	''' <param name="HotovostPokladny">Hovtovost v pokladně</param>
	Public Shared Function ZadejOdvodTrzby(Prevzal As clsUzivatel, HotovostPokladny As Decimal, Castka As Decimal) As clsHotovostPokladny
		' A transfer is stored as a negative amount. Passing Castka 300 stores -300, so StavPo
		' ends 300 below StavPred.
		Return SystemDB.ZadejOdvodTrzbyNeboDotaciPokladny(Prevzal, HotovostPokladny, -Castka)
	End Function

	''' <summary>
	''' Jako uživatel zadaný při předání služby použi amUzivatel z parametrů programu.
	''' </summary>
	Public Shared Function ZadejDotaciPokladny(Prevzal As clsUzivatel, HotovostPokladny As Decimal, Castka As Decimal) As clsHotovostPokladny
		' A top-up keeps its sign and raises StavPo by Castka; it shares one SystemDB routine with
		' transfers.
		Return SystemDB.ZadejOdvodTrzbyNeboDotaciPokladny(Prevzal, HotovostPokladny, Castka)
	End Function

#End Region 'Pomocné funkce

#Region "Tisk - Vlastní tisk a náhled"

	''' <summary>
	''' Builds the printed header: a centred title, then a four-column table of label and value
	''' pairs, then optional sections that differ by record type.
	''' </summary>
	Private Function DejZacatekDokumentu() As Section
		Dim sec As New Section

		' Title font size is 1.5 times the paragraph's default size.
		sec.Blocks.Add(New Paragraph(New Bold(New Run(Me.ZaznamyPokladnyPopis))) With {.TextAlignment = System.Windows.TextAlignment.Center, .FontSize = .FontSize * 1.5})

		Dim Tabulka As New List(Of String())

		Dim HotovostPokladny = Me.DejPredchoziHotovostPokladnyStejnehoTypu
		' The first record of a terminal has no predecessor, so the shared zero record supplies an
		' opening balance of 0.
		If HotovostPokladny Is Nothing Then HotovostPokladny = VirtualniPrvniHotovostPokladny()

		' The opening balance is the previous record's StavPo, printed with the currency from the
		' parameters.
		Tabulka.Add({Roos.GRS(597, ":"), Me.Zadano.ToString("d.M.yyyy HH:mm:ss"), Roos.GRS(2537, ":"), HotovostPokladny.StavPo.ToString("# ### ##0.00") & " " & clsParametr.Jadro.Mena.Hodnota})

		Tabulka.Add({Roos.GRS(596, ":"), Me.UzivatelZadal.ToStringP, Roos.GRS(697, ":"), Me.DejSoucetHotovosti.ToString("# ### ##0.00") & " " & clsParametr.Jadro.Mena.Hodnota})

		' Service handovers show the sum of transfers, this record's StavPo as the final balance
		' and card payments. The other types show StavPred, the negated amount and StavPo.
		If Me.IDkZaznamyPokladny = ZaznamyPokladny.PredaniSluzby Then
			Tabulka.Add({Roos.GRS(884, ":"), Me.UzivatelPotvrdil.ToStringP, Roos.GRS(2869, ":"), Me.DejSoucetOdvodu.ToString("# ### ##0.00") & " " & clsParametr.Jadro.Mena.Hodnota})
			Tabulka.Add({Roos.GRS(4086, ":"), HotovostPokladny.ZaznamyPokladnyPopis, Roos.GRS(1106, ":"), "*" & StavPo.ToString("# ### ##0.00") & " " & clsParametr.Jadro.Mena.Hodnota & "*"})
			' Leaves the previous date empty when the zero placeholder is in use, because that
			' object has no real entry time.
			Tabulka.Add({Roos.GRS(597, ":"), If(HotovostPokladny Is VirtualniPrvniHotovostPokladny(), "", HotovostPokladny.Zadano.ToString("d.M.yyyy HH:mm:ss")), Roos.GRS(2871, ":"), Me.DejSoucetPlatebKartou.ToString("# ### ##0.00") & " " & clsParametr.Jadro.Mena.Hodnota})
		Else
			Tabulka.Add({Roos.GRS(884, ":"), Me.UzivatelPotvrdil.ToStringP, Roos.GRS(2861, ":"), Me.StavPred.Value.ToString("# ### ##0.00") & " " & clsParametr.Jadro.Mena.Hodnota})
			' Prints -Castka. A stored transfer of -300 therefore appears as 300.
			Tabulka.Add({Roos.GRS(4086, ":"), HotovostPokladny.ZaznamyPokladnyPopis, Roos.GRS(1110, ":"), "*" & (-Castka).ToString("# ### ##0.00") & " " & clsParametr.Jadro.Mena.Hodnota & "*"})
			Tabulka.Add({Roos.GRS(597, ":"), If(HotovostPokladny Is VirtualniPrvniHotovostPokladny(), "", HotovostPokladny.Zadano.ToString("d.M.yyyy HH:mm:ss")), Roos.GRS(2864, ":"), StavPo.ToString("# ### ##0.00") & " " & clsParametr.Jadro.Mena.Hodnota})
		End If

		' VytvorTabulku builds four columns; column 0 (labels) gets 80 px and column 3 (amounts)
		' gets 120 px, and every cell in column 3 is right-aligned so the amounts line up.
		Dim Tisk = clsZpracovaniDokumentu.VytvorTabulku(4, Tabulka)

		Tisk.Columns(0).Width = New System.Windows.GridLength(80, System.Windows.GridUnitType.Pixel)
		Tisk.Columns(3).Width = New System.Windows.GridLength(120, System.Windows.GridUnitType.Pixel)

		' Only the first row group is walked, which holds all rows added from Tabulka.
		For Each r In Tisk.RowGroups(0).Rows
			r.Cells(3).TextAlignment = System.Windows.TextAlignment.Right
		Next

		sec.Blocks.Add(Tisk)

		If Me.IDkZaznamyPokladny = ZaznamyPokladny.PredaniSluzby Then
			' The transfer overview is added only for handovers, and only when its result has at
			' least one row, so an empty table with a heading is never printed.
			With Me.PrehledOdvoduTrzeb.VysledekPrehledu
				If .Count > 0 Then
					sec.Blocks.Add(New Paragraph(New Bold(New Run(Roos.GRS(4085)))) With {.TextAlignment = System.Windows.TextAlignment.Center})
					sec.Blocks.Add(Me.PrehledOdvoduTrzeb.TabulkaProTisk)
				End If
			End With
		End If

		' A closing heading that ends the header section; in the printed document the cash
		' overview table follows it.
		sec.Blocks.Add(New Paragraph(New Bold(New Run(Roos.GRS(4084)))) With {.TextAlignment = System.Windows.TextAlignment.Center})

		Return sec
	End Function

	''' <summary>
	''' Builds the signature block: a blank paragraph, then a table with two dotted lines of 50
	''' characters and, under them, the names of UzivatelZadal and UzivatelPotvrdil.
	''' </summary>
	Private Function DejKonecDokumentu() As Section
		Dim sec As New Section

		Dim Tabulka As New List(Of String())

		Tabulka.Add({Roos.GRS(5127, ":"), StrDup(50, "."), Roos.GRS(1114, ":"), StrDup(50, ".")})
		Tabulka.Add({"", Me.UzivatelZadal.ToStringP, "", Me.UzivatelPotvrdil.ToStringP})

		Dim Tisk = clsZpracovaniDokumentu.VytvorTabulku(4, Tabulka)

		Tisk.Columns(0).Width = New System.Windows.GridLength(80, System.Windows.GridUnitType.Pixel)
		' Both label columns are fixed at 80 px, so the dotted lines and names sit in the wider
		' columns 1 and 3.
		Tisk.Columns(2).Width = New System.Windows.GridLength(80, System.Windows.GridUnitType.Pixel)

		sec.Blocks.Add(New Paragraph)
		sec.Blocks.Add(Tisk)

		Return sec
	End Function

	''' <summary>
	''' Assembles the full A4 document in print order: header, the cash overview table, then
	''' signatures.
	''' </summary>
	Private Function DejFlowDocument() As FlowDocument
		Dim Doc = clsZpracovaniDokumentu.DejFlowDocument

		' Margins and page size come from clsZpracovaniDokumentu, so every printout of this record
		' uses the same layout.
		Doc.PagePadding = clsZpracovaniDokumentu.OkrajeStranky
		Doc.PageWidth = clsZpracovaniDokumentu.VelikostA4.Width
		Doc.PageHeight = clsZpracovaniDokumentu.VelikostA4.Height

		Doc.Blocks.Add(DejZacatekDokumentu)
		' Reading PrehledHotovostnichNabijeniAVybijeni here creates the cached overview for this
		' instance if it does not exist yet.
		Doc.Blocks.Add(Me.PrehledHotovostnichNabijeniAVybijeni.TabulkaProTisk)
		Doc.Blocks.Add(DejKonecDokumentu)

		Return Doc
	End Function

	''' <summary>
	''' Vrací text pro znakovou tiskárnu
	''' </summary>
	Private Function DejTextProZnakovou() As String
		' Produces plain text for the character printer. The sequences embedded in the strings are
		' printer markup and are sent unchanged.
		Dim txt = New System.Text.StringBuilder()

		Dim Convertor As New ConvMoney

		' Only the three listed record types produce text; any other value of IDkZaznamyPokladny
		' returns an empty string.
		Select Case IDkZaznamyPokladny
			Case ZaznamyPokladny.DotacePokladny
				txt.AppendLine("")
				txt.AppendLine("")
				txt.AppendLine("#27#|cA#27#|bC== DOTACE POKLADNY ==#27#|N")
				txt.AppendLine("")
				txt.AppendLine("Název terminálu:#27#|rA" & Me.Terminal.Nazev & "#27#|N")

				Dim HotovostPokladny = Me.DejPredchoziHotovostPokladnyStejnehoTypu

				' With no previous record, the previous date, recipient and opening balance lines
				' are left out, and the text continues with the sums.
				If Not HotovostPokladny Is Nothing Then
					With HotovostPokladny
						txt.AppendLine("Předchozí " & .ZaznamyPokladnyPopis.ToLower & ":#27#|rA" & .Zadano.ToShortDateString & " " & .Zadano.ToShortTimeString & "#27#|N")
						With .UzivatelPotvrdil
							txt.AppendLine("Převzal:#27#|rA" & .Jmeno & " " & .Prijmeni & "#27#|N")
						End With
						txt.AppendLine("")
						' The opening balance is the previous record's StavPo, the same value the
						' A4 header prints.
						txt.AppendLine("Počáteční stav pokladny:#27#|rA" & Convertor.Convert(.StavPo) & "#27#|N")
					End With
				End If
				txt.AppendLine("Hotovostní operace:#27#|rA" & Convertor.Convert(Me.DejSoucetHotovosti) & "#27#|N")
				txt.AppendLine("V pokladně před dotací:#27#|rA" & Convertor.Convert(Me.StavPred) & "#27#|N")
				' Castka is printed with its stored sign, positive for a top-up.
				txt.AppendLine("Dotace pokladny:#27#|rA#27#|bC" & Convertor.Convert(Me.Castka) & "#27#|N")
				txt.AppendLine("V pokladně po dotaci:#27#|rA" & Convertor.Convert(Me.StavPo) & "#27#|N")
				txt.AppendLine("Datum a čas:#27#|rA" & Me.Zadano.ToShortDateString & " " & Me.Zadano.ToShortTimeString & "#27#|N")
				txt.AppendLine("")
				With Me.UzivatelPotvrdil
					txt.AppendLine("Zodpovídá: " & .Jmeno & " " & .Prijmeni)
				End With
				txt.AppendLine("")
				txt.AppendLine("")
				txt.AppendLine("           _____________________")
				txt.AppendLine("")
				txt.AppendLine("")
				txt.AppendLine("")

			Case ZaznamyPokladny.OdvodTrzby
				txt.AppendLine("")
				txt.AppendLine("")
				txt.AppendLine("#27#|cA#27#|bC== ODVOD TRŽBY ==#27#|N")
				txt.AppendLine("")
				txt.AppendLine("Název terminálu:#27#|rA" & Me.Terminal.Nazev & "#27#|N")

				Dim HotovostPokladny = Me.DejPredchoziHotovostPokladnyStejnehoTypu

				If Not HotovostPokladny Is Nothing Then
					With HotovostPokladny
						txt.AppendLine("Poslední odvod:#27#|rA" & .Zadano.ToShortDateString & " " & .Zadano.ToShortTimeString & "#27#|N")
						With .UzivatelPotvrdil
							txt.AppendLine("Převzal:#27#|rA" & .Jmeno & " " & .Prijmeni & "#27#|N")
						End With
						txt.AppendLine("")
						txt.AppendLine("Počáteční stav pokladny:#27#|rA" & Convertor.Convert(.StavPo) & "#27#|N")
					End With
				End If
				txt.AppendLine("Hotovostní operace:#27#|rA" & Convertor.Convert(Me.DejSoucetHotovosti) & "#27#|N")
				txt.AppendLine("V pokladně před odvodem:#27#|rA" & Convertor.Convert(Me.StavPred) & "#27#|N")
				' A transfer is stored as a negative Castka, and here it is printed without
				' negation.
				txt.AppendLine("Odvedená částka:#27#|rA#27#|bC" & Convertor.Convert(Me.Castka) & "#27#|N")
				txt.AppendLine("V pokladně po odvodu:#27#|rA" & Convertor.Convert(Me.StavPo) & "#27#|N")
				txt.AppendLine("Datum a čas:#27#|rA" & Me.Zadano.ToShortDateString & " " & Me.Zadano.ToShortTimeString & "#27#|N")
				txt.AppendLine("")
				With Me.UzivatelPotvrdil
					txt.AppendLine("Zodpovídá: " & .Jmeno & " " & .Prijmeni)
				End With
				txt.AppendLine("")
				txt.AppendLine("")
				txt.AppendLine("           _____________________")
				txt.AppendLine("")
				txt.AppendLine("")
				txt.AppendLine("")

			' A handover shows the sum of transfers and this record's StavPo as the current
			' balance, then two signature lines: one for UzivatelZadal and one for
			' UzivatelPotvrdil.
			Case ZaznamyPokladny.PredaniSluzby
				txt.AppendLine("")
				txt.AppendLine("")
				txt.AppendLine("#27#|cA#27#|bC== PŘEDÁNÍ SLUŽBY ==#27#|N")
				txt.AppendLine("")
				txt.AppendLine("Název terminálu:#27#|rA" & Me.Terminal.Nazev & "#27#|N")

				Dim HotovostPokladny = Me.DejPredchoziHotovostPokladnyStejnehoTypu

				If Not HotovostPokladny Is Nothing Then
					With HotovostPokladny
						txt.AppendLine("Poslední předání:#27#|rA" & .Zadano.ToShortDateString & " " & .Zadano.ToShortTimeString & "#27#|N")
						With .UzivatelPotvrdil
							txt.AppendLine("Převzal:#27#|rA" & .Jmeno & " " & .Prijmeni & "#27#|N")
						End With
						txt.AppendLine("")
						txt.AppendLine("Počáteční stav pokladny:#27#|rA" & Convertor.Convert(.StavPo) & "#27#|N")
					End With
				End If
				txt.AppendLine("Hotovostní operace:#27#|rA" & Convertor.Convert(Me.DejSoucetHotovosti) & "#27#|N")
				txt.AppendLine("Součet odvodů:#27#|rA" & Convertor.Convert(Me.DejSoucetOdvodu) & "#27#|N")
				txt.AppendLine("Aktuální stav pokladny:#27#|rA#27#|bC" & Convertor.Convert(Me.StavPo) & "#27#|N")
				txt.AppendLine("Datum a čas:#27#|rA" & Me.Zadano.ToShortDateString & " " & Me.Zadano.ToShortTimeString & "#27#|N")
				txt.AppendLine("")
				With Me.UzivatelZadal
					' The label comes from Roos.GRS with the suffix ":   ".
					txt.AppendLine(Roos.GRS(5127, ":   ") & .Jmeno & " " & .Prijmeni)
				End With
				txt.AppendLine("")
				txt.AppendLine("")
				txt.AppendLine("           _____________________")
				With Me.UzivatelPotvrdil
					txt.AppendLine("")
					txt.AppendLine(Roos.GRS(1114, ":   ") & .Jmeno & " " & .Prijmeni)
				End With
				txt.AppendLine("")
				txt.AppendLine("")
				txt.AppendLine("           _____________________")
				txt.AppendLine("")
				txt.AppendLine("")
				txt.AppendLine("")

		End Select

		Return txt.ToString
	End Function

	''' <summary>
	''' Uses the character printer only when it was requested and this computer has one configured;
	''' otherwise the A4 document is printed, so a missing printer never stops the printout.
	''' </summary>
	Public Sub Tisk(ZnakovaTiskarna As Boolean)
		If ZnakovaTiskarna AndAlso Not clsComputer.ThisComputer.ZnakovaTiskarna Is Nothing Then
			clsComputer.ThisComputer.ZnakovaTiskarna.PrintAndCut(DejTextProZnakovou)
		Else
			clsZpracovaniDokumentu.TiskniFlowDocument(DejFlowDocument, True)
		End If
	End Sub

#End Region 'Tisk - Vlastní tisk a náhled

#Region " Sestavy "

	''' <summary>
	''' Dává požadavek na otevření dialogu s daným typem HotovostiPokadny
	''' </summary>
	Public Shared Sub OtevreniDialoguPokladna(ExtraICommandy As ObservableCollection(Of clsGeneratedICommand), HotovostPokladny As clsHotovostPokladny)
		' Only forwards the request to the signaler, which opens the dialog.
		clsSystemSignaler.GetSignaler.OtevriDialogOperacePokladny(ExtraICommandy, HotovostPokladny)
	End Sub

	Public Sub Nahled()
		' Gives the cached overview this record's header section, so the preview it prints starts
		' with the same header as the A4 document.
		Me.PrehledHotovostnichNabijeniAVybijeni.ZacatekDokumentu = Me.DejZacatekDokumentu
		Me.PrehledHotovostnichNabijeniAVybijeni.Tisk()
	End Sub

	''' <summary>
	''' Vrací aktuální přehled pro danou hotovost v pokladně.
	''' </summary>
	Public ReadOnly Property PrehledHotovostnichNabijeniAVybijeni As clsPrehledVysledek
		Get
			' A Static local in an instance property belongs to each object. The overview is built
			' once per record and reused; later changes to Zadano or to the predecessor do not
			' rebuild it.
			Static pPrehledHotovostnichNabijeniAVybijeni As clsPrehledVysledek = Nothing
			If pPrehledHotovostnichNabijeniAVybijeni Is Nothing Then
				' With no previous record, the period starts at 1 January 2000.
				Dim PocatecniPosledniDatum As Date = #1/1/2000#
				Dim TempHotovostPokladny As clsHotovostPokladny = Me.DejPredchoziHotovostPokladnyStejnehoTypu
				If Not TempHotovostPokladny Is Nothing Then
					PocatecniPosledniDatum = TempHotovostPokladny.Zadano
				End If
				' The period runs from the previous record's entry time to this record's entry
				' time, for this record's terminal. The overview definition is taken from
				' colPrehledy with ID -47.
				pPrehledHotovostnichNabijeniAVybijeni = New clsPrehledVysledek(colPrehledy.GetItem(-47), Me.Terminal.ID, PocatecniPosledniDatum, Me.Zadano)
			End If
			Return pPrehledHotovostnichNabijeniAVybijeni
		End Get
	End Property

	''' <summary>
	''' Vrací aktuální přehled pro daný poslední odvod.
	''' </summary>
	Public ReadOnly Property PrehledOdvoduTrzeb As clsPrehledVysledek
		Get
			Static pPrehledOdvoduTrzeb As clsPrehledVysledek = Nothing
			If pPrehledOdvoduTrzeb Is Nothing Then
				Dim PocatecniPosledniDatum As Date = #1/1/2000#
				Dim TempHotovostPokladny As clsHotovostPokladny = Me.DejPredchoziHotovostPokladnyStejnehoTypu
				If Not TempHotovostPokladny Is Nothing Then
					PocatecniPosledniDatum = TempHotovostPokladny.Zadano
				End If
				' Same period and terminal as the cash overview, but with the overview definition
				' of ID -46. DejZacatekDokumentu prints it only for handovers.
				pPrehledOdvoduTrzeb = New clsPrehledVysledek(colPrehledy.GetItem(-46), Me.Terminal.ID, PocatecniPosledniDatum, Me.Zadano)
			End If
			Return pPrehledOdvoduTrzeb
		End Get
	End Property

	''' <summary>
	''' Vrací součet všech hotovostních položek daného záznamu pokladny
	''' </summary>
	Public Function DejSoucetHotovosti() As Decimal
		' The sum is computed by SystemDB for this record.
		Return SystemDB.DejSoucetHotovosti(Me)
	End Function

	''' <summary>
	''' Vrací součet všech odvodů daného záznamu pokladny 
	''' </summary>
	Public Function DejSoucetOdvodu() As Decimal
		Return SystemDB.DejSoucetOdvodu(Me)
	End Function

	''' <summary>
	''' Vrací součet všech položek záznamu pokladby za danou směnu splacených kartou
	''' </summary>
	Public ReadOnly Property DejSoucetPlatebKartou() As Decimal
		Get
			' A property and not a function, but it still queries SystemDB on every read.
			Return SystemDB.DejSoucetPlatebKartou(Me)
		End Get
	End Property

	''' <summary>
	''' Vrací nastavení Commandu na zobrazení daného typu sestavy.
	''' </summary>
	Public ReadOnly Property ZobrazDanoveDokladyCommand As System.Windows.Input.ICommand
		Get
			' A new command object is created on each read. The lambda receives the module name as
			' its parameter and opens the DanoveDokladyKOdvodum window for this terminal and
			' period.
			Return New clsGenericCommand(Sub(Modul As String)
											 Try
												 Dim HotovostPokladny = Me.DejPredchoziHotovostPokladnyStejnehoTypu

												 Dim Zacatek As Date
												 If Not HotovostPokladny Is Nothing Then
													 Zacatek = HotovostPokladny.Zadano
												 Else
													 ' With no previous record, the start date is 1
													 ' January 1900.
													 Zacatek = #1/1/1900#
												 End If

												 clsJadroISKAM.GetJadro.ZobrazOkno(clsISKAMURL.AddURL(Modul, "DanoveDokladyKOdvodum").AddValue("IDTerminal", Me.Terminal.ID).AddValue("Zacatek", Zacatek).AddValue("Konec", Me.Zadano), False, True)
											 Catch ex As Exception
												 ' Errors are logged and not rethrown, so a failing
												 ' command leaves the caller running.
												 Call clsLogError.LogError(ex)
											 End Try
										 End Sub)
		End Get
	End Property

#End Region 'Sestavy

	''' <summary>
	''' Default load settings for the HotovostPokladny table on the "System" connection, with
	''' primary key ID. UpravLoadParams is called last, so its initial-load query replaces the TOP 0
	''' query set here.
	''' </summary>
	Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
		Dim LoadParams As DataRowBasedObject.LoadParams

		LoadParams = New DataRowBasedObject.LoadParams
		LoadParams.LoadCommandForAllMembers = "SELECT * FROM HotovostPokladny WHERE 1=1"
		' TOP 0 returns only the table structure and no rows.
		LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM HotovostPokladny"
		LoadParams.PrimaryKeyNameForQuery = "ID"
		LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
		LoadParams.ConnectionName = "System"
		LoadParams.TableName = "HotovostPokladny"
		LoadParams.HasValue = True
		LoadParams.HasColumnZmenil = True
		LoadParams.HasColumnZmeneno = True
		LoadParams.CollectionName = "colHotovostPokladny"

		UpravLoadParams(LoadParams)

		Return LoadParams
	End Function

	''' <summary>
	''' The collection needs a public parameterless constructor; records are obtained through the
	''' collection's GetItem.
	''' </summary>
	<Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
	Public Sub New()
		MyBase.New()
	End Sub

	''' <summary>
	''' Definuje maximální délku pro jednotlivé texty záznamu pokladny.
	''' </summary>
	Public Class DelkyRetezcu
		Friend Sub New()
			MyBase.New()
		End Sub
		Public ReadOnly Property IDkZaznamyPokladny As Integer
			Get
				Return 1
			End Get
		End Property
	End Class
	''' <summary>
	''' One shared instance serves every record, because the lengths do not depend on the row.
	''' </summary>
	Private Shared ReadOnly mDelky As New DelkyRetezcu
	Public ReadOnly Property MaximalniDelka As DelkyRetezcu
		Get
			Return mDelky
		End Get
	End Property

	Public Property Castka() As Decimal
		Get
			Return _
			 CDec(Me("Castka"))
		End Get
		Set(ByVal Value As Decimal)
			' When MenimHodnotuPropertky returns False, the property is left without writing the
			' value.
			If Not MenimHodnotuPropertky("Castka", Value) Then Exit Property
			Me("Castka") = Value
		End Set
	End Property
	Public ReadOnly Property ID() As Integer
		Get
			Return _
			 CInt(Me("ID"))
		End Get
	End Property
	''' <summary>
	''' The list of type descriptions from colZaznamyPokladny, the same for every record.
	''' </summary>
	Public ReadOnly Property kZaznamyPokladny() As ReadOnlyCollection(Of clsPopisEnumu(Of ZaznamyPokladny))
		Get
			Return colZaznamyPokladny.DejKolekci
		End Get
	End Property
	Public ReadOnly Property ZaznamyPokladnyPopis() As String
		Get
			' SingleOrDefault returns Nothing when no description matches and throws when more
			' than one does. The empty string below covers the first case.
			Dim Temp = kZaznamyPokladny.SingleOrDefault(Function(f As clsPopisEnumu(Of ZaznamyPokladny))
															Return (f.ID = Me.IDkZaznamyPokladny)
														End Function)
			If Not Temp Is Nothing Then
				Return Temp.Popis
			End If
			Return ""
		End Get
	End Property
	Public Property IDkZaznamyPokladny() As ZaznamyPokladny
		Get
			' The type is stored as one character and converted through its character code. For
			' example, a value of 68 is written as "D" by Chr and read back as 68 by Asc.
			Return Asc(Me("IDkZaznamyPokladny"))
		End Get
		Set(ByVal Value As ZaznamyPokladny)
			Me("IDkZaznamyPokladny") = Chr(Value)
		End Set
	End Property
	Public Property Terminal() As clsTerminal
		Get
			' Returns Nothing when the indexer gives Nothing for the column; otherwise the ID is
			' narrowed to Short for the lookup in colTerminaly.
			If Me("IDTerminaly") Is Nothing Then Return Nothing
			Return colTerminaly.GetItem(CShort(Me("IDTerminaly")))
		End Get
		Set(ByVal Value As clsTerminal)
			' Nothing is written to the row as DBNull. This setter, like the user setters below,
			' does not go through MenimHodnotuPropertky.
			If Value Is Nothing Then
				Me("IDTerminaly") = DBNull.Value
			Else
				Me("IDTerminaly") = Value.ID
			End If
		End Set
	End Property
	<PopisParametru(884)> _
	Public Property UzivatelPotvrdil() As clsUzivatel
		Get
			If Me("IDUzivatelePotvrdil") Is Nothing Then Return Nothing
			Return colUzivatele.GetItem(CShort(Me("IDUzivatelePotvrdil")))
		End Get
		Set(ByVal Value As clsUzivatel)
			If Value Is Nothing Then
				Me("IDUzivatelePotvrdil") = DBNull.Value
			Else
				Me("IDUzivatelePotvrdil") = Value.ID
			End If
		End Set
	End Property
	<PopisParametru(596)> _
	 Public Property UzivatelZadal() As clsUzivatel
		Get
			If Me("IDUzivateleZadal") Is Nothing Then Return Nothing
			Return colUzivatele.GetItem(CShort(Me("IDUzivateleZadal")))
		End Get
		Set(ByVal Value As clsUzivatel)
			If Value Is Nothing Then
				Me("IDUzivateleZadal") = DBNull.Value
			Else
				Me("IDUzivateleZadal") = Value.ID
			End If
		End Set
	End Property
	Public Property SessID() As Integer
		Get
			Return _
			 CInt(Me("SessID"))
		End Get
		Set(ByVal Value As Integer)
			If Not MenimHodnotuPropertky("SessID", Value) Then Exit Property
			Me("SessID") = Value
		End Set
	End Property
	Public Property StavPred() As Nullable(Of Decimal)
		Get
			Dim Temp = Me("StavPred")
			If Temp Is Nothing Then Return Nothing
			' The boxed Decimal from the row is unboxed straight into Nullable(Of Decimal).
			Return DirectCast(Temp, Nullable(Of Decimal))
		End Get
		Set(ByVal Value As Nullable(Of Decimal))
			If Not MenimHodnotuPropertky("StavPred", Value) Then Exit Property
			Me("StavPred") = Value
		End Set
	End Property
	Public Property Zadano() As Date
		Get
			Return _
			 CDate(Me("Zadano"))
		End Get
		Set(ByVal Value As Date)
			If Not MenimHodnotuPropertky("Zadano", Value) Then Exit Property
			Me("Zadano") = Value
		End Set
	End Property
	Public ReadOnly Property Zmeneno() As Date
		Get
			Return CDate(Me("Zmeneno"))
		End Get
	End Property
	<PopisParametru(102)> Public ReadOnly Property Zmenil() As clsUzivatel
		Get
			' Unlike the other user properties, there is no check for Nothing before the ID is
			' converted with CShort.
			Return colUzivatele.GetItem(CShort(Me("Zmenil")))
		End Get
	End Property

	''' <summary>
	''' Maps a changed column to the properties that depend on it. A type change also affects
	''' ZaznamyPokladnyPopis, and a foreign key affects its object property; any other column maps
	''' to a property of the same name.
	''' </summary>
	Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
		Select Case ColumnName
			Case "IDkZaznamyPokladny" : Return {"IDkZaznamyPokladny", "ZaznamyPokladnyPopis"}
			Case "IDTerminaly" : Return {"Terminal"}
			Case "IDUzivatelePotvrdil" : Return {"UzivatelPotvrdil"}
			Case "IDUzivateleZadal" : Return {"UzivatelZadal"}
			Case Else
				Return {ColumnName}
		End Select
	End Function
End Class
