' Represents one row of the BookingSluzby table, read and written through the base class's Item.
' GetLoadParams fills in the table description, and UpravLoadParams then overrides the initial
' load so that all rows are read at once into a SmallStatic shared collection. Related rows are
' exposed as objects looked up in their own collections.
Imports cz.solrovan.common


Public Class clsBookingSluzba
  Inherits DataRowBasedObject

  ''' <summary>
  ''' Called at the end of GetLoadParams. Replacing SELECT TOP 0 with SELECT * makes the initial
  ''' load fetch every row instead of only the table shape.
  ''' </summary>
  Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
    LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
    ' Důležité: katalogová tabulka nesmí mít záporné hodnoty primárního klíče
    LoadParams.LoadCommandForInitialLoad = "SELECT * FROM BookingSluzby"
    LoadParams.LoadCommandForAllMembers = "SELECT * FROM BookingSluzby WHERE 1=1 "
  End Sub

  ''' <summary>
  ''' The display text is the Nazev column.
  ''' </summary>
  Public Overrides ReadOnly Property ToStringP As String

    Get
      Return Me.Nazev
    End Get

  End Property


  Private Shared ReadOnly mDelky As New DelkyRetezcu

  Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams

    Dim LoadParams As DataRowBasedObject.LoadParams = Nothing
    LoadParams.LoadCommandForAllMembers = "SELECT * FROM BookingSluzby WHERE 1=1"
    LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM BookingSluzby"
    LoadParams.PrimaryKeyNameForQuery = "ID"
    LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
    LoadParams.ConnectionName = "Hotel"
    LoadParams.TableName = "BookingSluzby"
    LoadParams.HasValue = True
    ' True here because the table has Zmenil and Zmeneno columns, which the properties of the same
    ' names read.
    LoadParams.HasColumnZmenil = True
    LoadParams.HasColumnZmeneno = True
    LoadParams.CollectionName = "colBookingSluzby"

    UpravLoadParams(LoadParams)

    Return LoadParams
  End Function

  <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
  Public Sub New()
  End Sub

  Public ReadOnly Property MaximalniDelka As DelkyRetezcu
    Get
      Return mDelky
    End Get
  End Property

  Public ReadOnly Property ID As Short
    Get
      ' Short, matching the collection's key type.
      Return CShort(MyBase.Item("ID"))
    End Get
  End Property

  Public Property IDBookingTyp As Short
    Get
      Return CShort(MyBase.Item("IDBookingTyp"))
    End Get
    Set(value As Short)
      If MenimHodnotuPropertky("IDBookingTyp", value) = False Then Exit Property
      MyBase.Item("IDBookingTyp") = value
    End Set
  End Property

  Public Property TypUbytovaciSluzby As clsTypUbytovaciSluzby
    Get
      ' Looked up in colTypyUbytovacichSluzeb with a Short key; setting Nothing writes
      ' DBNull.Value to the column.
      If MyBase.Item("IDTypyUbytovacichSluzeb") Is Nothing Then Return Nothing
      Return colTypyUbytovacichSluzeb.GetItem(CType(MyBase.Item("IDTypyUbytovacichSluzeb"), Short))
    End Get
    Set(value As clsTypUbytovaciSluzby)
      If value Is Nothing Then
        MyBase.Item("IDTypyUbytovacichSluzeb") = DBNull.Value
      Else
        MyBase.Item("IDTypyUbytovacichSluzeb") = value.ID
      End If
    End Set
  End Property
  Public Property Nazev As String
    Get
      Return CType(MyBase.Item("Nazev"), String)
    End Get
    Set(value As String)
      If MenimHodnotuPropertky("Nazev", value) = False Then Exit Property
      ' A name longer than 50 characters keeps only its first 50, the value MaximalniDelka.Nazev
      ' reports.
      If value IsNot Nothing Then value = Left(value, 50)
      MyBase.Item("Nazev") = value
    End Set
  End Property

  Public ReadOnly Property Zmeneno As Date
    Get
      Return CDate(MyBase.Item("Zmeneno"))
    End Get
  End Property

  <PopisParametru(102)> Public ReadOnly Property Zmenil As cz.solrovan.sys.clsUzivatel
    Get
      ' Resolves the Zmenil column, read as a Short ID, to a user through colUzivatele.
      Return cz.solrovan.sys.colUzivatele.GetItem(CType(MyBase.Item("Zmenil"), Short))
    End Get
  End Property

  ''' <summary>
  ''' Reports the IDTypyUbytovacichSluzeb column under the TypUbytovaciSluzby property name, so the
  ''' change names the object property.
  ''' </summary>
  Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()

    Select Case ColumnName
      Case "IDTypyUbytovacichSluzeb"
        Return New String() {"TypUbytovaciSluzby"}
      Case Else
        Return New String() {ColumnName}
    End Select

  End Function

  Public Class DelkyRetezcu

    Public ReadOnly Property Nazev As Integer
      Get
        Return 50
      End Get
    End Property

    Friend Sub New()
    End Sub

  End Class


End Class
