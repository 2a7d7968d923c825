Imports cz.solrovan.common

''' <summary>
''' Kolekce uživatelů, která se používá pro výběr uživatele z UI komponent
''' 300811 Pokud se přidá nebo odebere jakýkoliv uživatel, je kolekce zrušena a už se znovu nevrací!
''' </summary>
''' <remarks></remarks>
Public Class colUzivateleSVyberem
    Inherits TableBasedCheckedCollection(Of clsUzivatel, Short)

    Public Sub New()
        ' Only positive IDs and active users are included. The ORDER BY is part of the filter
        ' string.
        MyBase.New(New colUzivatele("ID>0 AND Zrus=0 ORDER BY IDUzivateleSkupiny, Prijmeni"))
    End Sub

    ''' <summary>
    ''' Pole ID zaškrtnutých uživatelů, ale abecedně utříděné ostatními vlastnostmi
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Property CheckedIDs() As Short()
        Get
            ' This allocates Count+1 slots, one per item plus one, and the array is trimmed below.
            Dim rv(Me.Count) As Short
            Dim Pocitadlo As Integer = 0
            For Each Item In Me
                If Item.Checked Then
                    rv(Pocitadlo) = Item.Value.ID
                    Pocitadlo += 1
                End If
            Next
            ' With nothing checked, this gives an empty array.
            ReDim Preserve rv(Pocitadlo - 1) ' Abych omezil velikost pole jen o ty které měla programově nastaveno
            Return rv
        End Get
        Set(ByVal Value As Short())
            For Each Item In Me
                ' IDs with no matching user are ignored. A Nothing array throws.
                Item.Checked = Value.Contains(Item.Value.ID)
            Next
        End Set
    End Property

End Class
