' Wraps one row of the SkladoveCeny table: a Cena for one product and one Provoz, valid from
' Zacatek, with the user who entered it, the user who cancelled it and an optional Zruseno time.
' GetLoadParams fills default load settings and then lets UpravLoadParams overwrite the load type
' and initial query. The Produkt, Provoz, UzivatelZadal and UzivatelZrusil properties turn the
' stored ID columns into objects through colProdukty, colProvozy and colUzivatele. Their setters
' store only the linked ID, or DBNull.Value to clear it. TranslateColumnNameToProperty maps each
' of those ID columns back to its property name.
Imports cz.solrovan.sys
Imports cz.solrovan.common

Public Class clsSkladovaCena
  Inherits DataRowBasedObject

#Region "Inicializace loadparams"
  Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
    ' Switches to LargeLoadInAdvance and a WHERE 0=1 query, which returns no rows but still
    ' returns the columns of SkladoveCeny.
    LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance
    LoadParams.LoadCommandForInitialLoad = "SELECT * FROM SkladoveCeny WHERE 0=1"
  End Sub

  Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
    Dim LoadParams As New DataRowBasedObject.LoadParams
    With LoadParams
      .LoadCommandForAllMembers = "SELECT * FROM SkladoveCeny WHERE 1=1"
      .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM SkladoveCeny"
      .PrimaryKeyNameForQuery = "ID"
      .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
      .ConnectionName = "Stravovani"
      .TableName = "SkladoveCeny"
      .HasValue = True
      .HasColumnZmenil = True
      .HasColumnZmeneno = True
      .CollectionName = "colSkladoveCeny"
    End With
    ' Runs after the With block, so the two values set by UpravLoadParams replace the ones set
    ' above.
    UpravLoadParams(LoadParams)
    Return LoadParams
  End Function
#End Region

#Region "Konstruktory"
  <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
  Public Sub New()
    MyBase.New()
  End Sub
#End Region

  Public Property Cena() As Decimal
    Get
      Return CDec(Me("Cena"))
    End Get
    Set(value As Decimal)
      If MenimHodnotuPropertky("Cena", value) Then Me("Cena") = value
    End Set
  End Property

  Public ReadOnly Property ID() As Integer
    Get
      Return CInt(Me("ID"))
    End Get
  End Property

  <PopisParametru(2071)>
  Public Property Produkt() As clsProdukt
    Get
      If Me("IDProdukty") Is Nothing Then Return Nothing
      Return colProdukty.GetItem(Me("IDProdukty"))
    End Get
    Set(value As clsProdukt)
      If value Is Nothing Then Me("IDProdukty") = DBNull.Value Else Me("IDProdukty") = value.ID
    End Set
  End Property

  <PopisParametru(23)>
  Public Property Provoz() As clsProvoz
    Get
      If Me("IDProvozy") Is Nothing Then Return Nothing
      ' The stored key is converted with CShort before the lookup, so a value above 32767 raises
      ' an overflow here instead of reaching colProvozy.
      Return colProvozy.GetItem(CShort(Me("IDProvozy")))
    End Get
    Set(value As clsProvoz)
      If value Is Nothing Then Me("IDProvozy") = DBNull.Value Else Me("IDProvozy") = value.ID
    End Set
  End Property

  <PopisParametru(596)>
  Public Property UzivatelZadal() As clsUzivatel
    Get
      If Me("IDUzivateleZadal") Is Nothing Then Return Nothing
      Return colUzivatele.GetItem(Me("IDUzivateleZadal"))
    End Get
    Set(value As clsUzivatel)
      If value Is Nothing Then Me("IDUzivateleZadal") = DBNull.Value Else Me("IDUzivateleZadal") = value.ID
    End Set
  End Property

  <PopisParametru(1430)>
  Public Property UzivatelZrusil() As clsUzivatel
    Get
      If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing
      ' As in Provoz, the key is passed as Short, whereas UzivatelZadal passes the stored value
      ' unconverted.
      Return colUzivatele.GetItem(CShort(Me("IDUzivateleZrusil")))
    End Get
    Set(value As clsUzivatel)
      If value Is Nothing Then Me("IDUzivateleZrusil") = DBNull.Value Else Me("IDUzivateleZrusil") = value.ID
    End Set
  End Property

  ''' <summary>
  ''' Start of validity; DejSkladovouCenu picks the row with the latest Zacatek that is not after
  ''' the requested date.
  ''' </summary>
  Public Property Zacatek() As Date
    Get
      Return Me("Zacatek")
    End Get
    Set(value As Date)
      If MenimHodnotuPropertky("Zacatek", value) Then Me("Zacatek") = value
    End Set
  End Property

  Public Property Zadano() As Date
    Get
      Return Me("Zadano")
    End Get
    Set(value As Date)
      If MenimHodnotuPropertky("Zadano", value) Then Me("Zadano") = value
    End Set
  End Property

  Public ReadOnly Property Zmeneno() As Date
    Get
      Return Me("Zmeneno")
    End Get
  End Property

  <PopisParametru(102)>
  Public ReadOnly Property Zmenil() As clsUzivatel
    Get
      Return cz.solrovan.sys.colUzivatele.GetItem(Me("Zmenil"))
    End Get
  End Property

  ''' <summary>
  ''' Nullable, so an active price holds no value here; DejSkladovouCenu and vcolSkladoveCeny keep
  ''' only rows where Zruseno IS NULL.
  ''' </summary>
  Public Property Zruseno() As DateTime?
    Get
      Return Me("Zruseno")
    End Get
    Set(value As DateTime?)
      If MenimHodnotuPropertky("Zruseno", value) Then Me("Zruseno") = value
    End Set
  End Property


#Region "Prekladaci metody"
  ''' <summary>
  ''' Each foreign-key column is reported under its object property, e.g. IDUzivateleZrusil as
  ''' UzivatelZrusil; all other columns keep their own names.
  ''' </summary>
  Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
    Select Case ColumnName
      Case "IDProdukty"
        Return New String() {"Produkt"}
      Case "IDProvozy"
        Return New String() {"Provoz"}
      Case "IDUzivateleZadal"
        Return New String() {"UzivatelZadal"}
      Case "IDUzivateleZrusil"
        Return New String() {"UzivatelZrusil"}
      Case Else
        Return New String() {ColumnName}
    End Select
  End Function
#End Region
End Class
