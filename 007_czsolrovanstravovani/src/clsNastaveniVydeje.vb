' Maps a row of NastaveniVydeje on the Stravovani connection to a named integer setting and
' supplies its Integer-keyed collection. Hodnota and Nazev read through the base class's default
' indexer, and their setters first ask MenimHodnotuPropertky whether to go on.
Imports cz.solrovan.common
Public Class clsNastaveniVydeje
    Inherits DataRowBasedObject

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim loadParams As New LoadParams
        With loadParams
            ' WHERE 1=1 matches every row; TOP 0 fetches the column layout with no rows.
            .LoadCommandForAllMembers = "SELECT * FROM NastaveniVydeje WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM NastaveniVydeje"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
            .ConnectionName = "Stravovani"
            .TableName = "NastaveniVydeje"
            .HasValue = True
            .HasColumnZmenil = False
            .HasColumnZmeneno = False
            .CollectionName = "colNastaveniVydeje"
        End With
        UpravLoadParams(loadParams)
        Return loadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public Property Hodnota As Integer
        Get
            Return CInt(Me("Hodnota"))
        End Get
        Set(value As Integer)
            ' A False answer from MenimHodnotuPropertky ends the setter before the column is
            ' written.
            If Not Me.MenimHodnotuPropertky("Hodnota", value) Then Exit Property
            Me("Hodnota") = value
        End Set
    End Property

    Public Property Nazev As String
        Get
            Return CStr(Me("Nazev"))
        End Get
        Set(value As String)
            If Not Me.MenimHodnotuPropertky("Nazev", value) Then Exit Property
            ' Names are cut to 50 characters to match DelkyRetezcu.Nazev, so a 60-character name
            ' keeps its first 50.
            If value IsNot Nothing Then value = Left(value, 50)
            Me("Nazev") = value
        End Set
    End Property


    ''' <summary>
    ''' Keep Nazev equal to the Left limit in the Nazev setter.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Nazev As Integer = 50
    End Class
    Private Shared ReadOnly mDelky As New DelkyRetezcu
End Class

Public Class colNastaveniVydeje
    Inherits TableBasedCollection(Of clsNastaveniVydeje, Integer)

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
