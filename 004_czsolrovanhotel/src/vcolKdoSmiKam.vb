' View over clsKdoSmiKam rows whose row filter selects one person type and one room type. The
' filter can be rebuilt entirely, or just its person-type part can be swapped.
Imports cz.solrovan.common
Imports cz.solrovan.common.clsSQLDatabase

Public Class vcolKdoSmiKam
    Inherits ViewBasedCollection(Of clsKdoSmiKam, Short)

    Public Sub New(ByVal RowFilter As String, ByVal Sort As String)
        MyBase.New(RowFilter, Sort)
    End Sub

    Public Sub ZmenFiltr(ByVal TypOsoby As clsTypOsoby, ByVal TypPokoje As clsTypPokoje)
        Dim Old = mView.RowFilter
        ' A Nothing type becomes -1 in the filter, so the filter string is always well formed.
        Dim New$ = "IDTypyOsob=" & NotNullFiltr(If(TypOsoby Is Nothing, -1, TypOsoby.ID)) & _
                            " AND IDTypyPokoju=" & NotNullFiltr(If(TypPokoje Is Nothing, -1, TypPokoje.ID)) & _
                            " AND Zruseno IS NULL"
        ' The filter is assigned only when its text differs, which avoids resetting an unchanged
        ' view.
        If New$ <> Old Then
            mView.RowFilter = New$
        End If
    End Sub

    Public Sub ZmenTypOsoby(ByVal NovyTypOsoby As clsTypOsoby)
        Dim Old = mView.RowFilter
        ' Keeps everything from the first " AND " onward and replaces only the leading person-type
        ' clause. For example, "IDTypyOsob=3 AND IDTypyPokoju=5 AND Zruseno IS NULL" with type 7
        ' becomes "IDTypyOsob=7 AND IDTypyPokoju=5 AND Zruseno IS NULL". This requires a
        ' non-Nothing type and a current filter that contains " AND ".
        Dim New$ = ("IDTypyOsob=" & NotNullFiltr(NovyTypOsoby.ID) & Old.Substring(Old.IndexOf(" AND ")))
        If New$ <> Old Then
            mView.RowFilter = New$
        End If
    End Sub
End Class
