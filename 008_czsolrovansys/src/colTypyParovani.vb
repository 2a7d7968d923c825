' Loads the pairing types from the kTypyParovani table once and keeps them as a shared read-only
' list of ID and description pairs. DejKolekci fills the cache on first access and DejPopis
' searches it to turn an enum value into its description. No instance can be created, and the
' cached list is never reloaded.
Imports cz.solrovan.common

''' <summary>
''' seznam typu parovani 
''' </summary>
Public Class colTypyParovani
    Private Shared mSeznam As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of TypyParovani))

    Private Sub New()

    End Sub

    Public Shared ReadOnly Property DejKolekci() As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of TypyParovani))
        Get
            If mSeznam Is Nothing Then
                Dim coll As New List(Of clsPopisEnumu(Of TypyParovani))
                Dim dt As DataTable = common.clsSQLDatabase.GetDatabase("System").SQL("SELECT ID,Popis FROM kTypyParovani ORDER BY Popis")
                For Each cur As DataRow In dt.Rows
                    ' Each ID's first character code becomes the byte key.
                    coll.Add(New clsPopisEnumu(Of TypyParovani)(CByte(Asc(cur.Item("ID"))), CStr(cur.Item("Popis"))))
                Next
                mSeznam = coll.AsReadOnly
            End If
            Return mSeznam
        End Get
    End Property

    Public Shared Function DejPopis(ByVal Hodnota As TypyParovani) As String
        Dim hledani As clsPopisEnumu(Of TypyParovani) = (From kTyp As clsPopisEnumu(Of TypyParovani) In DejKolekci
                                                        Where kTyp.ID = Hodnota).SingleOrDefault
        If hledani IsNot Nothing Then
            Return hledani.Popis
        Else
            Return ""
        End If
    End Function

End Class
