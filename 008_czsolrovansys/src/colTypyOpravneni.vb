''' <summary>
''' BO pro typy opravneni
''' </summary>
Public Class colTypyOpravneni

    ''' <summary>
    ''' Holds the kTypyOpravneni rows as read-only pairs once loaded; nothing resets it.
    ''' </summary>
    Private Shared mSeznam As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of TypyOpravneni))

    Private Sub New()

    End Sub

    Public Shared ReadOnly Property DejKolekci() As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of TypyOpravneni))
        Get
            If mSeznam Is Nothing Then
                Dim coll As New List(Of clsPopisEnumu(Of TypyOpravneni))
                ' The "System" database is queried; the result must have ID and Popis columns.
                Dim dt As DataTable = common.clsSQLDatabase.GetDatabase("System").SQL("SELECT ID,Popis FROM kTypyOpravneni ORDER BY Popis")
                For Each cur As DataRow In dt.Rows
                    ' An ID of "R" would be stored as 82, the code of its first character.
                    coll.Add(New clsPopisEnumu(Of TypyOpravneni)(CByte(Asc(cur.Item("ID"))), CStr(cur.Item("Popis"))))
                Next
                mSeznam = coll.AsReadOnly
            End If
            Return mSeznam
        End Get
    End Property

    Public Shared Function DejPopis(ByVal Hodnota As TypyOpravneni) As String
        ' Matches by ID against the enum value; a duplicate ID in the table makes this throw.
        Dim hledani As clsPopisEnumu(Of TypyOpravneni) = (From kTyp As clsPopisEnumu(Of TypyOpravneni) In DejKolekci
                                                        Where kTyp.ID = Hodnota).SingleOrDefault
        If hledani IsNot Nothing Then
            Return hledani.Popis
        Else
            Return ""
        End If
    End Function

End Class
