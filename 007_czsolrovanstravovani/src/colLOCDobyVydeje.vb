Imports cz.solrovan.common

''' <summary>
''' Kolekce dob vydeje
''' </summary>
Public Class colLOCDobyVydeje
    Inherits TableBasedCollection(Of clsLOCDobaVydeje, Byte)

    ''' <summary>
    ''' Shared instance over the shared table. DejDobyVydeje always returns this object.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As New colLOCDobyVydeje(TableBasedCollection(Of clsLOCDobaVydeje, Byte).SharedDataTable)

    Shared Sub New()
        ' The default view of the shared table is ordered by name, not by ID.
        TableBasedCollection(Of clsLOCDobaVydeje, Byte).SharedDataTable.DefaultView.Sort = "Nazev"
    End Sub

    ''' <summary>
    ''' Vrátí kolekci všech dob výdeje
    ''' </summary>
    ''' <remarks>Vše načtené, tvoří se prostým filtrováním v .net</remarks>
    Public Shared Function DejDobyVydeje() As colLOCDobyVydeje
        Return mMyCollection
    End Function

    ''' <summary>
    ''' Vrátí opravdovou kolekci všech dob výdeje v jídelníčcích pro "dnešní" datum
    ''' </summary>
    Public Shared Function DejDobyVydejeZJidelnickuProDnes() As colLOCDobyVydeje
        ' Built from today's menus by local date. Each call gives a new collection.
        Dim DT As DataTable = StravovaniDB.DejDobyVydejeZJidelnickuLOC(DateTime.Today)
        Return New colLOCDobyVydeje(DT)
    End Function

    ''' <summary>
    ''' načte návratovou hodnotu uložené procedury dbo.DejDobyVydejeObjednavekNaDnes  - to je kvůli rozkládajícímu se časovému období objednávek
    ''' </summary>
    Public Shared Function DejDobyVydejeKataloguObjednavek(ByVal Datum As Date) As colLOCDobyVydeje

        Dim DT As DataTable = StravovaniDB.DejLOCDobyVydejeObjednavekNaDnes(Datum)

        ' The query may yield no table. In that case the result is Nothing, and callers must check
        ' for it.
        If Not DT Is Nothing Then
            Return New colLOCDobyVydeje(DT)
        Else
            Return Nothing
        End If

    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
