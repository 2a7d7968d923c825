''' <summary>
''' Seznam typu paramentru vzhledem ke zpusobu zobrazeni v GUI
''' </summary>
Public Class colTypyParametru

    ''' <summary>
    ''' Nothing until first use of DejKolekci, then the shared cached list for the whole process.
    ''' </summary>
    Private Shared mSeznam As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of TypyParametru))


    Private Sub New()

    End Sub

    Public Shared ReadOnly Property DejKolekci() As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of TypyParametru))
        Get
            If mSeznam Is Nothing Then
                Dim coll As New List(Of clsPopisEnumu(Of TypyParametru))
                ' Ordering by Popis means list position does not follow ID values.
                Dim dt As DataTable = common.clsSQLDatabase.GetDatabase("System").SQL("SELECT ID,Popis FROM kTypyParametru ORDER BY Popis")
                For Each cur As DataRow In dt.Rows
                    ' A multi-character ID such as "AB" keeps only the code of "A", 65, so two IDs
                    ' with the same first character collide.
                    coll.Add(New clsPopisEnumu(Of TypyParametru)(CByte(Asc(cur.Item("ID"))), CStr(cur.Item("Popis"))))
                Next
                mSeznam = coll.AsReadOnly
            End If
            Return mSeznam
        End Get
    End Property

    Public Shared Function DejPopis(ByVal Hodnota As TypyParametru) As String
        Dim hledani As clsPopisEnumu(Of TypyParametru) = (From kTyp As clsPopisEnumu(Of TypyParametru) In DejKolekci
                                                        Where kTyp.ID = Hodnota).SingleOrDefault
        ' Nothing here means no entry had the requested ID.
        If hledani IsNot Nothing Then
            Return hledani.Popis
        Else
            Return ""
        End If
    End Function

End Class
