' Lists reservation states from table kStavyRezervace as StavyRezervace values with descriptions,
' cached in a shared field on first access; DejPopis looks up one state's text in that cache.
Imports System.Collections.ObjectModel

Public Class colStavyRezervace
    Private Sub New()
    End Sub
    Private Shared mSeznam As ReadOnlyCollection(Of sys.clsPopisEnumu(Of StavyRezervace))
    Public Shared ReadOnly Property DejKolekci() As ReadOnlyCollection(Of sys.clsPopisEnumu(Of StavyRezervace))
        Get
            If mSeznam Is Nothing Then
                Dim txt As New List(Of sys.clsPopisEnumu(Of StavyRezervace))
                Dim data As DataTable = common.clsSQLDatabase.GetDatabase("Hotel").SQL("SELECT ID,Popis FROM kStavyRezervace ORDER BY Popis")
                For Each row As DataRow In data.Rows
                    ' Only the first character of ID counts: Asc turns it into its character code,
                    ' which becomes the enum value, so IDs "B" and "BX" both map to 66.
                    txt.Add(New sys.clsPopisEnumu(Of StavyRezervace)(Asc(row("ID")), row("Popis")))
                Next
                mSeznam = txt.AsReadOnly()
            End If
            Return mSeznam
        End Get
    End Property
    Public Shared Function DejPopis(Hodnota As StavyRezervace) As String
        Dim cp = DejKolekci.SingleOrDefault(Function(f) f.ID = Hodnota)
        ' An unknown value yields "" rather than an error.
        If cp IsNot Nothing Then Return cp.Popis
        Return ""
    End Function
End Class
