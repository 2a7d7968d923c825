' Collection of clsSkladovaCena keyed by Integer, with static helpers. DejSkladovouCenu searches
' the shared table in memory, DejSkladovouCenu2 searches a table passed in, and the other helpers
' pass their arguments to StravovaniDB or build vcolSkladoveCeny views. vcolSkladoveCeny lists the
' prices of one product and one Provoz that are not cancelled, ordered by Zacatek.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class colSkladoveCeny
    Inherits TableBasedCollection(Of clsSkladovaCena, Integer)

#Region "Metody ke skladové kartě"

    ''' <summary>
    ''' Vrací skladovou cenu pro konkrétní provoz, produkt a datum.
    ''' </summary>
    Public Shared Function DejSkladovouCenu(Provoz As clsProvoz, Produkt As clsProdukt, Datum As Date) As clsSkladovaCena

        ' Keeps rows for this Provoz and product whose Zacatek is on or before Datum and that are
        ' not cancelled, newest first. For example, prices starting on the 1st and the 15th,
        ' queried for the 10th, leave only the 1st.
        Dim Radky() As DataRow =
        SharedDataTable.Select("IDProvozy=" & clsSQLDatabase.NotNullFiltr(Provoz.ID) & " AND IDProdukty=" & clsSQLDatabase.NotNullFiltr(Produkt.ID) &
            " AND Zacatek<=" & clsSQLDatabase.NotNullFiltr(Datum) & " AND Zruseno IS NULL", "Zacatek DESC")

        ' With no matching row, the method returns a new item from GetNewItem instead of Nothing.
        If Radky.Length = 0 Then
            'Vrátit nějakou defaultní hodnoty
            Return GetNewItem()
        End If
        ' Thanks to the DESC sort, the first row has the latest start; its ID is resolved through
        ' GetItem.
        Return GetItem(Radky(0)("ID"))

    End Function

    ''' <summary>
    ''' Vrací řádky skladových cen pro konkrétní provoz a produkt ze zadané tabulky.
    ''' </summary>
    Public Shared Function DejSkladovouCenu2(Provoz As clsProvoz, Produkt As clsProdukt, Tabulka As DataTable) As DataRow()

        ' Unlike DejSkladovouCenu, this applies no date or Zruseno filter and no sort.
        Dim Radky() As DataRow =
        Tabulka.Select("IDProvozy=" & clsSQLDatabase.NotNullFiltr(Provoz.ID) & " AND IDProdukty=" & clsSQLDatabase.NotNullFiltr(Produkt.ID))

        Return Radky
    End Function

    Public Shared Sub HromadneUlozeni(NaplneniTabulkyZmeny As String, Datum As Date)
        StravovaniDB.HromadneUlozeniZmenSkladovychCen(NaplneniTabulkyZmeny, Datum)
    End Sub

    Public Shared Function DejSkladovaCenaHistorie(IDProdukty As Integer, IDProvozy As Integer) As vcolSkladoveCeny
        Return New vcolSkladoveCeny(IDProdukty, IDProvozy)
    End Function

    Public Shared Function DejSkladovuCenuHistorie2(IDProdukty As Integer, IDProvozy As Integer) As colSkladoveCeny

        Return New colSkladoveCeny(StravovaniDB.DejSkladovuCenuHistorie(IDProdukty, IDProvozy))
    End Function


    Public Shared Sub OdstranZHistorie(SkladovaCena As clsSkladovaCena)
        StravovaniDB.OdstranZHistorie(SkladovaCena)
    End Sub

    Public Shared Shadows Function DejPrazdnyPohledSkladoveCeny() As vcolSkladoveCeny
        Return New vcolSkladoveCeny
    End Function


    Public Shared Sub ZkopirovatZRadku(Odkud As clsProdukt, Kam As clsProdukt)
        StravovaniDB.ZkopirovatZRadku(Odkud, Kam)
    End Sub

    Public Shared Sub ZkopirovatZeSloupce(Odkud As clsProvoz, Kam As clsProvoz)
        StravovaniDB.ZkopirovatZeSloupce(Odkud, Kam)
    End Sub

    Public Shared Sub ZkopirovatZeSlupceFiltr(Odkud As clsProvoz, Kam As clsProvoz, ProduktyTable As String)
        StravovaniDB.ZkopirovatZeSloupceFiltr(Odkud, Kam, ProduktyTable)
    End Sub
#End Region

#Region "Jednorázová metoda pro naplnění skladových cen"
    Public Shared Sub ImportSkladovychCen()
        StravovaniDB.NactiSkladoveCenyZPohledu()
    End Sub
#End Region

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)

    End Sub

End Class

Partial Public Class vcolSkladoveCeny
    Inherits ViewBasedCollection(Of clsSkladovaCena, Integer)

    Public Sub New(ByVal IDProdukty As Integer, ByVal IDProvozy As Integer)
        ' The IDs are written into the filter; for example, (5, 2) gives "IDProdukty=5 AND
        ' IDProvozy=2 AND Zruseno IS NULL".
        MyBase.New("IDProdukty=" & IDProdukty & " AND IDProvozy=" & IDProvozy & " AND Zruseno IS NULL", "Zacatek")
    End Sub


    Friend Sub New()
        MyBase.New("0=1", "Zacatek")
    End Sub


End Class
