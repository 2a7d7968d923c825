' Filtered, sorted view of clsTypZalozkyTS rows, which can be copied into a new DataTable or
' joined into an ID list.
Imports cz.solrovan.common

Public Class vcolTypyZalozekTS

    Inherits ViewBasedCollection(Of clsTypZalozkyTS, Int16)

    Friend Sub New()
        ' The filter 0=1 matches no row.
        MyBase.New("0=1", "Nazev")
    End Sub

    Public Sub New(RowFilter As String, Sort As String)
        MyBase.New(RowFilter, Sort)
    End Sub

    Public Function ToTable() As DataTable
        Return mView.ToTable
    End Function

    Public Function IDs() As String
        ' IDs 3, 7 and 12 give "3,7,12", and an empty view gives an empty string.
        Return String.Join(",", Me.Select(Function(tz) tz.ID.ToString))
    End Function

End Class
