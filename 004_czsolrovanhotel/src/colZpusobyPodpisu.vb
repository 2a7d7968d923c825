' Provides the ZpusobyPodpisu values with descriptions from table kZpusobyPodpisu, queried once
' and held in a shared read-only list that DejPopis searches for one value.
Imports System.Collections.ObjectModel

Public Class colZpusobyPodpisu
    Private Sub New()
    End Sub
    Private Shared mSeznam As ReadOnlyCollection(Of sys.clsPopisEnumu(Of ZpusobyPodpisu))
    Public Shared ReadOnly Property DejKolekci() As ReadOnlyCollection(Of sys.clsPopisEnumu(Of ZpusobyPodpisu))
        Get
            ' Only the first read queries the database; every later call returns the same
            ' collection, so table edits made afterwards stay invisible.
            If mSeznam Is Nothing Then
                Dim txt As New List(Of sys.clsPopisEnumu(Of ZpusobyPodpisu))
                Dim data As DataTable = common.clsSQLDatabase.GetDatabase("Hotel").SQL("SELECT ID,Popis FROM kZpusobyPodpisu ORDER BY Popis")
                For Each row As DataRow In data.Rows
                    txt.Add(New sys.clsPopisEnumu(Of ZpusobyPodpisu)(Asc(row("ID")), row("Popis")))
                Next
                mSeznam = txt.AsReadOnly()
            End If
            Return mSeznam
        End Get
    End Property
    Public Shared Function DejPopis(Hodnota As ZpusobyPodpisu) As String
        ' Compares each cached ID with the enum value and returns "" when none is equal.
        Dim cp = DejKolekci.SingleOrDefault(Function(f) f.ID = Hodnota)
        If cp IsNot Nothing Then Return cp.Popis
        Return ""
    End Function
End Class
