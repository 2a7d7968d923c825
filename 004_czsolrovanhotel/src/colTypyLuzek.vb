' Caches the bed types from table kTypyLuzek as TypyLuzek values with descriptions on first
' access, and DejPopis reads one description back from that cache.
Imports System.Collections.ObjectModel

Public Class colTypyLuzek
    ''' <summary>
    ''' Private, so no instances exist; all access goes through the shared members.
    ''' </summary>
    Private Sub New()
    End Sub
    Private Shared mSeznam As ReadOnlyCollection(Of sys.clsPopisEnumu(Of TypyLuzek))
    Public Shared ReadOnly Property DejKolekci() As ReadOnlyCollection(Of sys.clsPopisEnumu(Of TypyLuzek))
        Get
            If mSeznam Is Nothing Then
                Dim txt As New List(Of sys.clsPopisEnumu(Of TypyLuzek))
                Dim data As DataTable = common.clsSQLDatabase.GetDatabase("Hotel").SQL("SELECT ID,Popis FROM kTypyLuzek ORDER BY Popis")
                For Each row As DataRow In data.Rows
                    ' Asc takes the code of the first character of ID, for example "C" gives 67,
                    ' and an empty ID makes Asc throw before the list is cached.
                    txt.Add(New sys.clsPopisEnumu(Of TypyLuzek)(Asc(row("ID")), row("Popis")))
                Next
                mSeznam = txt.AsReadOnly()
            End If
            Return mSeznam
        End Get
    End Property
    Public Shared Function DejPopis(Hodnota As TypyLuzek) As String
        Dim cp = DejKolekci.SingleOrDefault(Function(f) f.ID = Hodnota)
        If cp IsNot Nothing Then Return cp.Popis
        Return ""
    End Function
End Class
