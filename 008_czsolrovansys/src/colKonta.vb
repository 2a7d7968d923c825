' Finds a client's account of a given type through the shared clsKonto cache and asks SystemDB for
' its ID when the cache does not hold exactly one match. vcolKonta is a view of one client's
' accounts, sorted by IDTypyKont.
Imports cz.solrovan.common

Public Class colKonta
    Inherits TableBasedCollection(Of clsKonto, Integer)

#Region "Shared member"

    Public Shared Function DejKonto(IDKlienti As Integer, IDTypyKont As Short) As clsKonto
        With TableBasedCollection(Of clsKonto, Integer).SharedDataTable

            Dim radek() As System.Data.DataRow = .Select("IDKlienti=" & clsSQLDatabase.NotNull(IDKlienti) & " AND IDTypyKont=" & clsSQLDatabase.NotNull(IDTypyKont))

            ' Zero cached matches and several cached matches both take the database path, and the
            ' row for the returned ID is reloaded before GetItem.
            If radek.Length = 1 Then
                'Konto bylo nalezeno
                Return TableBasedCollection(Of clsKonto, Integer).GetItem(CInt(radek(0)("ID")))
            Else
                'Konto neexiststuje - pokusím si ho načíst a pak ho vrátit
                Dim KontoID As Integer = SystemDB.DejIDKonta(IDKlienti, IDTypyKont)

                TableBasedCollection(Of clsKonto, Integer).UpdateSharedTable("ID=" & CStr(KontoID))

                Return TableBasedCollection(Of clsKonto, Integer).GetItem(KontoID)

            End If
        End With
    End Function

#End Region

#Region "Instance member"

    Public Sub New(DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub

#End Region

End Class

Public Class vcolKonta
    Inherits ViewBasedCollection(Of clsKonto, Integer)

#Region "Typy kolekcí"

    Public Enum TypKolekce
        VsechnyTypyKont = 0
        PouzeVestavene = 1
        PouzeUzivatelske = 2
    End Enum

#End Region

    Public Sub New(IDKlienti As Integer)

        Me.New(IDKlienti, TypKolekce.VsechnyTypyKont)

    End Sub

    ''' <summary>
    ''' Kolekce kont klienta
    ''' </summary>
    ''' <param name="IDKlienti">ID klienta, jehož konta se zobrazují</param>
    ''' <remarks></remarks>
    Public Sub New(IDKlienti As Integer, TypKolekce As TypKolekce)

        ' Type 10 is the dividing line. For client 42, PouzeVestavene gives IDKlienti=42 AND
        ' IDTypyKont<=10, PouzeUzivatelske gives IDTypyKont>10, and VsechnyTypyKont adds no type
        ' condition.
        MyBase.New("IDKlienti=" & CStr(IDKlienti) & IIf(TypKolekce = vcolKonta.TypKolekce.VsechnyTypyKont, "", " AND IDTypyKont" & IIf(TypKolekce = vcolKonta.TypKolekce.PouzeVestavene, "<=", ">") & "10"), "IDTypyKont")

    End Sub

End Class
