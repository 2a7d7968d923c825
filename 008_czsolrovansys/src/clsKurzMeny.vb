' Represents one exchange-rate row of table KurzyMen: properties read and write columns through
' the base class indexer, and columns holding IDs are turned into currency or user objects by
' looking them up in the shared TableBasedCollection. GetLoadParams builds the table's load
' configuration and then passes it to UpravLoadParams, which replaces the initial-load query.
' TranslateColumnNameToProperty maps each foreign-key column to the property that exposes it.
Imports System.Collections.ObjectModel
Imports cz.solrovan.common

''' <summary>
''' Třída pro popis objektu Kurz objektů, odpovídá tabulce KurzyMen.
''' </summary>
''' <remarks>Objekt není možno vytvářet mimo kolekce <see cref="TableBasedCollection(Of T, TKey)">TableBasedCollection</see>. Pokud potřebujete tento objekt, použijte tu danou kolekci a metodu <see cref="TableBasedCollection(Of T, TKey).GetItem(TKey)">GetItem(ID)</see>.</remarks>
Public Class clsKurzMeny
  Inherits DataRowBasedObject

  '---------------------------------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Pokryti v enumeraci pro permanentni ulozeni.
  ''' </summary>
  ''' <remarks></remarks>
  Public Enum ZdrojeKurzu As Integer
    ''' <summary>
    ''' The numbers are set explicitly because the enum is meant for permanent storage, so
    ''' renumbering would change what already stored values refer to.
    ''' </summary>
    KB = 1
    UniCredit = 2
    CSOB = 3
    CeskaSporitelna = 4
    Raiffeisenbank = 5
  End Enum

  ''' <summary>
  ''' Returns the rate sources with their display names for selection, listed alphabetically by name
  ''' rather than in enum order.
  ''' </summary>
  Public Shared Function ZdrojeSynchronizaceKurzu() As ReadOnlyCollection(Of clsPopisEnumu(Of ZdrojeKurzu))
    ' The Static local keeps the built list between calls, so the list is built on the first call
    ' and later calls return the same read-only instance.
    Static zdroje As ReadOnlyCollection(Of clsPopisEnumu(Of ZdrojeKurzu))
    If zdroje Is Nothing Then
      Dim kol As New List(Of clsPopisEnumu(Of ZdrojeKurzu))
      kol.Add(New clsPopisEnumu(Of ZdrojeKurzu)(ZdrojeKurzu.CSOB, "ČSOB"))
      kol.Add(New clsPopisEnumu(Of ZdrojeKurzu)(ZdrojeKurzu.CeskaSporitelna, "Česká spořitelna"))
      kol.Add(New clsPopisEnumu(Of ZdrojeKurzu)(ZdrojeKurzu.KB, "Komerční banka"))
      kol.Add(New clsPopisEnumu(Of ZdrojeKurzu)(ZdrojeKurzu.Raiffeisenbank, "Raiffeisenbank"))
      kol.Add(New clsPopisEnumu(Of ZdrojeKurzu)(ZdrojeKurzu.UniCredit, "UniCredit Bank"))
      zdroje = kol.AsReadOnly
    End If
    Return zdroje
  End Function

  ''' <summary>
  ''' Ovlivneni parametru pro potrebu entity.
  ''' </summary>
  ''' <param name="LoadParams">Stringove pripravene potrebne pro praci s db.</param>
  Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
    ' Runs after the defaults in GetLoadParams, so these values win: the empty TOP 0 initial load
    ' becomes the 100 most recently changed rows that are not cancelled.
    LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
    LoadParams.LoadCommandForInitialLoad = "SELECT TOP 100 * FROM KurzyMen WHERE Zruseno IS NULL ORDER BY Zmeneno DESC"
  End Sub

  Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
    ' Gives the return value its default first, so only the fields set below differ from it.
    GetLoadParams = Nothing
    With GetLoadParams
      .LoadCommandForAllMembers = "SELECT * FROM KurzyMen WHERE 1=1"
      .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM KurzyMen"
      .PrimaryKeyNameForQuery = "ID"
      .SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
      .ConnectionName = "System"
      .TableName = "KurzyMen"
      .HasValue = True
      .HasColumnZmenil = True
      .HasColumnZmeneno = True
      ' The collection name is given by hand here instead of being derived, as the existing note
      ' admits.
      .CollectionName = "colKurzyMen" 'Ano, tohle je hack.
    End With
    ' The return variable is passed ByRef, so the override's changes land directly in the value
    ' this function returns.
    UpravLoadParams(LoadParams:=GetLoadParams)
  End Function

  ''' <summary>
  ''' Obsolete makes any direct call in the code raise a compiler warning, while the collection can
  ''' still create instances.
  ''' </summary>
  <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
  Public Sub New()
    MyBase.New()
  End Sub

  Public ReadOnly Property ID() As Integer
    Get
      Return CInt(Me("ID"))
    End Get
  End Property

  Public Property Mena() As clsMena
    Get
      If Me("IDMeny") Is Nothing Then
        Return Nothing
      Else
        ' The stored currency ID is converted to Short because the currency collection is keyed by
        ' Short.
        Return TableBasedCollection(Of clsMena, Short).GetItem(CShort(Me("IDMeny")))
      End If
    End Get
    Set(ByVal value As clsMena)
      If value Is Nothing Then
        ' Clearing the currency writes DBNull.Value so the column becomes a database NULL.
        Me("IDMeny") = DBNull.Value
      Else
        Me("IDMeny") = value.ID
      End If
    End Set
  End Property

  Public Property UzivatelZadal() As clsUzivatel
    Get
      If Me("IDUzivateleZadal") Is Nothing Then
        Return Nothing
      Else
        ' User IDs are Short keys of the user collection, as with the currency above.
        Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZadal")))
      End If
    End Get
    Set(ByVal value As clsUzivatel)
      If value Is Nothing Then
        Me("IDUzivateleZadal") = DBNull.Value
      Else
        Me("IDUzivateleZadal") = value.ID
      End If
    End Set
  End Property

  <PopisParametru(1430)> _
  Public Property UzivatelZrusil() As clsUzivatel
    Get
      If Me("IDUzivateleZrusil") Is Nothing Then
        Return Nothing
      Else
        Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZrusil")))
      End If
    End Get
    Set(ByVal value As clsUzivatel)
      If value Is Nothing Then
        Me("IDUzivateleZrusil") = DBNull.Value
      Else
        Me("IDUzivateleZrusil") = value.ID
      End If
    End Set
  End Property

  Public Property Jednotka() As Short
    Get
      Return CShort(Me("Jednotka"))
    End Get
    Set(ByVal value As Short)
      ' The column is written only when MenimHodnotuPropertky returns True for this name and new
      ' value; the other editable scalar properties use the same gate.
      If Me.MenimHodnotuPropertky("Jednotka", value) Then
        Me("Jednotka") = value
      End If
    End Set
  End Property

  Public Property NakupValuty() As Decimal
    Get
      Return CDec(Me("NakupValuty"))
    End Get
    Set(ByVal value As Decimal)
      If Me.MenimHodnotuPropertky("NakupValuty", value) Then
        Me("NakupValuty") = value
      End If
    End Set
  End Property

  Public Property PlatnostOd() As Date
    Get
      Return CDate(Me("PlatnostOd"))
    End Get
    Set(ByVal value As Date)
      If Me.MenimHodnotuPropertky("PlatnostOd", value) Then
        Me("PlatnostOd") = value
      End If
    End Set
  End Property

  Public Property ProdejValuty() As Decimal
    Get
      Return CDec(Me("ProdejValuty"))
    End Get
    Set(ByVal value As Decimal)
      If Me.MenimHodnotuPropertky("ProdejValuty", value) Then
        Me("ProdejValuty") = value
      End If
    End Set
  End Property

  Public Property Zadano() As Date
    Get
      Return CDate(Me("Zadano"))
    End Get
    Set(ByVal value As Date)
      If Me.MenimHodnotuPropertky("Zadano", value) Then
        Me("Zadano") = value
      End If
    End Set
  End Property

  ''' <summary>
  ''' No setter is provided; the load configuration declares the Zmeneno and Zmenil columns via
  ''' HasColumnZmeneno and HasColumnZmenil.
  ''' </summary>
  Public ReadOnly Property Zmeneno() As Date
    Get
      Return CDate(Me("Zmeneno"))
    End Get
  End Property

  <PopisParametru(102)> _
  Public ReadOnly Property Zmenil() As clsUzivatel
    Get
      Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
    End Get
  End Property

  Public Property Zruseno() As Date?
    Get
      ' Returned as nullable so a row that is not cancelled can have no date; a NULL Zruseno is
      ' also what the initial-load filter selects.
      Return CType(Me("Zruseno"), Date?)
    End Get
    Set(ByVal value As Date?)
      If Me.MenimHodnotuPropertky("Zruseno", value) Then
        Me("Zruseno") = value
      End If
    End Set
  End Property

  Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
    ' For example IDUzivateleZadal maps to UzivatelZadal, while a column such as NakupValuty falls
    ' to Case Else and keeps its own name, because those properties share the column's name.
    Select Case ColumnName
      Case "IDMeny"
        Return New String() {"Mena"}
      Case "IDUzivateleZadal"
        Return New String() {"UzivatelZadal"}
      Case "IDUzivateleZrusil"
        Return New String() {"UzivatelZrusil"}
      Case Else
        Return New String() {ColumnName}
    End Select
  End Function
End Class
