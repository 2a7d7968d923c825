' Defines the closures recorded for each operation, as a row-backed object over the UzaverkyOdberu
' table, a table-wide collection, and a filtered, sorted view. GetLoadParams builds the table
' defaults, then calls UpravLoadParams last so its settings take precedence. Properties read and
' write columns of the underlying row; foreign-key columns are resolved through the shared
' operation and user collections. Creating and checking closures is delegated to StravovaniDB
' through the collection's shared methods; the view lists closures newest first.
Option Explicit On
Option Infer On

Imports cz.solrovan.common
Imports cz.solrovan

Partial Public Class clsUzaverkaOdberu
	Inherits DataRowBasedObject

#Region "'Load params'"

  ''' <summary>
  ''' Runs at the end of GetLoadParams, so its values replace the defaults set there: SmallStatic
  ''' becomes LargeLoadInAdvance, and the empty "TOP 0" initial load becomes a load of the whole
  ''' table.
  ''' </summary>
  Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
    LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance
    LoadParams.LoadCommandForInitialLoad = "SELECT * FROM UzaverkyOdberu"
  End Sub

#End Region

  Public Overrides ReadOnly Property ToStringP() As String
    Get
      Return Roos.GRS(2136)
    End Get
  End Property

	''' <summary>
	''' Fills in the table, connection, key and audit-column settings and hands the object to
	''' UpravLoadParams before returning it; changing the order would let these defaults override
	''' the adjustments.
	''' </summary>
	Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams

		Dim c As New DataRowBasedObject.LoadParams
		c.LoadCommandForAllMembers = "SELECT * FROM UzaverkyOdberu WHERE 1=1"
		c.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM UzaverkyOdberu"
		c.PrimaryKeyNameForQuery = "ID"
		c.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
		c.ConnectionName = "Stravovani"
		c.TableName = "UzaverkyOdberu"
		c.HasValue = True
		c.HasColumnZmenil = True
		c.HasColumnZmeneno = True
    c.CollectionName = "colUzaverkyOdberu"

		Me.UpravLoadParams(c)
		Return c

  End Function

#Region "Konstruktor"

  <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
Public Sub New()        'Tohle je tu proto, aby šla třída použít pro TableBasedCollection

  End Sub

#End Region

#Region "sloupce"

  Public ReadOnly Property ID() As Int32
		Get
			Return CType(Me("ID"), Int32)
		End Get
	End Property

  ''' <summary>
  ''' The getter converts the stored key to Int16 for the lookup in sys.colProvozy. Assigning
  ''' Nothing stores DBNull rather than removing the value, and the setter writes the column
  ''' directly without calling MenimHodnotuPropertky.
  ''' </summary>
  <PopisParametru(23)> Public Property Provoz() As sys.clsProvoz
    Get
      If Me("IDProvozy") Is Nothing Then Return Nothing   'pro double init
      Return sys.colProvozy.GetItem(CType(Me("IDProvozy"), Int16))
    End Get
    Set(ByVal value As sys.clsProvoz)
      If value Is Nothing Then Me("IDProvozy") = DBNull.Value Else Me("IDProvozy") = value.ID
    End Set
  End Property

  <PopisParametru(596)> Public Property UzivatelZadal() As sys.clsUzivatel
    Get
      If Me("IDUzivateleZadal") Is Nothing Then Return Nothing   'pro double init
      Return sys.colUzivatele.GetItem(CType(Me("IDUzivateleZadal"), Int16))
    End Get
    Set(ByVal value As sys.clsUzivatel)
      If value Is Nothing Then Me("IDUzivateleZadal") = DBNull.Value Else Me("IDUzivateleZadal") = value.ID
    End Set
  End Property

  Public Property Zadano() As Date
		Get
			Return CType(Me("Zadano"), Date)
		End Get
    Set(ByVal value As Date)
      ' When MenimHodnotuPropertky returns False, the row column is left untouched.
      If Not Me.MenimHodnotuPropertky("Zadano", value) Then Return
      Me("Zadano") = value
    End Set
  End Property

  Public ReadOnly Property Zmeneno() As Date
    Get
      Return CType(Me("Zmeneno"), Date)
    End Get
  End Property

  <PopisParametru(102)> Public ReadOnly Property Zmenil() As sys.clsUzivatel
    Get
      Return sys.colUzivatele.GetItem(CType(Me("Zmenil"), Int16))
    End Get
  End Property

''' <summary>
''' Maps foreign-key columns to the properties that expose them, so a change in IDProvozy is
''' reported as a change of Provoz; any other column maps to itself.
''' </summary>
Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
		Select Case ColumnName
			Case  "IDProvozy":	Return new String() {"Provoz"}						'přejmenovává na: IDProvozy => Provoz
			Case  "IDUzivateleZadal":	Return new String() {"UzivatelZadal"}						'přejmenovává na: IDUzivateleZadal => UzivatelZadal
			Case  Else: Return New String() {ColumnName}
		End Select
  End Function

#End Region

End Class




Public Class colUzaverkyOdberu
	Inherits TableBasedCollection(Of clsUzaverkaOdberu, Int32)

  ''' <summary>
  ''' Returns a view restricted to one operation; DejVsechnyUzaverkyOdberu returns the unfiltered
  ''' view with the same ordering.
  ''' </summary>
  Public Shared Function DejUzaverkyOdberu(ProvozID As Int32) As vcolUzaverkyOdberu
    Return New vcolUzaverkyOdberu(ProvozID)
  End Function

	Public Shared Function DejVsechnyUzaverkyOdberu() As vcolUzaverkyOdberu
		Return new vcolUzaverkyOdberu()
	End Function

    Public Shared Function MaProvozUzaverkyNeboLzeUzaverkuVytvorit(ByVal IDProvozy As Int32) As Boolean
        Return StravovaniDB.MaProvozUzaverkyNeboLzeUzaverkuVytvorit(IDProvozy)
    End Function

    Public Shared Function LzeVytvoritUzaverku(ByVal IDProvozy As Int32) As Boolean
        Return StravovaniDB.LzeVytvoritUzaverku(IDProvozy)
    End Function

    Public Shared Sub VytvorUzaverkuOdberu(ByVal IDProvozy As Integer)
        StravovaniDB.VytvorUzaverkuOdberu(IDProvozy)
    End Sub

	Public Sub New(ByVal DT As DataTable)
		MyBase.New(DT)
	End Sub
End Class

Public Class vcolUzaverkyOdberu
	Inherits ViewBasedCollection(Of clsUzaverkaOdberu, Int32)

  ''' <summary>
  ''' The filter is built by concatenation, so a ProvozID of 5 gives "IDProvozy =5"; both
  ''' constructors sort by Zadano descending, putting the newest closure first.
  ''' </summary>
  Public Sub New(ProvozID As Int32)
    MyBase.New("IDProvozy =" & ProvozID, "Zadano DESC")
  End Sub

  Public Sub New()
    MyBase.New("", "Zadano DESC")
  End Sub

End Class
