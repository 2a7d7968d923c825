''' <summary>
''' kolekce BO pro jednotlive typy pohybu
''' </summary>
Public Class colTypyPohybu

    ''' <summary>
    ''' Once set, this list is reused; changes in kTypyPohybu after the first load are not seen.
    ''' </summary>
    Private Shared mSeznam As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of TypyPohybu))

    Private Sub New()

    End Sub

    Public Shared ReadOnly Property DejKolekci() As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of TypyPohybu))
        Get
            If mSeznam Is Nothing Then
                Dim coll As New List(Of clsPopisEnumu(Of TypyPohybu))
                Dim dt As DataTable = common.clsSQLDatabase.GetDatabase("System").SQL("SELECT ID,Popis FROM kTypyPohybu ORDER BY Popis")
                For Each cur As DataRow In dt.Rows
                    ' Asc needs a non-empty ID, and the resulting character code must fit in a
                    ' byte for CByte to succeed.
                    coll.Add(New clsPopisEnumu(Of TypyPohybu)(CByte(Asc(cur.Item("ID"))), CStr(cur.Item("Popis"))))
                Next
                mSeznam = coll.AsReadOnly
            End If
            Return mSeznam
        End Get
    End Property

    Public Shared Function DejPopis(ByVal Hodnota As TypyPohybu) As String
        ' The query runs over DejKolekci, so the first DejPopis call can trigger the database
        ' load.
        Dim hledani As clsPopisEnumu(Of TypyPohybu) = (From kTyp As clsPopisEnumu(Of TypyPohybu) In DejKolekci
                                                        Where kTyp.ID = Hodnota).SingleOrDefault
        If hledani IsNot Nothing Then
            Return hledani.Popis
        Else
            ' Empty string, not Nothing, for unknown values.
            Return ""
        End If
    End Function

End Class
