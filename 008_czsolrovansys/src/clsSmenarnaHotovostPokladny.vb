' Keeps the cash state of a terminal's exchange-office till and prints its handover or top-up
' report. Shared functions read the current balance per currency or record a top-up or handover
' for the current terminal. Each record links to the previous record of the same type, and its
' entry time bounds the reports. Several report results are cached in Static locals, which are
' kept per instance. Printing builds an A4 FlowDocument from a header section, the movement table
' and a signature section.
Partial Public Class clsSmenarnaHotovostPokladny

    ''' <summary>
    ''' One currency's balance. It holds only the currency ID and looks up the currency object each
    ''' time it is read.
    ''' </summary>
    Public Class StavVMene

        Private mIDMeny As Integer
        Private mCastka As Decimal

        Friend Sub New(IDMeny As Integer, Castka As Decimal)
            mIDMeny = IDMeny
            mCastka = Castka
        End Sub

        Public ReadOnly Property Mena As clsMena
            Get
                ' The stored Integer ID is narrowed with CShort to match the collection's Short
                ' key. An ID outside the Short range throws OverflowException.
                Return common.TableBasedCollection(Of clsMena, Short).GetItem(CShort(mIDMeny))
            End Get
        End Property

        Public Property Castka As Decimal
            Get
                Return mCastka
            End Get
            Set(value As Decimal)
                mCastka = value
            End Set
        End Property

    End Class

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As common.DataRowBasedObject.LoadParams)
        ' Rows come from a query limited to the terminal this process runs on, newest entries
        ' first.
        LoadParams.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM SmenarnaHotovostPokladny WHERE IDTerminaly=" & clsJadroISKAM.GetJadro.Terminal.ID & " ORDER BY Zadano DESC"
    End Sub

    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' For example, a record reads as "description | terminal name | entry time".
            Return ZaznamyPokladnyPopis & " | " & Terminal.Nazev & " | " & Zadano.ToString
        End Get
    End Property

    ''' <summary>
    ''' Builds one StavVMene per row that the database call returns, reading the IDMeny and Castka
    ''' columns. An empty table gives an empty list.
    ''' </summary>
    Public Shared Function AktualniStavPokladny(Terminal As clsTerminal) As List(Of StavVMene)
        Dim vyTab = SystemDB.AktualniStavHotovostiSmenarny(Terminal.ID)
        Dim vyRet As New List(Of StavVMene)
        For Each vr As DataRow In vyTab.Rows
            vyRet.Add(New StavVMene(CInt(vr("IDMeny")), CDec(vr("Castka"))))
        Next
        Return vyRet
    End Function

    ' Předchozí hotovost v pokladně, týkající se toho stejného typu operace u terminálu...
    Public ReadOnly Property DejPredchoziHotovostPokladnyStejnehoTypu As clsSmenarnaHotovostPokladny
        Get
            ' -100 means the lookup has not run yet, so the database is asked only once per
            ' instance. A result of -1 means there is no previous record, and the property then
            ' returns Nothing.
            Static PredchoziID As Integer = -100
            If PredchoziID = -100 Then PredchoziID = SystemDB.DejIDPredchoziOperaceSmenarny(ID)
            If PredchoziID = -1 Then Return Nothing
            Return common.TableBasedCollection(Of clsSmenarnaHotovostPokladny, Integer).GetItem(PredchoziID)
        End Get
    End Property

    ''' <summary>
    ''' Sends the current terminal, the user and the per-currency amounts to the database, then
    ''' casts the returned record to this type.
    ''' </summary>
    Public Shared Function ZadejDotaciPokladny(Uzivatel As clsUzivatel, DotaceMeny As List(Of DotaceMeny)) As clsSmenarnaHotovostPokladny
        Return CType(sys.SystemDB.ZadejDotaciPokladnySmenarny(clsJadroISKAM.GetJadro.Terminal.ID, Uzivatel.ID, DotaceMeny), clsSmenarnaHotovostPokladny)
    End Function

    Public Shared Function ZadejPredaniPokladny(Uzivatel As clsUzivatel, DotaceMeny As List(Of DotaceMeny)) As clsSmenarnaHotovostPokladny
        Return CType(sys.SystemDB.ZadejPredaniPokladnySmenarny(clsJadroISKAM.GetJadro.Terminal.ID, Uzivatel.ID, DotaceMeny), clsSmenarnaHotovostPokladny)
    End Function

    Public ReadOnly Property RekapitulaceDotace As clsPrehledVysledek
        Get
            ' The Static local is created on the first read and reused afterward. The overview is
            ' looked up by key -235 and parameterised by this record's ID.
            Static RekapDot As New clsPrehledVysledek(common.TableBasedCollection(Of clsPrehled, Short).GetItem(-235), ID)
            Return RekapDot
        End Get
    End Property

    Public ReadOnly Property RekapitulacePredani As clsPrehledVysledek
        Get
            Static RekapPred As New clsPrehledVysledek(common.TableBasedCollection(Of clsPrehled, Short).GetItem(-236), ID)
            Return RekapPred
        End Get
    End Property

    Public ReadOnly Property VypisValutPredani As clsPrehledVysledek
        Get
            ' Reports start from this fallback date when there is no earlier record of the same
            ' type.
            Dim ArgOd As Date = #1/1/2000#
            Dim DS As clsSmenarnaHotovostPokladny = DejPredchoziHotovostPokladnyStejnehoTypu
            If DS IsNot Nothing Then
                ArgOd = DS.Zadano
            End If
            ' The Static initializer runs only on the first read of each instance, so the date
            ' range built on that read is the one used for later reads. Dates are formatted as
            ' "dd.MM.yyyy HH:mm:ss" and joined with ";".
            Static VypVal As New clsPrehledVysledek(common.TableBasedCollection(Of clsPrehled, Short).GetItem(-240), Terminal.ID, ArgOd.ToString("dd.MM.yyyy HH:mm:ss") & ";" & Zadano.ToString("dd.MM.yyyy HH:mm:ss"))
            Return VypVal
        End Get
    End Property

    Public ReadOnly Property PrehledPohybu As clsPrehledVysledek
        Get
            ' Created lazily: the previous record's time (or the fallback date) and this record's
            ' time bound the movement overview for the terminal.
            Static PrehPoh As clsPrehledVysledek = Nothing
            If PrehPoh Is Nothing Then
                Dim ZaznPred As Date = #1/1/2000#
                Dim ZaznNov As Date = Zadano
                Dim DS As clsSmenarnaHotovostPokladny = DejPredchoziHotovostPokladnyStejnehoTypu
                If DS IsNot Nothing Then
                    ZaznPred = DS.Zadano
                End If
                PrehPoh = New clsPrehledVysledek(common.TableBasedCollection(Of clsPrehled, Short).GetItem(-231), ZaznPred, ZaznNov, Terminal.ID)
            End If
            Return PrehPoh
        End Get
    End Property

    ''' <summary>
    ''' Prints the assembled document, using ToStringP as its title.
    ''' </summary>
    Public Sub Tisk()
        common.clsZpracovaniDokumentu.Tiskni(DejFlowDocument, ToStringP)
    End Sub

    Private Function DejFlowDocument() As System.Windows.Documents.FlowDocument
        Dim lFD As System.Windows.Documents.FlowDocument = common.clsZpracovaniDokumentu.DejFlowDocument()
        lFD.PagePadding = common.clsZpracovaniDokumentu.OkrajeStranky
        lFD.PageWidth = common.clsZpracovaniDokumentu.VelikostA4.Width
        lFD.PageHeight = common.clsZpracovaniDokumentu.VelikostA4.Height

        ' The order of these blocks sets the page layout: header, movement table, then signatures.
        lFD.Blocks.Add(DejZacatekDokumentu())
        lFD.Blocks.Add(PrehledPohybu.TabulkaProTisk)

        lFD.Blocks.Add(DejKonecDokumentu())

        Return lFD
    End Function

    ''' <summary>
    ''' Builds the header: a centred bold title at 1.5× font size, a four-column info table, then
    ''' recap tables chosen by record type.
    ''' </summary>
    Private Function DejZacatekDokumentu() As System.Windows.Documents.Section
        Dim vySection As New System.Windows.Documents.Section()

        vySection.Blocks.Add(New System.Windows.Documents.Paragraph(New System.Windows.Documents.Bold(New System.Windows.Documents.Run(ZaznamyPokladnyPopis))) With {.TextAlignment = System.Windows.TextAlignment.Center, .FontSize = .FontSize * 1.5})

        Dim lDoc As New List(Of String())


        ' Used for the right-hand column pair. Empty strings are shown when there is no earlier
        ' record.
        Dim PredchoziHotovostPokladny As clsSmenarnaHotovostPokladny = DejPredchoziHotovostPokladnyStejnehoTypu()

        lDoc.Add(New String() {common.Roos.GRS(597, ":"), Zadano.ToString("d.M.yyyy HH:mm:ss"), common.Roos.GRS(4086, ":"), If(PredchoziHotovostPokladny IsNot Nothing, PredchoziHotovostPokladny.ZaznamyPokladnyPopis, "")})
        lDoc.Add(New String() {common.Roos.GRS(596, ":"), UzivatelZadal.ToStringP, common.Roos.GRS(597, ":"), If(PredchoziHotovostPokladny IsNot Nothing, PredchoziHotovostPokladny.Zadano.ToString("d.M.yyyy HH:mm:ss"), "")})
        lDoc.Add(New String() {common.Roos.GRS(884, ":"), UzivatelPotvrdil.ToStringP, "", ""})
        ' Each row holds two label/value pairs. Column 0 is fixed at 80 px and column 3 at 120 px,
        ' and column 3 is right-aligned on every row of the first row group.
        Dim lTable As System.Windows.Documents.Table = common.clsZpracovaniDokumentu.VytvorTabulku(4, lDoc)
        lTable.Columns(0).Width = New System.Windows.GridLength(80, System.Windows.GridUnitType.Pixel)
        lTable.Columns(3).Width = New System.Windows.GridLength(120, System.Windows.GridUnitType.Pixel)
        For Each lR As System.Windows.Documents.TableRow In lTable.RowGroups(0).Rows
            lR.Cells(3).TextAlignment = System.Windows.TextAlignment.Right
        Next
        vySection.Blocks.Add(lTable)

        ' A handover shows only its recap. Any other type shows the top-up recap followed by the
        ' titled currency listing.
        If IDkZaznamyPokladny = ZaznamyPokladny.PredaniSluzby Then
            vySection.Blocks.Add(RekapitulacePredani.TabulkaProTisk)
        Else
            vySection.Blocks.Add(RekapitulaceDotace.TabulkaProTisk)
            vySection.Blocks.Add(New System.Windows.Documents.Paragraph(New System.Windows.Documents.Bold(New System.Windows.Documents.Run(VypisValutPredani.Prehled.Nazev))) With {.TextAlignment = System.Windows.TextAlignment.Center})
            vySection.Blocks.Add(VypisValutPredani.TabulkaProTisk)
        End If

        vySection.Blocks.Add(New System.Windows.Documents.Paragraph(New System.Windows.Documents.Bold(New System.Windows.Documents.Run(common.Roos.GRS(4084)))) With {.TextAlignment = System.Windows.TextAlignment.Center})

        Return vySection
    End Function

    Private Function DejKonecDokumentu() As System.Windows.Documents.Section

        Dim lDoc As New List(Of String())

        Dim vySection As New System.Windows.Documents.Section()

        ' The first row has two dotted signature lines of 50 characters each. The second row
        ' places the entering and confirming users' names under them.
        lDoc.Add(New String() {common.Roos.GRS(5127, ":"), StrDup(50, "."), common.Roos.GRS(1114, ":"), StrDup(50, ".")})
        lDoc.Add(New String() {"", UzivatelZadal.ToStringP, "", UzivatelPotvrdil.ToStringP})

        Dim lTable As System.Windows.Documents.Table = common.clsZpracovaniDokumentu.VytvorTabulku(4, lDoc)
        lTable.Columns(0).Width = New System.Windows.GridLength(80, System.Windows.GridUnitType.Pixel)
        lTable.Columns(2).Width = New System.Windows.GridLength(80, System.Windows.GridUnitType.Pixel)

        ' The empty paragraph puts vertical space above the signatures.
        vySection.Blocks.Add(New System.Windows.Documents.Paragraph) ' Mezera
        vySection.Blocks.Add(lTable)

        Return vySection
    End Function

    ''' <summary>
    ''' View model for one currency row in a top-up or handover form. The planned amount can be
    ''' edited either as the change or as the resulting balance.
    ''' </summary>
    Public Class DotaceMeny
        Inherits common.clsViewModelBase

        Private mDotace As Decimal

        Public Property Mena As clsMena
        Public Property AktualniStav As Decimal

        Public Property Dotace As Decimal
            Get
                Return mDotace
            End Get
            Set(value As Decimal)
                mDotace = value
                ' StavPo is derived from Dotace, so bound views must also be told that StavPo
                ' changed.
                OnPropertyChanged("Dotace")
                OnPropertyChanged("StavPo")
            End Set
        End Property

        Public Property StavPo As Decimal
            Get
                Return AktualniStav + Dotace
            End Get
            Set(value As Decimal)
                ' Works out the change from the target balance. For example, with AktualniStav
                ' 100, setting StavPo to 150 makes Dotace 50.
                Dotace = value - AktualniStav
                OnPropertyChanged("StavPo")
            End Set
        End Property

    End Class

End Class
