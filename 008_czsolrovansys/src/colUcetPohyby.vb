' Builds filtered collections of account movements: the shared functions turn a statement or an
' operator account into a Where condition, and the private constructor keeps that text-based
' construction inside this class.
Imports cz.solrovan.common

Public Class colUcetPohyby

    Inherits TableBasedCollection(Of clsUcetPohyb, Integer)

    Public Shared Function DejPohyby(ByVal Vypis As clsUcetVypis) As colUcetPohyby
        Return New colUcetPohyby("IDUcetVypisy=" & clsSQLDatabase.NotNull(Vypis.ID))
    End Function

    Public Shared Function DejNesparovanePohyby(ByVal UcetProvozovatele As clsUcetProvozovatele) As colUcetPohyby
        ' Returns Nothing for no account instead of an empty collection. Otherwise it selects
        ' movements of all statements of the account whose pairing type is N.
        If UcetProvozovatele Is Nothing Then Return Nothing
        Return New colUcetPohyby(" IDUcetVypisy IN (SELECT ID FROM UcetVypisy WHERE IDUctyProvozovatele=" & clsSQLDatabase.NotNull(UcetProvozovatele.ID) & ") AND IDkTypyParovani=" & clsSQLDatabase.NotNull("N"c))
    End Function

    Private Sub New(ByVal Where As String)
        MyBase.New(Where)
    End Sub

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
