''' <summary>
''' Wraps one row of the LOCOdberyAPohledavky table as a typed object. GetLoadParams tells the base
''' class which connection, table, key column and queries to use, and each property reads or writes
''' one column through Me.Item. Foreign-key columns are exposed as related objects: reads look them
''' up by ID in their collection, and assigning Nothing writes DBNull. String setters shorten values
''' to the lengths held by one shared DelkyRetezcu instance before storing them.
''' TranslateColumnNameToProperty maps the foreign-key column names back to the properties that
''' expose them.
''' </summary>
Public Class clsLOCOdberAPohledavka
    Inherits cz.solrovan.common.DataRowBasedObject
#Region "Pomocna volani collection"
    Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
        Dim lp As cz.solrovan.common.DataRowBasedObject.LoadParams = Nothing
        ' Ends in WHERE 1=1, which matches every row and leaves the query open for further AND
        ' conditions to be appended.
        lp.LoadCommandForAllMembers = "SELECT * FROM LOCOdberyAPohledavky WHERE 1=1"
        ' TOP 0 returns the table's column layout with no rows, giving an empty result of the
        ' right shape.
        lp.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCOdberyAPohledavky"

        lp.PrimaryKeyNameForQuery = "ID"
        lp.SharedCollectionLoadType = cz.solrovan.common.DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates

        lp.ConnectionName = "Local"
        lp.TableName = "LOCOdberyAPohledavky"

        lp.HasValue = True
        lp.HasColumnZmenil = False
        lp.HasColumnZmeneno = False
        lp.CollectionName="colLOCOdberyAPohledavky"
        ' Called only after every field above is set, so it receives the complete settings before
        ' they are returned.
        Me.UpravLoadParams(lp)

        Return lp
    End Function
#End Region
#Region "Constructory"
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New()
    End Sub
#End Region
#Region "Konstanty"
    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property
    ''' <summary>
    ''' Shared, so every instance's MaximalniDelka returns this same object; the Friend constructor
    ''' keeps code outside the assembly from creating another one.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    ''' <summary>
    ''' Holds fixed maximum lengths that the string setters truncate to: 3 for TypSluzby, 5 for
    ''' Zkratka and 50 for Popis.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()

        End Sub
        Public ReadOnly Property TypSluzby As Integer
            Get
                Return 3
            End Get
        End Property
        Public ReadOnly Property Zkratka As Integer
            Get
                Return 5
            End Get
        End Property
        Public ReadOnly Property Popis As Integer
            Get
                Return 50
            End Get
        End Property
    End Class
#End Region
#Region "Vlastni properties"
    Public ReadOnly Property ID As Guid
        Get
            ' There is no setter, so this class offers no way to change the key.
            Return CType(Me.Item("ID"), Guid)
        End Get
    End Property
    Public Property LOCProdukt As clsLOCProdukt
        Get
            ' Returns Nothing when Item gives Nothing; otherwise the stored value is converted
            ' with CInt and resolved through colLOCProdukty.GetItem on every read, so the object
            ' is not cached here.
            If Me.Item("IDLOCProdukty") Is Nothing Then Return Nothing
            Return colLOCProdukty.GetItem(CInt(Me.Item("IDLOCProdukty")))
        End Get
        Set(value As clsLOCProdukt)
            If value Is Nothing Then
                ' Clearing the link writes DBNull.Value rather than Nothing, so the column holds a
                ' database NULL.
                Me.Item("IDLOCProdukty") = DBNull.Value
            Else
                Me.Item("IDLOCProdukty") = value.ID
            End If
        End Set
    End Property
    Public Property LOCKlient As clsLOCKlient
        Get
            If Me.Item("IDLOCKlienti") Is Nothing Then Return Nothing
            Return colLOCKlienti.GetItem(CInt(Me.Item("IDLOCKlienti")))
        End Get
        Set(value As clsLOCKlient)
            If value Is Nothing Then
                Me.Item("IDLOCKlienti") = DBNull.Value
            Else
                Me.Item("IDLOCKlienti") = value.ID
            End If
        End Set
    End Property
    Public Property LOCKarta As clsLOCKarta
        Get
            If Me.Item("IDLOCKarty") Is Nothing Then Return Nothing
            Return colLOCKarty.GetItem(CInt(Me.Item("IDLOCKarty")))
        End Get
        Set(value As clsLOCKarta)
            If value Is Nothing Then
                Me.Item("IDLOCKarty") = DBNull.Value
            Else
                Me.Item("IDLOCKarty") = value.ID
            End If
        End Set
    End Property
    Public Property LOCObjednavkaStravovani As clsLOCObjednavkaStravovani
        Get
            If Me.Item("IDLOCObjednavkyStravovani") Is Nothing Then Return Nothing
            Return colLOCObjednavkyStravovani.GetItem(CInt(Me.Item("IDLOCObjednavkyStravovani")))
        End Get
        Set(value As clsLOCObjednavkaStravovani)
            If value Is Nothing Then
                Me.Item("IDLOCObjednavkyStravovani") = DBNull.Value
            Else
                Me.Item("IDLOCObjednavkyStravovani") = value.ID
            End If
        End Set
    End Property
    Public Property PohledavkyID As Guid
        Get
            Return CType(Me.Item("PohledavkyID"), Guid)
        End Get
        Set(value As Guid)
            Me.Item("PohledavkyID") = value
        End Set
    End Property
    Public Property LOCPruchod As clsLOCPruchod
        Get
            If Me.Item("IDLOCPruchody") Is Nothing Then Return Nothing
            ' Unlike the Integer links above, this key is a Guid, so it is cast with CType instead
            ' of CInt before the lookup.
            Return colLOCPruchody.GetItem(CType(Me.Item("IDLOCPruchody"), Guid))
        End Get
        Set(value As clsLOCPruchod)
            If value Is Nothing Then
                Me.Item("IDLOCPruchody") = DBNull.Value
            Else
                Me.Item("IDLOCPruchody") = value.ID
            End If
        End Set
    End Property
    Public Property IDOmezeni As Int16?
        Get
            ' The nullable cast turns a Nothing from Item into an empty Int16? instead of failing.
            Return CType(Me.Item("IDOmezeni"), Int16?)
        End Get
        Set(value As Int16?)
            Me.Item("IDOmezeni") = value
        End Set
    End Property
    Public Property DatumOdberu As Date
        Get
            Return CType(Me.Item("DatumOdberu"), Date)
        End Get
        Set(value As Date)
            Me.Item("DatumOdberu") = value
        End Set
    End Property
    Public Property TypSluzby As String
        Get
            Return CType(Me.Item("TypSluzby"), String)
        End Get
        Set(value As String)
            If value IsNot Nothing Then
                ' The Nothing check keeps a null value null, because Left would turn Nothing into
                ' an empty string. Longer input is cut to 3 characters, so "ABCDE" is stored as
                ' "ABC"; shorter strings pass through unchanged.
                value = Left(value, MaximalniDelka.TypSluzby)
            End If
            Me.Item("TypSluzby") = value
        End Set
    End Property
    Public Property Zkratka As String
        Get
            Return CType(Me.Item("Zkratka"), String)
        End Get
        Set(value As String)
            If value IsNot Nothing Then
                ' Same rule with a limit of 5: "ABCDEFG" is stored as "ABCDE".
                value = Left(value, MaximalniDelka.Zkratka)
            End If
            Me.Item("Zkratka") = value
        End Set
    End Property
    Public Property Popis As String
        Get
            Return CType(Me.Item("Popis"), String)
        End Get
        Set(value As String)
            If value IsNot Nothing Then
                ' Same rule with a limit of 50, so a 60-character description loses its last 10
                ' characters.
                value = Left(value, MaximalniDelka.Popis)
            End If
            Me.Item("Popis") = value
        End Set
    End Property
    Public Property ZdrojeID As Int16?
        Get
            Return CType(Me.Item("ZdrojeID"), Int16?)
        End Get
        Set(value As Int16?)
            Me.Item("ZdrojeID") = value
        End Set
    End Property
    Public Property Mnozstvi As Decimal
        Get
            Return CType(Me.Item("Mnozstvi"), Decimal)
        End Get
        Set(value As Decimal)
            Me.Item("Mnozstvi") = value
        End Set
    End Property
    Public Property CastkaHotove As Decimal
        Get
            Return CType(Me.Item("CastkaHotove"), Decimal)
        End Get
        Set(value As Decimal)
            Me.Item("CastkaHotove") = value
        End Set
    End Property
    Public Property CastkaFaktura As Decimal
        Get
            Return CType(Me.Item("CastkaFaktura"), Decimal)
        End Get
        Set(value As Decimal)
            Me.Item("CastkaFaktura") = value
        End Set
    End Property
    Public Property DUZP As Date
        Get
            Return CType(Me.Item("DUZP"), Date)
        End Get
        Set(value As Date)
            Me.Item("DUZP") = value
        End Set
    End Property
    Public Property SazbaDPH As Byte?
        Get
            Return CType(Me.Item("SazbaDPH"), Byte?)
        End Get
        Set(value As Byte?)
            Me.Item("SazbaDPH") = value
        End Set
    End Property
    Public Property KartaRucne As Boolean?
        Get
            Return CType(Me.Item("KartaRucne"), Boolean?)
        End Get
        Set(value As Boolean?)
            Me.Item("KartaRucne") = value
        End Set
    End Property
    Public Property IDTypKontaUhrazeno As Int16
        Get
            Return CType(Me.Item("IDTypKontaUhrazeno"), Int16)
        End Get
        Set(value As Int16)
            Me.Item("IDTypKontaUhrazeno") = value
        End Set
    End Property
    Public Property UzivatelZadal As cz.solrovan.sys.clsUzivatel
        Get
            If Me.Item("IDUzivateleZadal") Is Nothing Then Return Nothing
            ' The user key is an Int16, not an Integer, and it is resolved through
            ' cz.solrovan.sys.colUzivatele rather than a collection in this project.
            Return cz.solrovan.sys.colUzivatele.GetItem(CType(Me.Item("IDUzivateleZadal"), Int16))
        End Get
        Set(value As cz.solrovan.sys.clsUzivatel)
            If value Is Nothing Then
                Me.Item("IDUzivateleZadal") = DBNull.Value
            Else
                Me.Item("IDUzivateleZadal") = value.ID
            End If
        End Set
    End Property
    Public Property JenomOdber As Boolean
        Get
            Return CType(Me.Item("JenomOdber"), Boolean)
        End Get
        Set(value As Boolean)
            Me.Item("JenomOdber") = value
        End Set
    End Property
    Public Property JePreneseno As Boolean
        Get
            Return CType(Me.Item("JePreneseno"), Boolean)
        End Get
        Set(value As Boolean)
            Me.Item("JePreneseno") = value
        End Set
    End Property
#End Region
#Region "IReadOnlyItem"
    ''' <summary>
    ''' Returns the property names affected by a change to the given column. Each foreign-key column
    ''' maps to the single object property built from it. Any other column maps to a property with
    ''' the same name, which matches every scalar property in this class. The result is an array, so
    ''' one column could name several properties, but each case here names exactly one.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDLOCProdukty"
                Return New String() {"LOCProdukt"}
            Case "IDLOCKlienti"
                Return New String() {"LOCKlient"}
            Case "IDLOCKarty"
                Return New String() {"LOCKarta"}
            Case "IDLOCObjednavkyStravovani"
                Return New String() {"LOCObjednavkaStravovani"}
            Case "IDLOCPruchody"
                Return New String() {"LOCPruchod"}
            Case "IDUzivateleZadal"
                Return New String() {"UzivatelZadal"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function
#End Region
End Class
