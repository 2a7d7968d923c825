''' <summary>
''' Holds clsStat records keyed by Short. DejStaty builds one shared instance over SharedDataTable
''' on first access and sorts that table's default view by Nazev. Lookup by abbreviation is passed
''' to SystemDB.
''' </summary>
Public Class colStaty
    Inherits cz.solrovan.common.TableBasedCollection(Of clsStat, Short)

    Private Shared mMycollection As colStaty = Nothing

    Public Shared ReadOnly Property DejStaty() As colStaty
        Get
            If mMycollection Is Nothing Then
                mMycollection = New colStaty(SharedDataTable)
                SharedDataTable.DefaultView.Sort = "Nazev"
            End If
            Return mMycollection
        End Get
    End Property

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub

    Public Shared Function DejStatDleZkratky(ByVal Zkratka As String) As clsStat
        Return SystemDB.DejStatDleZkratky(Zkratka)
    End Function
End Class
