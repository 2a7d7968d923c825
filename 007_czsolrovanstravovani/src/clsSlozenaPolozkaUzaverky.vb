''' <summary>
''' Maps a row of SlozenePolozkyUzaverky, which ties a clsPolozkaUzaverkyOdberu and a clsProdukt
''' together with an Integer Mnozstvi, and exposes the read-only Zmeneno and Zmenil columns. Both
''' references are kept as Integer IDs in the row and turned into objects on each read through the
''' shared GetItem of their collections. Setting either reference to Nothing stores DBNull.Value.
''' Mnozstvi is written only after MenimHodnotuPropertky returns True, and colSlozenePolozkyUzaverky
''' holds the items by Integer ID.
''' </summary>
Public Class clsSlozenaPolozkaUzaverky
    Inherits cz.solrovan.common.DataRowBasedObject
    Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
        Dim p As New LoadParams
        p.LoadCommandForAllMembers = "SELECT * FROM SlozenePolozkyUzaverky WHERE 1=1"
        p.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM SlozenePolozkyUzaverky"
        p.PrimaryKeyNameForQuery = "ID"
        p.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        p.ConnectionName = "Stravovani"
        p.TableName = "SlozenePolozkyUzaverky"
        p.HasValue = True
        ' Both flags are True, matching the read-only Zmeneno and Zmenil properties further down.
        p.HasColumnZmenil = True
        p.HasColumnZmeneno = True
        p.CollectionName = "colSlozenePolozkyUzaverky"
        UpravLoadParams(p)
        Return p
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> Public Sub New()
    End Sub

    Public ReadOnly Property ID() As Integer
        Get
            Return Me("ID")
        End Get
    End Property

    Public Property PolozkaUzaverkyOdberu() As clsPolozkaUzaverkyOdberu
        Get
            ' Nothing in IDPolozkyUzaverkyOdberu yields Nothing. Any other value is the Integer
            ' key passed to GetItem.
            If Me("IDPolozkyUzaverkyOdberu") Is Nothing Then Return Nothing
            Return cz.solrovan.common.TableBasedCollection(Of clsPolozkaUzaverkyOdberu, Integer).GetItem(Me("IDPolozkyUzaverkyOdberu"))
        End Get
        Set(value As clsPolozkaUzaverkyOdberu)
            ' Unlike Mnozstvi, this setter writes without calling MenimHodnotuPropertky: it stores
            ' DBNull.Value for Nothing, and value.ID otherwise.
            If value Is Nothing Then
                Me("IDPolozkyUzaverkyOdberu") = DBNull.Value
            Else
                Me("IDPolozkyUzaverkyOdberu") = value.ID
            End If
        End Set
    End Property

    <cz.solrovan.common.PopisParametru(2071)> Public Property Produkt() As clsProdukt
        Get
            If Me("IDProdukty") Is Nothing Then Return Nothing
            ' Resolves the product through the Integer-keyed product collection, the same lookup
            ' clsPrekladProduktu uses.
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

    Public Property Mnozstvi() As Integer
        Get
            Return Me("Mnozstvi")
        End Get
        Set(value As Integer)
            ' A False result from MenimHodnotuPropertky skips the write and leaves the old
            ' quantity in the row.
            If Not MenimHodnotuPropertky("Mnozstvi", value) Then Return
            Me("Mnozstvi") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property

    <cz.solrovan.common.PopisParametru(102)> Public ReadOnly Property Zmenil() As cz.solrovan.sys.clsUzivatel
        Get
            ' There is no Nothing check here: the Zmenil value goes straight to GetItem of the
            ' Short-keyed user collection.
            Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, Short).GetItem(Me("Zmenil"))
        End Get
    End Property

    ''' <summary>
    ''' Returns the property names tied to a column. IDPolozkyUzaverkyOdberu gives
    ''' {"PolozkaUzaverkyOdberu"}, IDProdukty gives {"Produkt"}, and "Mnozstvi" stays {"Mnozstvi"}.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDPolozkyUzaverkyOdberu" : Return New String() {"PolozkaUzaverkyOdberu"}
            Case "IDProdukty" : Return New String() {"Produkt"}
            Case Else : Return New String() {ColumnName}
        End Select
    End Function

End Class
Public Class colSlozenePolozkyUzaverky
    Inherits cz.solrovan.common.TableBasedCollection(Of clsSlozenaPolozkaUzaverky, Integer)
    ''' <summary>
    ''' Only forwards the DataTable to the base TableBasedCollection constructor.
    ''' </summary>
    Sub New(DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class
