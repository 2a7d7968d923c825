''' <summary>
''' Maps a row of PrekladProduktu, which links a product (IDProdukty) and a supported language
''' (IDPodporovaneJazyky) to a Nazev of at most 100 characters. The foreign-key properties store
''' only IDs. On each read they resolve objects through the shared GetItem of the Integer-keyed
''' product collection and the Byte-keyed language collection. TranslateColumnNameToProperty tells
''' the base class which property each key column feeds, and colPrekladProduktu holds the items by
''' Integer ID.
''' </summary>
Public Class clsPrekladProduktu
    Inherits cz.solrovan.common.DataRowBasedObject
    ''' <summary>
    ''' One shared DelkyRetezcu whose only length, Nazev = 100, is the same limit the Nazev setter
    ''' applies.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
        Dim p As New LoadParams
        p.LoadCommandForAllMembers = "SELECT * FROM PrekladProduktu WHERE 1=1"
        p.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM PrekladProduktu"
        p.PrimaryKeyNameForQuery = "ID"
        p.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        p.ConnectionName = "Stravovani"
        p.TableName = "PrekladProduktu"
        p.HasValue = True
        p.HasColumnZmenil = False
        p.HasColumnZmeneno = False
        p.CollectionName = "colPrekladProduktu"
        UpravLoadParams(p)
        Return p
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> Public Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Nazev As Integer
            Get
                Return 100
            End Get
        End Property
    End Class

    Public ReadOnly Property ID() As Integer
        Get
            Return Me("ID")
        End Get
    End Property

    <cz.solrovan.common.PopisParametru(4981)> Public Property PodporovanyJazyk() As clsPodporovanyJazyk
        Get
            ' A Nothing column gives Nothing. Otherwise the value is looked up in the shared
            ' collection of clsPodporovanyJazyk, whose key type is Byte.
            If Me("IDPodporovaneJazyky") Is Nothing Then Return Nothing
            Return cz.solrovan.common.TableBasedCollection(Of clsPodporovanyJazyk, Byte).GetItem(Me("IDPodporovaneJazyky"))
        End Get
        Set(value As clsPodporovanyJazyk)
            If value Is Nothing Then
                Me("IDPodporovaneJazyky") = DBNull.Value
            Else
                ' Stores value.ID, a Byte, into IDPodporovaneJazyky. A null language stores
                ' DBNull.Value instead.
                Me("IDPodporovaneJazyky") = value.ID
            End If
        End Set
    End Property

    <cz.solrovan.common.PopisParametru(4324)> Public Property Produkt() As clsProdukt
        Get
            If Me("IDProdukty") Is Nothing Then Return Nothing
            ' Same pattern for the product: the Integer key is resolved on every read, not cached
            ' here.
            Return cz.solrovan.common.TableBasedCollection(Of clsProdukt, Integer).GetItem(Me("IDProdukty"))
        End Get
        Set(value As clsProdukt)
            If value Is Nothing Then
                Me("IDProdukty") = DBNull.Value
            Else
                Me("IDProdukty") = value.ID
            End If
        End Set
    End Property

    Public Property Nazev() As String
        Get
            Return Me("Nazev")
        End Get
        Set(value As String)
            If Not MenimHodnotuPropertky("Nazev", value) Then Return
            ' Text longer than 100 characters is cut to its first 100; Nothing is written as is.
            If value IsNot Nothing Then value = Left(value, 100)
            Me("Nazev") = value
        End Set
    End Property

    ''' <summary>
    ''' IDPodporovaneJazyky maps to {"PodporovanyJazyk"} and IDProdukty to {"Produkt"}. Any other
    ''' column, such as "Nazev", returns its own name, {"Nazev"}.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDPodporovaneJazyky" : Return New String() {"PodporovanyJazyk"}
            Case "IDProdukty" : Return New String() {"Produkt"}
            Case Else : Return New String() {ColumnName}
        End Select
    End Function

End Class
Public Class colPrekladProduktu
    Inherits cz.solrovan.common.TableBasedCollection(Of clsPrekladProduktu, Integer)
    Sub New(DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class
