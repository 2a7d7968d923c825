''' <summary>
''' BO pro typy dokladu
''' </summary>
Public Class colTypyDokladu

    Private Shared mSeznam As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of TypyDokladu))

    Private Sub New()

    End Sub

    Public Shared ReadOnly Property DejKolekci() As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of TypyDokladu))
        Get
            ' The table is read on first access only; the wrapped list is reused by every later
            ' call and by DejPopis.
            If mSeznam Is Nothing Then
                Dim coll As New List(Of clsPopisEnumu(Of TypyDokladu))
                Dim dt As DataTable = common.clsSQLDatabase.GetDatabase("System").SQL("SELECT ID,Popis FROM kTypyDokladu ORDER BY Popis")
                For Each cur As DataRow In dt.Rows
                    ' The ID value is converted straight to a byte with no character step, so a
                    ' numeric ID of 12 stays 12; values outside 0 to 255 overflow.
                    coll.Add(New clsPopisEnumu(Of TypyDokladu)(CByte(cur.Item("ID")), CStr(cur.Item("Popis"))))
                Next
                mSeznam = coll.AsReadOnly
            End If
            Return mSeznam
        End Get
    End Property

    ''' <summary>
    ''' Returns the Popis of the matching entry, or an empty string when Hodnota is not in the
    ''' table.
    ''' </summary>
    Public Shared Function DejPopis(ByVal Hodnota As TypyDokladu) As String
        Dim hledani As clsPopisEnumu(Of TypyDokladu) = (From kTyp As clsPopisEnumu(Of TypyDokladu) In DejKolekci
                                                        Where kTyp.ID = Hodnota).SingleOrDefault
        If hledani IsNot Nothing Then
            Return hledani.Popis
        Else
            Return ""
        End If
    End Function

End Class
