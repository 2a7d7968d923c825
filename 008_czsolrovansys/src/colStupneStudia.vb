''' <summary>
''' BO pro stupne studia
''' </summary>
Public Class colStupneStudia

    ''' <summary>
    ''' Shared cache filled once from kStupneStudia; all callers get the same read-only list.
    ''' </summary>
    Private Shared mSeznam As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of StupneStudia))

    Private Sub New()

    End Sub

    Public Shared ReadOnly Property DejKolekci() As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of StupneStudia))
        Get
            If mSeznam Is Nothing Then
                Dim coll As New List(Of clsPopisEnumu(Of StupneStudia))
                Dim dt As DataTable = common.clsSQLDatabase.GetDatabase("System").SQL("SELECT ID,Popis FROM kStupneStudia ORDER BY Popis")
                For Each cur As DataRow In dt.Rows
                    ' The ID is read as text and its first character's code becomes the byte, so
                    ' an empty ID fails in Asc and a code above 255 overflows CByte.
                    coll.Add(New clsPopisEnumu(Of StupneStudia)(CByte(Asc(cur.Item("ID"))), CStr(cur.Item("Popis"))))
                Next
                mSeznam = coll.AsReadOnly
            End If
            Return mSeznam
        End Get
    End Property

    Public Shared Function DejPopis(ByVal Hodnota As StupneStudia) As String
        ' Linear search over the cached list; more than one matching ID makes SingleOrDefault
        ' throw.
        Dim hledani As clsPopisEnumu(Of StupneStudia) = (From kTyp As clsPopisEnumu(Of StupneStudia) In DejKolekci
                                                        Where kTyp.ID = Hodnota).SingleOrDefault
        If hledani IsNot Nothing Then
            Return hledani.Popis
        Else
            Return ""
        End If
    End Function

End Class
