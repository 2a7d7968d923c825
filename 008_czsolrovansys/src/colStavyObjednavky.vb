''' <summary>
''' BO pro stavy objednavky
''' </summary>
Public Class colStavyObjednavky

    ''' <summary>
    ''' Stays Nothing until DejKolekci is first read, then keeps that list for the rest of the
    ''' process.
    ''' </summary>
    Private Shared mSeznam As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of StavyObjednavky))

    Private Sub New()

    End Sub

    Public Shared ReadOnly Property DejKolekci() As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of StavyObjednavky))
        Get
            If mSeznam Is Nothing Then
                Dim coll As New List(Of clsPopisEnumu(Of StavyObjednavky))
                Dim dt As DataTable = common.clsSQLDatabase.GetDatabase("System").SQL("SELECT ID,Popis FROM kStavyObjednavky ORDER BY Popis")
                For Each cur As DataRow In dt.Rows
                    ' Asc turns the first character of the ID text into its code, e.g. "A" becomes
                    ' 65, which CByte stores as the byte ID.
                    coll.Add(New clsPopisEnumu(Of StavyObjednavky)(CByte(Asc(cur.Item("ID"))), CStr(cur.Item("Popis"))))
                Next
                mSeznam = coll.AsReadOnly
            End If
            Return mSeznam
        End Get
    End Property

    Public Shared Function DejPopis(ByVal Hodnota As StavyObjednavky) As String
        ' SingleOrDefault yields Nothing when no entry matches and throws when two entries share
        ' an ID.
        Dim hledani As clsPopisEnumu(Of StavyObjednavky) = (From kTyp As clsPopisEnumu(Of StavyObjednavky) In DejKolekci
                                                        Where kTyp.ID = Hodnota).SingleOrDefault
        If hledani IsNot Nothing Then
            Return hledani.Popis
        Else
            ' Unmatched values give an empty string.
            Return ""
        End If
    End Function

End Class
