' Gives descriptions for MuZeVoR enum values, loading them once from table kMuZeVoR into a shared
' list that DejPopis searches.
Imports System.Collections.ObjectModel

Public Class colMuZeVoR
    ''' <summary>
    ''' The private constructor means the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub
    Private Shared mSeznam As ReadOnlyCollection(Of sys.clsPopisEnumu(Of MuZeVoR))
    Public Shared ReadOnly Property DejKolekci() As ReadOnlyCollection(Of sys.clsPopisEnumu(Of MuZeVoR))
        Get
            If mSeznam Is Nothing Then
                Dim txt As New List(Of sys.clsPopisEnumu(Of MuZeVoR))
                Dim data As DataTable = common.clsSQLDatabase.GetDatabase("Hotel").SQL("SELECT ID,Popis FROM kMuZeVoR ORDER BY Popis")
                For Each row As DataRow In data.Rows
                    ' Asc returns the character code of the ID's first character, so an ID of "A"
                    ' becomes enum value 65; an empty ID throws.
                    txt.Add(New sys.clsPopisEnumu(Of MuZeVoR)(Asc(row("ID")), row("Popis")))
                Next
                mSeznam = txt.AsReadOnly()
            End If
            Return mSeznam
        End Get
    End Property
    Public Shared Function DejPopis(Hodnota As MuZeVoR) As String
        Dim cp = DejKolekci.SingleOrDefault(Function(f) f.ID = Hodnota)
        If cp IsNot Nothing Then Return cp.Popis
        Return ""
    End Function
End Class
