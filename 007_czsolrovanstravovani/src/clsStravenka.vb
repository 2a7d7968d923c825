' Wraps one row of the Stravenky table: a Hodnota with a Nazev and a Zkratka, which can be
' cancelled through Zruseno and UzivatelZrusil. The nested DelkyRetezcu class holds the maximum
' string lengths through one shared instance. The Nazev and Zkratka setters cut their input to
' those lengths before storing it. GetLoadParams builds default settings, and UpravLoadParams then
' switches to SmallStatic with an unfiltered initial load. ValidaceNeprazdneVlastnosti and
' ToStringP supply the base class with the required properties and the display text.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsStravenka
  Inherits DataRowBasedObject

#Region "Delky retezcu"
  ''' <summary>
  ''' Delky slouzi pro vytvoreni pole v databazi (maximalni delka ulozeneho retezce).
  ''' </summary>
  Public Class DelkyRetezcu
    ''' <summary>
    ''' The Friend constructor keeps outside assemblies from creating instances, so callers reach
    ''' the lengths only through MaximalniDelka.
    ''' </summary>
    Friend Sub New()
    End Sub

    Public ReadOnly Property Zkratka() As Integer
      Get
        Return 5
      End Get
    End Property
    Public ReadOnly Property Nazev() As Integer
      Get
        Return 64
      End Get
    End Property
  End Class

  ''' <summary>
  ''' One shared instance serves every clsStravenka, because the lengths are constants.
  ''' </summary>
  Private Shared ReadOnly mDelky As New DelkyRetezcu

  Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
    Get
      Return mDelky
    End Get
  End Property
#End Region

#Region "Inicializace loadparams"
  Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
    ' Replaces the defaults from GetLoadParams, so the initial load reads the whole Stravenky
    ' table and uses SmallStatic instead of LargeOnDemandUpdateIfPossible.
    LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
    LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Stravenky"
  End Sub

  Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
    ' Lists the required properties by property name, so these strings have to be kept in step if
    ' the properties are renamed.
    Return New String() {"Nazev", "Zkratka", "Hodnota"}
  End Function
  Public Overrides ReadOnly Property ToStringP() As String
    Get
      ' An unsaved item shows a resource text from Roos.GRS instead of its Nazev.
      If IsNew() Then Return Roos.GRS(3293)
      Return Nazev
    End Get
  End Property

  Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
    Dim LoadParams As New DataRowBasedObject.LoadParams
    With LoadParams
      .LoadCommandForAllMembers = "SELECT * FROM Stravenky WHERE 1=1"
      .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Stravenky"
      .PrimaryKeyNameForQuery = "ID"
      .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
      .ConnectionName = "Stravovani"
      .TableName = "Stravenky"
      .HasValue = True
      .HasColumnZmenil = True
      .HasColumnZmeneno = True
      .CollectionName = "colStravenky"
    End With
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

  Public Property Hodnota() As Decimal
    Get
      Return CDec(Me("Hodnota"))
    End Get
    Set(value As Decimal)
      If MenimHodnotuPropertky("Hodnota", value) Then Me("Hodnota") = value
    End Set
  End Property

  Public ReadOnly Property ID() As Short
    Get
      Return CShort(Me("ID"))
    End Get
  End Property


  <PopisParametru(1430)>
  Public Property UzivatelZrusil() As clsUzivatel
    Get
      If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing
      Return colUzivatele.GetItem(CShort(Me("IDUzivateleZrusil")))
    End Get
    Set(value As clsUzivatel)
      If value Is Nothing Then Me("IDUzivateleZrusil") = DBNull.Value Else Me("IDUzivateleZrusil") = value.ID
    End Set
  End Property


  Public Property Nazev() As String
    Get
      Return CStr(Me("Nazev"))
    End Get
    Set(value As String)
      If MenimHodnotuPropertky("Nazev", value) Then
        ' Cutting happens after MenimHodnotuPropertky has seen the full value; a 70-character name
        ' keeps its first 64 characters, and Nothing is stored unchanged.
        If value IsNot Nothing Then value = Left(value, MaximalniDelka.Nazev)
        Me("Nazev") = value
      End If
    End Set
  End Property

  Public Property Zkratka() As String
    Get
      Return CStr(Me("Zkratka"))
    End Get
    Set(value As String)
      If MenimHodnotuPropertky("Zkratka", value) Then
        ' The limit here is 5 characters, so "ABCDEFG" is stored as "ABCDE".
        If value IsNot Nothing Then value = Left(value, MaximalniDelka.Zkratka)
        Me("Zkratka") = value
      End If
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
  ''' Only IDUzivateleZrusil is renamed, to UzivatelZrusil; every other column keeps its own name.
  ''' </summary>
  Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
    Select Case ColumnName
      Case "IDUzivateleZrusil"
        Return New String() {"UzivatelZrusil"}
      Case Else
        Return New String() {ColumnName}
    End Select
  End Function
#End Region
End Class
