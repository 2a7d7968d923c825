' Maps one row of the Pruchody table to a typed object on the DataRowBasedObject base.
' GetLoadParams sets the connection, table, ID key and colPruchody collection, then passes them to
' UpravLoadParams, whose values win because it runs last. Klient turns the IDKlienti key into a
' clsKlient through colKlienti, and TranslateColumnNameToProperty maps that column back to the
' property name.
Imports cz.solrovan.sys
Imports cz.solrovan.common

Public Class clsPruchod
  Inherits DataRowBasedObject

#Region "Inicializace loadparams"
  Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
    LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
    ' Replaces the TOP 0 query set in GetLoadParams, so the first load reads only rows whose
    ' DatumPruchodu lies within 31 days before now, time of day included.
    LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Pruchody" &
                                           " WHERE DatumPruchodu > DATEADD(d, -31, GETDATE())"
  End Sub

  Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
    Dim LoadParams As New DataRowBasedObject.LoadParams
    With LoadParams
      .LoadCommandForAllMembers = "SELECT * FROM Pruchody WHERE 1=1"
      .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Pruchody"
      .PrimaryKeyNameForQuery = "ID"
      .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
      .ConnectionName = "Stravovani"
      .TableName = "Pruchody"
      .HasValue = True
      .HasColumnZmenil = True
      .HasColumnZmeneno = True
      .CollectionName = "colPruchody"
    End With
    ' Must stay after the With block, because UpravLoadParams overwrites SharedCollectionLoadType
    ' and LoadCommandForInitialLoad set above.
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

  Public Property DatumPruchodu() As Date
    Get
      Return Me("DatumPruchodu")
    End Get
    Set(value As Date)
      If MenimHodnotuPropertky("DatumPruchodu", value) Then Me("DatumPruchodu") = value
    End Set
  End Property

  Public ReadOnly Property ID() As Guid
    Get
      Return Me("ID")
    End Get
  End Property

  <PopisParametru(147)>
  Public Property Klient() As clsKlient
    Get
      If Me("IDKlienti") Is Nothing Then Return Nothing
      Return colKlienti.GetItem(Me("IDKlienti"))
    End Get
    Set(value As clsKlient)
      If value Is Nothing Then Me("IDKlienti") = DBNull.Value Else Me("IDKlienti") = value.ID
    End Set
  End Property


  Public ReadOnly Property Zmeneno As Date
    Get
      Return Me("Zmeneno")
    End Get
  End Property

  <PopisParametru(102)>
  Public ReadOnly Property Zmenil As clsUzivatel
    Get
      Return cz.solrovan.sys.colUzivatele.GetItem(Me("Zmenil"))
    End Get
  End Property

#Region "Prekladaci metody"
  ''' <summary>
  ''' IDKlienti is reported as the Klient property; every other column keeps its own name, e.g.
  ''' DatumPruchodu stays DatumPruchodu.
  ''' </summary>
  Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
    Select Case ColumnName
      Case "IDKlienti"
        Return New String() {"Klient"}
      Case Else
        Return New String() {ColumnName}
    End Select
  End Function
#End Region
End Class
