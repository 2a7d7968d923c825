' Collects electricity meter readings over a shared DataTable, which
' DejElektromeryOdectyBlokDoSharedTable asks HotelDB to fill for a block and date, and keeps one
' shared collection over it sorted by DatumOdectu. The lookup methods first search the shared
' table for the meter and date, and query HotelDB when too few rows are cached. They catch any
' exception and return Nothing. In design mode the shared constructor stops early and
' DejVsechnyElektromeryOdecty returns Nothing.
Imports cz.solrovan.sys
Imports cz.solrovan.common
Public Class colElektromeryOdecty
    Inherits TableBasedCollection(Of clsElektromerOdecet, Integer)

#Region " Shared Collection Vytvoření "
    Shared ReadOnly mMyCollectionVsechny As colElektromeryOdecty
    Shared Sub New()
        If clsJadroISKAM.GetJadro.DesignMode Then
            Exit Sub
        End If
        SharedDataTable.DefaultView.Sort = NameOf(clsElektromerOdecet.DatumOdectu)
        mMyCollectionVsechny = New colElektromeryOdecty(SharedDataTable)
    End Sub
    Public Shared Function DejVsechnyElektromeryOdecty() As colElektromeryOdecty
        If clsJadroISKAM.GetJadro.DesignMode Then
            Return Nothing
        End If
        Return mMyCollectionVsechny
    End Function
#End Region 'Shared Collection Vytvoření

    Public Shared Sub DejElektromeryOdectyBlokDoSharedTable(IDProvozyBlok As Integer, Datum As Date)
        HotelDB.DejOdectyElektromeruDoSharedTable(IDProvozyBlok, Datum)
    End Sub
    Public Shared Function DejPosledniOdecetElektromeru(IDElektromery As Integer, DatumOdectu As Date, PredposledniOdecet As Boolean) As clsElektromerOdecet
        Try
            ' Selects the meter's rows dated on or before DatumOdectu, newest first, with Zadano
            ' breaking ties. With fewer than two cached rows the request goes to HotelDB, even
            ' when only the latest reading is wanted.
            Dim Poslednich As DataRow() = SharedDataTable.Select("IDElektromery=" & IDElektromery & " AND DatumOdectu <='" & DatumOdectu & "'", "DatumOdectu DESC, Zadano DESC")
            Dim PoslednichColl As colElektromeryOdecty
            If Poslednich Is Nothing OrElse Poslednich.Count < 2 Then
                PoslednichColl = New colElektromeryOdecty(HotelDB.DejPosledniDveOdecetyElektromeru(IDElektromery, DatumOdectu))
            Else
                PoslednichColl = New colElektromeryOdecty(Poslednich.CopyToDataTable)
            End If
            ' Index 1 is the second-newest reading. For example, with readings on days 10, 20 and
            ' 30 and DatumOdectu on day 25, the rows are 20 then 10, so this returns 10 and the
            ' other branch returns 20.
            If PredposledniOdecet Then
                Return PoslednichColl.ItemAt(1)
            Else
                Return PoslednichColl.FirstOrDefault
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Shared Function DejPosledniDvaOdectyElektromeru(IDElektromery As Integer, DatumOdectu As Date) As List(Of clsElektromerOdecet)
        Try
            Dim Odect As New List(Of clsElektromerOdecet)
            Dim Rows = SharedDataTable.Select("IDElektromery=" & IDElektromery & " AND DatumOdectu <='" & DatumOdectu & "'", "DatumOdectu DESC, Zadano DESC")
            If Rows Is Nothing OrElse Rows.Count < 2 Then
                Odect = New colElektromeryOdecty(HotelDB.DejPosledniDveOdecetyElektromeru(IDElektromery, DatumOdectu)).ToList
            Else
                ' Takes only the two newest cached rows; the HotelDB branch above handles the case
                ' of fewer than two.
                Odect = New colElektromeryOdecty(Rows.AsEnumerable.Take(2).CopyToDataTable).ToList
            End If
            Return Odect
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Shared Function DejNasledujiciOdecetElektromeru(IDElektromery As Integer, DatumOdectu As Date) As clsElektromerOdecet
        Try
            ' Selects strictly later readings, oldest first, so FirstOrDefault gives the next
            ' reading after DatumOdectu; HotelDB is asked only when none are cached.
            Dim Nasledujici As DataRow() = SharedDataTable.Select("IDElektromery=" & IDElektromery & " AND DatumOdectu >'" & DatumOdectu & "'", "DatumOdectu, Zadano")
            Dim NaslColl As colElektromeryOdecty
            If Nasledujici Is Nothing OrElse Nasledujici.Count < 1 Then
                NaslColl = New colElektromeryOdecty(HotelDB.DejNasledujiciOdecetElektromeru(IDElektromery, DatumOdectu))
            Else
                NaslColl = New colElektromeryOdecty(Nasledujici.CopyToDataTable)
            End If
            Return NaslColl.FirstOrDefault
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function DejOdectyElektromeruPodleUbytovani(IDUbytovani As Integer) As colElektromeryOdecty
        Dim DT As DataTable = HotelDB.DejOdectyElektromeruPodleUbytovani(IDUbytovani)
        ' A missing table from HotelDB gives Nothing rather than an empty collection.
        If DT Is Nothing Then
            Return Nothing
        Else
            Return New colElektromeryOdecty(DT)
        End If
    End Function

    Public Shared Function DejHromadneDouctovaniDT(Where As String, IDZaloha As Integer, IDDouctovani As Integer, Dnesni As Boolean, Vyuctovat As Boolean) As DataTable
        Return HotelDB.DejTabulkuProHromadneDouctovaniElektromeru(Where, IDZaloha, IDDouctovani, Dnesni, Vyuctovat)
    End Function

    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
