' Reads the ObsazenostPoradniku codes and their descriptions from table kObsazenostPoradniku on
' first use and keeps them in a shared read-only list, which DejPopis searches to turn a single
' value into its text.
Imports System.Collections.ObjectModel

Public Class colObsazenostPoradniku
    Private Sub New()
    End Sub
    Private Shared mSeznam As ReadOnlyCollection(Of sys.clsPopisEnumu(Of ObsazenostPoradniku))
    Public Shared ReadOnly Property DejKolekci() As ReadOnlyCollection(Of sys.clsPopisEnumu(Of ObsazenostPoradniku))
        Get
            ' The list is filled only on first access and kept in Popis order; later changes to
            ' the table are not picked up, since nothing resets mSeznam.
            If mSeznam Is Nothing Then
                Dim txt As New List(Of sys.clsPopisEnumu(Of ObsazenostPoradniku))
                Dim data As DataTable = common.clsSQLDatabase.GetDatabase("Hotel").SQL("SELECT ID,Popis FROM kObsazenostPoradniku ORDER BY Popis")
                For Each row As DataRow In data.Rows
                    txt.Add(New sys.clsPopisEnumu(Of ObsazenostPoradniku)(Asc(row("ID")), row("Popis")))
                Next
                mSeznam = txt.AsReadOnly()
            End If
            Return mSeznam
        End Get
    End Property
    Public Shared Function DejPopis(Hodnota As ObsazenostPoradniku) As String
        ' SingleOrDefault gives Nothing when no entry matches, so the result is "", but it throws
        ' if two rows share an ID.
        Dim cp = DejKolekci.SingleOrDefault(Function(f) f.ID = Hodnota)
        If cp IsNot Nothing Then Return cp.Popis
        Return ""
    End Function
End Class
