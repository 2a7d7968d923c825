''' <summary>
''' BO pro stavy studia
''' </summary>
Public Class colStavyStudia

    Private Shared mSeznam As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of StavyStudia))

    ''' <summary>
    ''' The constructor is private, so callers go through DejKolekci and DejPopis.
    ''' </summary>
    Private Sub New()

    End Sub

    Public Shared ReadOnly Property DejKolekci() As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of StavyStudia))
        Get
            ' Only the first call queries the database; an empty table still leaves a non-Nothing
            ' empty list, so it is not queried again.
            If mSeznam Is Nothing Then
                Dim coll As New List(Of clsPopisEnumu(Of StavyStudia))
                ' Rows come sorted by Popis, so the list order is alphabetical by description
                ' rather than by ID.
                Dim dt As DataTable = common.clsSQLDatabase.GetDatabase("System").SQL("SELECT ID,Popis FROM kStavyStudia ORDER BY Popis")
                For Each cur As DataRow In dt.Rows
                    coll.Add(New clsPopisEnumu(Of StavyStudia)(CByte(Asc(cur.Item("ID"))), CStr(cur.Item("Popis"))))
                Next
                mSeznam = coll.AsReadOnly
            End If
            Return mSeznam
        End Get
    End Property

    Public Shared Function DejPopis(ByVal Hodnota As StavyStudia) As String
        Dim hledani As clsPopisEnumu(Of StavyStudia) = (From kTyp As clsPopisEnumu(Of StavyStudia) In DejKolekci
                                                        Where kTyp.ID = Hodnota).SingleOrDefault
        If hledani IsNot Nothing Then
            Return hledani.Popis
        Else
            ' Reached when Hodnota has no row in kStavyStudia.
            Return ""
        End If
    End Function

End Class
