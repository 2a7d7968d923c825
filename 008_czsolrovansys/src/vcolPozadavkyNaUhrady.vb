' Gives a filtered and sorted view of payment requests. The second constructor filters by client,
' can limit the view to open requests, and sorts by due date.
Imports cz.solrovan.common

Public Class vcolPozadavkyNaUhrady
    Inherits ViewBasedCollection(Of clsPozadavekNaUhradu, Integer)


    Public Sub New(ByVal RowFilter As String, ByVal Sort As String)
        MyBase.New(RowFilter, Sort)
    End Sub

    Public Sub New(ByVal IDKlienta As Integer, ByVal PouzeNezpracovane As Boolean)
        MyBase.New("IDKlienti=" & CStr(IDKlienta) & IIf(PouzeNezpracovane, " AND Zpracovano IS NULL AND Zruseno IS NULL", ""), "TerminSplatnosti")
    End Sub

End Class
