' Loads the TypyUbytovani codes and descriptions from table kTypyUbytovani the first time
' DejKolekci is read and keeps them shared; DejPopis finds one value's text there.
Imports System.Collections.ObjectModel

Public Class colTypyUbytovani
    Private Sub New()
    End Sub
    Private Shared mSeznam As ReadOnlyCollection(Of sys.clsPopisEnumu(Of TypyUbytovani))
    Public Shared ReadOnly Property DejKolekci() As ReadOnlyCollection(Of sys.clsPopisEnumu(Of TypyUbytovani))
        Get
            If mSeznam Is Nothing Then
                Dim txt As New List(Of sys.clsPopisEnumu(Of TypyUbytovani))
                ' Ordering by Popis means the cached list, and anything bound to it, appears
                ' alphabetically by description rather than by ID.
                Dim data As DataTable = common.clsSQLDatabase.GetDatabase("Hotel").SQL("SELECT ID,Popis FROM kTypyUbytovani ORDER BY Popis")
                For Each row As DataRow In data.Rows
                    txt.Add(New sys.clsPopisEnumu(Of TypyUbytovani)(Asc(row("ID")), row("Popis")))
                Next
                mSeznam = txt.AsReadOnly()
            End If
            Return mSeznam
        End Get
    End Property
    Public Shared Function DejPopis(Hodnota As TypyUbytovani) As String
        ' A value missing from the table gives "" instead of throwing, while two rows with the
        ' same ID make SingleOrDefault throw.
        Dim cp = DejKolekci.SingleOrDefault(Function(f) f.ID = Hodnota)
        If cp IsNot Nothing Then Return cp.Popis
        Return ""
    End Function
End Class
