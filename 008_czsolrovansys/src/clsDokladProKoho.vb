' Maps rows of the DokladyProKoho table, read through the System connection, to read-only objects
' with an ID and a ProKoho text. GetLoadParams tells the DataRowBasedObject base class how to
' query and cache that table.
Imports cz.solrovan.common

Public Class clsDokladProKoho
    Inherits DataRowBasedObject

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim lp As New DataRowBasedObject.LoadParams

        lp.LoadCommandForAllMembers = "SELECT * FROM DokladyProKoho WHERE 1=1"
        ' TOP 0 returns the table's columns with no rows, so the initial load fetches only the
        ' schema.
        lp.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM DokladyProKoho"
        lp.PrimaryKeyNameForQuery = "ID"
        lp.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStaticNoUpdate
        lp.ConnectionName = "System"
        lp.TableName = "DokladyProKoho"
        lp.HasValue = True
        lp.HasColumnZmenil = False
        lp.HasColumnZmeneno = False
        lp.CollectionName = "colDokladyProKoho"
        ' UpravLoadParams runs after every field is set, so anything it changes in lp overrides
        ' the values above.
        UpravLoadParams(lp)

        Return lp
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()

    End Sub

#Region " Properties "
    Public ReadOnly Property ID() As Integer
        Get
            Return Me.Item("ID")
        End Get
    End Property

    Public ReadOnly Property ProKoho() As String
        Get
            Return Me.Item("ProKoho")
        End Get
    End Property
#End Region 'Properties
End Class
