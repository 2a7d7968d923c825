' Collection of clsProdukt keyed by Integer, with static helpers of two kinds. Some build filtered
' vcolProdukty views over the shared table. The rest wrap a DataTable from StravovaniDB in a new
' colProdukty. Zbozi and the two DejVsechnyProdukty helpers create their view on the first call
' and return that same instance afterwards. Every view filter shown here excludes cancelled
' products with Zruseno IS NULL. vcolProdukty adds a copy of the view as a DataTable and a
' comma-joined list of IDs.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class colProdukty
    Inherits TableBasedCollection(Of clsProdukt, Integer)

#Region "Kolekce pohledů"

    ''' <summary>
    ''' Filled on the first call to Zbozi and shared by all later callers.
    ''' </summary>
    Private Shared sPohledZbozi As vcolProdukty
    Public Shared Function Zbozi() As vcolProdukty
        If sPohledZbozi Is Nothing Then
            ' Keeps products with Zbozi=1 that are not cancelled, sorted by Nazev.
            sPohledZbozi = New vcolProdukty("Zbozi=1 AND Zruseno IS NULL", "Nazev")
        End If

        Return sPohledZbozi

    End Function

    Private Shared sPohledVsechnyProdukty As vcolProdukty
    Public Shared Function DejVsechnyProdukty() As vcolProdukty
        If sPohledVsechnyProdukty Is Nothing Then
            sPohledVsechnyProdukty = New vcolProdukty("Zruseno IS NULL", "Nazev")
        End If

        Return sPohledVsechnyProdukty
    End Function

    Private Shared sPohledVsechnyProduktyRazeny As vcolProdukty
    Public Shared Function DejVsechnyProduktyRazenyDleTypu() As vcolProdukty
        If sPohledVsechnyProduktyRazeny Is Nothing Then
            ' Keeps only rows with JeSlozen = 0, sorted first by IDTypyProduktu and then by Nazev.
            sPohledVsechnyProduktyRazeny = New vcolProdukty("Zruseno IS NULL AND JeSlozen = 0", "IDTypyProduktu, Nazev")
        End If

        Return sPohledVsechnyProduktyRazeny
    End Function


    ''' <summary>
    ''' Returns a raw DataTable and takes Datum before Provoz, unlike the colProdukty overload
    ''' below, which takes Provoz, Datum and DobaVydeje.
    ''' </summary>
    Public Shared Function DejProduktyVJidelnicku(Datum As Date, Provoz As clsProvoz, Optional JeZobrazovano As Boolean = False) As DataTable
        Return StravovaniDB.DejProduktyVJidelnicku(Datum, Provoz, JeZobrazovano)
    End Function

#End Region

#Region "Navrácení pohledů"
    ''' <summary>
    ''' Shadows the base member of this name; each call returns a new view whose 0=1 filter matches
    ''' no row.
    ''' </summary>
    Public Shared Shadows Function DejPrazdnyPohledProdukty() As vcolProdukty
        Return New vcolProdukty()
    End Function


    Public Shared Function DejVsechnyProduktyRazenTyp() As colProdukty
        Return New colProdukty(StravovaniDB.DejProduktyRazenyDleTypu)
    End Function

    Public Shared Function DejProduktyFiltrStromProduktu(Produkty As String) As colProdukty
        Return New colProdukty(StravovaniDB.DejProduktyFiltrStromProduktu(Produkty))
    End Function

    Public Shared Function DejVsechnyProduktyAMenuRazenTyp() As colProdukty
        Return New colProdukty(StravovaniDB.DejProduktyAMenuRazenyDleTypu())
    End Function

    Public Shared Function DejProduktyAMenuFiltrStromProduktu(Produkty As String) As colProdukty
        Return New colProdukty(StravovaniDB.DejProduktyAMenuFiltrStromProduktu(Produkty))
    End Function

    ''' <summary>
    ''' Načte produkty v jídelničcích pro zadaný provoz. DataTable se vytvoří těsně s aktuálním obsahem tabulek z serveru.
    ''' </summary>
    Public Shared Function DejProduktyVJidelnicku(ByVal Provoz As clsProvoz, ByVal Datum As Date, DobaVydeje As clsDobaVydeje) As colProdukty

        'jestli datum není Monday, načte data pro týden, kde je Datum
        If Datum.DayOfWeek <> DayOfWeek.Monday Then Datum = Datum.AddDays(-1 * IIf(Datum.DayOfWeek = DayOfWeek.Sunday, 6, Datum.DayOfWeek - 1))

        ' By this point Datum has been moved back to the Monday of its week. DayOfWeek counts
        ' Sunday as 0, so Sunday goes back 6 days and any other day goes back DayOfWeek minus 1;
        ' for example, Thursday (4) goes back 3 days.
        Dim DT As DataTable = StravovaniDB.DejProduktyVJidelnicku(Provoz, Datum, DobaVydeje)

        Dim Kol As New colProdukty(DT)
        Return Kol

    End Function

    Public Shared Function DejProduktyZalozkyTS(Provoz As clsProvoz, ZalozkaTS As clsTypZalozkyTS) As colProdukty
        Dim tab As DataTable = StravovaniDB.DejProduktyZalozkyTS(Provoz, ZalozkaTS)
        Return New colProdukty(tab)
    End Function

    ''' <summary>
    ''' Vrací produkt se zadaným ID z pohledu nezrušených produktů.
    ''' </summary>
    Public Shared Function VratProdukt(ID As Integer) As clsProdukt
        ' Rebuilds the shared view on each call with the ID in its filter, so a cancelled or
        ' unknown ID leaves the view empty and FirstOrDefault returns Nothing.
        sPohledProdukt = New vcolProdukty("Zruseno IS NULL AND ID =" & ID, "Nazev")

        Return sPohledProdukt.FirstOrDefault
    End Function
#End Region


    Private Shared sPohledProdukt As vcolProdukty

    ''' <summary>
    ''' Vrací, jestli existuje zadaný čárový kod č.
    ''' </summary>
    Public Shared Function ExistujeCarovyKod(Kod As String) As Boolean
        Return StravovaniDB.ExistujeCarovyKodVDB(Kod)
    End Function

    Private Shared ReadOnly mMyCollection As New colProdukty(TableBasedCollection(Of clsProdukt, Integer).SharedDataTable)

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)

    End Sub
End Class

Public Class vcolProdukty
    Inherits ViewBasedCollection(Of clsProdukt, Integer)

    Public Function ToTable() As DataTable
        Return mView.ToTable
    End Function

    Public Function IDs() As String
        ' For example, products with IDs 3, 7 and 12 give "3,7,12", and an empty view gives an
        ' empty string.
        Return String.Join(",", (From p As clsProdukt In Me Select IDText = p.ID.ToString))
    End Function

    Public Sub New(ByVal RowFilter As String, ByVal Sort As String)
        MyBase.New(RowFilter, Sort)
    End Sub

    Friend Sub New()
        ' The 0=1 filter matches no row, which gives an empty view that still sorts by Nazev.
        MyBase.New("0=1", "Nazev")
    End Sub
End Class
