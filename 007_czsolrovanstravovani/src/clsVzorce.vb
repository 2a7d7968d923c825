' Exposes the formula records as one shared table-backed collection plus views over it, and looks
' formulas up by abbreviation and name or as the default menu formula. The three view getters
' split uncancelled formulas by the JeZobrazen flag: all of them (JeZobrazen descending, then
' Nazev), only 0, or only 1.
Imports cz.solrovan.common

Public Class colVzorce
    Inherits TableBasedCollection(Of clsVzorec, Integer)

    Private Shared ReadOnly mMyCollection As New colVzorce(SharedDataTable)

    Public Shared Function DejVzorce() As colVzorce
        Return mMyCollection
    End Function

    Public Shared Function DejVzorceZobrazen() As vcolVzorce
        ' The Static local keeps the view between calls, so the first call builds it and every
        ' later call returns that same instance.
        Static res As vcolVzorce
        If Not res Is Nothing Then Return res
        res = New vcolVzorce("Zruseno IS NULL", "JeZobrazen DESC, Nazev ASC")
        Return res
    End Function

    Public Shared Function DejVzorceProMenu() As vcolVzorce
        Static res As vcolVzorce
        If Not res Is Nothing Then Return res
        res = New vcolVzorce("Zruseno IS NULL AND JeZobrazen=0", "Nazev ASC")
        Return res
    End Function

    Public Shared Function DejVzorceProProdukty() As vcolVzorce
        Static res As vcolVzorce
        If Not res Is Nothing Then Return res
        res = New vcolVzorce("Zruseno IS NULL AND JeZobrazen=1", "Nazev ASC")
        Return res
    End Function


    Public Shared Function DejVzorecNazevAZkratka(ByVal Nazev As String, ByVal Zkratka As String) As clsVzorec
        Dim tab = SharedDataTable
        ' With several matching rows the first one returned by Select wins.
        Dim rws() As DataRow = tab.Select("Zkratka = " & clsSQLDatabase.NotNullFiltr(Zkratka) & " AND Nazev = " & clsSQLDatabase.NotNullFiltr(Nazev))
        If rws.Length = 0 Then
            ' No match yields a new unsaved item rather than Nothing.
            Return GetNewItem()
        Else
            Return colVzorce.GetItem(rws(0).Item("ID"))
        End If
    End Function

    Public Shared Function DejDefaultVzorecProMenu() As clsVzorec
        Dim vz As Integer? = StravovaniDB.DejDefaultVzorecMenu()
        If vz.HasValue Then
            Return GetItem(vz)
        Else
            ' When no default exists, one is created in the database and then fetched under key
            ' -1.
            StravovaniDB.VytvorDefaultVzorecMenu()
            Return GetItem(-1)
        End If
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class

Public Class vcolVzorce
    Inherits ViewBasedCollection(Of clsVzorec, Integer)

    Public Sub New(ByVal RowFilter As String, ByVal Sort As String)
        MyBase.New(RowFilter, Sort)
    End Sub

    Public Sub New()
        MyBase.New("", "Nazev ASC")
    End Sub

End Class
