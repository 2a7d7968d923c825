' Builds the StavyZadosti description list from table kStavyZadosti once, stores it in a shared
' read-only collection, and lets DejPopis fetch the text for one value from it.
Imports System.Collections.ObjectModel

Public Class colStavyZadosti
    Private Sub New()
    End Sub
    Private Shared mSeznam As ReadOnlyCollection(Of sys.clsPopisEnumu(Of StavyZadosti))
    Public Shared ReadOnly Property DejKolekci() As ReadOnlyCollection(Of sys.clsPopisEnumu(Of StavyZadosti))
        Get
            ' mSeznam stays Nothing until the first call, so the database is queried once; an
            ' empty table yields an empty list that is cached too.
            If mSeznam Is Nothing Then
                Dim txt As New List(Of sys.clsPopisEnumu(Of StavyZadosti))
                Dim data As DataTable = common.clsSQLDatabase.GetDatabase("Hotel").SQL("SELECT ID,Popis FROM kStavyZadosti ORDER BY Popis")
                For Each row As DataRow In data.Rows
                    txt.Add(New sys.clsPopisEnumu(Of StavyZadosti)(Asc(row("ID")), row("Popis")))
                Next
                mSeznam = txt.AsReadOnly()
            End If
            Return mSeznam
        End Get
    End Property
    Public Shared Function DejPopis(Hodnota As StavyZadosti) As String
        ' Returns "" when no entry has this ID; duplicate IDs in the table make SingleOrDefault
        ' throw.
        Dim cp = DejKolekci.SingleOrDefault(Function(f) f.ID = Hodnota)
        If cp IsNot Nothing Then Return cp.Popis
        Return ""
    End Function
End Class
