' Reads and creates clsUbytovaniSmlouvaDodatek records tied to a clsUbytovaniSmlouva or a
' clsUbytovani. Each DejDodatky overload loads rows through HotelDB into a table collection and
' then returns a view filtered to that owner. The two Vytvor functions pass creation from a
' sys.clsDopis to HotelDB.
Imports cz.solrovan.common

Public Class colUbytovaniSmlouvyDodatky
    Inherits TableBasedCollection(Of clsUbytovaniSmlouvaDodatek, Integer)

    Public Shared Function DejDodatky(ByVal Smlouva As clsUbytovaniSmlouva) As vcolUbytovaniSmlouvyDodatky
        Dim col = New colUbytovaniSmlouvyDodatky(HotelDB.SmlouvyDodatky(Smlouva))
        Return New vcolUbytovaniSmlouvyDodatky(Smlouva)
    End Function
    Public Shared Function DejDodatky(ByVal Ubytovani As clsUbytovani) As vcolUbytovaniSmlouvyDodatky
        Dim col = New colUbytovaniSmlouvyDodatky(HotelDB.SmlouvyDodatky(Ubytovani))
        Return New vcolUbytovaniSmlouvyDodatky(Ubytovani)
    End Function
    Public Shared Function VytvorDodatekKUbytovani(ByVal Dopis As sys.clsDopis, ByVal Ubytovani As clsUbytovani) As clsUbytovaniSmlouvaDodatek
        Return HotelDB.VytvorDodatekKUbytovani(Dopis, Ubytovani)
    End Function
    Public Shared Function VytvorDodatekKeSmlouve(ByVal Dopis As sys.clsDopis, ByVal UbytovaciSmlouva As clsUbytovaniSmlouva) As clsUbytovaniSmlouvaDodatek
        Return HotelDB.VytvorDodatekUbytovaciSmlouvy(Dopis, UbytovaciSmlouva)
    End Function
    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class
Public Class vcolUbytovaniSmlouvyDodatky
    Inherits ViewBasedCollection(Of clsUbytovaniSmlouvaDodatek, Integer)

    Friend Sub New(ByVal Ubytovani As clsUbytovani)
        ' Keeps only rows of this stay that have no Zruseno value, with the newest Zmeneno first.
        ' The ID goes through clsSQLDatabase.NotNullFiltr before it joins the filter text.
        MyBase.New("IDUbytovani=" & clsSQLDatabase.NotNullFiltr(Ubytovani.ID) & " AND Zruseno IS NULL", "Zmeneno DESC")
    End Sub
    Friend Sub New(ByVal Smlouva As clsUbytovaniSmlouva)
        ' Same filter and order as the stay overload, but keyed on the contract ID in
        ' IDUbytovaniSmlouvy.
        MyBase.New("IDUbytovaniSmlouvy=" & clsSQLDatabase.NotNullFiltr(Smlouva.ID) & " AND Zruseno IS NULL", "Zmeneno DESC")
    End Sub
End Class
