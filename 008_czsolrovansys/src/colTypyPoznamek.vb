''' <summary>
''' BO pro typy poznamek
''' </summary>
Public Class colTypyPoznamek

    Private Shared mSeznam As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of TypyPoznamek))

    ''' <summary>
    ''' No instances; everything is shared.
    ''' </summary>
    Private Sub New()

    End Sub

    Public Shared ReadOnly Property DejKolekci() As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of TypyPoznamek))
        Get
            ' The check-then-assign caches the first load; with an empty table the list is empty
            ' but set, so no retry happens.
            If mSeznam Is Nothing Then
                Dim coll As New List(Of clsPopisEnumu(Of TypyPoznamek))
                Dim dt As DataTable = common.clsSQLDatabase.GetDatabase("System").SQL("SELECT ID,Popis FROM kTypyPoznamek ORDER BY Popis")
                For Each cur As DataRow In dt.Rows
                    ' For example an ID "P" becomes 80 via Asc before CByte.
                    coll.Add(New clsPopisEnumu(Of TypyPoznamek)(CByte(Asc(cur.Item("ID"))), CStr(cur.Item("Popis"))))
                Next
                mSeznam = coll.AsReadOnly
            End If
            Return mSeznam
        End Get
    End Property

    Public Shared Function DejPopis(ByVal Hodnota As TypyPoznamek) As String
        ' Two rows with the same ID make SingleOrDefault throw; none makes it return Nothing,
        ' which becomes an empty string below.
        Dim hledani As clsPopisEnumu(Of TypyPoznamek) = (From kTyp As clsPopisEnumu(Of TypyPoznamek) In DejKolekci
                                                        Where kTyp.ID = Hodnota).SingleOrDefault
        If hledani IsNot Nothing Then
            Return hledani.Popis
        Else
            Return ""
        End If
    End Function

End Class
