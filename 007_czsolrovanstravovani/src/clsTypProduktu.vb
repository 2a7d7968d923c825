' Maps rows of the TypyProduktu table to clsTypProduktu objects and offers one name-sorted
' collection over the shared table, plus a cached view of rows without a Zruseno date. Properties
' read and write their columns through the row indexer, and setters cut text to the DelkyRetezcu
' limits. GetLoadParams configures loading and lets UpravLoadParams override it last.
Imports cz.solrovan.common
Imports cz.solrovan.sys
 
Public Class clsTypProduktu
   Inherits cz.solrovan.common.DataRowBasedObject

   ''' <summary>
   ''' Applied last by GetLoadParams, so the load type ends as SmallStatic and the initial load
   ''' reads all rows rather than TOP 0.
   ''' </summary>
   Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
       LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
       LoadParams.LoadCommandForInitialLoad = "SELECT * FROM TypyProduktu "
   End Sub

   Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
       Return New String() {"Nazev", "Zkratka"}
   End Function
   Public Overrides ReadOnly Property ToStringP As String
       Get
           If Me.IsNew Then
               ' An unsaved record shows the text Roos.GRS gives for its fixed number, since it
               ' has no name yet.
               Return Roos.GRS(4207)
           Else
               Return Me.Nazev
           End If
       End Get
   End Property

   ''' <summary>
   ''' Shared by every instance because the lengths never change.
   ''' </summary>
   Private Shared ReadOnly mDelky As New DelkyRetezcu

   ''' <summary>
   ''' Fills the return variable directly and then lets UpravLoadParams change it before it is
   ''' returned.
   ''' </summary>
   Protected Overrides Function GetLoadParams() As LoadParams
       GetLoadParams.LoadCommandForAllMembers = "SELECT * FROM TypyProduktu WHERE 1=1"
       GetLoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM TypyProduktu"
       GetLoadParams.PrimaryKeyNameForQuery = "ID"
       GetLoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance 'bez tohoto nelze provádět Deploy
       GetLoadParams.ConnectionName = "Stravovani"
       GetLoadParams.TableName = "TypyProduktu"
       GetLoadParams.HasValue = True
       GetLoadParams.HasColumnZmenil = True
       GetLoadParams.HasColumnZmeneno = True
       GetLoadParams.CollectionName = "colTypyProduktu"
       UpravLoadParams(GetLoadParams)
   End Function
   
   <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
   Public Sub New()
   End Sub

   Public Class DelkyRetezcu
       Friend Sub New()
       End Sub
       Public ReadOnly Property Zkratka As Integer
           Get
               Return 6
           End Get
       End Property
       Public ReadOnly Property Nazev As Integer
           Get
               Return 64
           End Get
       End Property

   End Class

   Public ReadOnly Property MaximalniDelka As DelkyRetezcu
       Get
           Return mDelky
       End Get
   End Property

   Public ReadOnly Property ID As Short
       Get
           Return Me("ID")
       End Get
   End Property

   ''' <summary>
   ''' Nothing in the column reads as Nothing; assigning Nothing writes DBNull, and assigning a user
   ''' writes that user's ID.
   ''' </summary>
   <PopisParametru(1430)> _
   Public Property UzivatelZrusil As clsUzivatel
       Get
           If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing
           Return cz.solrovan.common.TableBasedCollection(Of clsUzivatel, Short).GetItem(Me("IDUzivateleZrusil"))
       End Get
       Set(ByVal value As clsUzivatel)
           If value Is Nothing Then
               Me("IDUzivateleZrusil") = DBNull.Value
           Else
               Me("IDUzivateleZrusil") = value.ID
           End If
       End Set
   End Property


   Public Property Nazev As String
       Get
           Return Me("Nazev")
       End Get
       Set(ByVal value As String)
           If MenimHodnotuPropertky("Nazev", value) = False Then Exit Property
           ' Skips the write when MenimHodnotuPropertky refuses it; a longer name keeps only its
           ' first 64 characters.
           If value IsNot Nothing Then value = Strings.Left(value, 64)
           Me("Nazev") = value
       End Set
   End Property

   Public Property Zkratka As String
       Get
           Return Me("Zkratka")
       End Get
       Set(ByVal value As String)
           If MenimHodnotuPropertky("Zkratka", value) = False Then Exit Property
           ' Same 6-character cap as MaximalniDelka.Zkratka.
           If value IsNot Nothing Then value = Strings.Left(value, 6)
           Me("Zkratka") = value
       End Set
   End Property

   Public ReadOnly Property Zmeneno As Date
       Get
           Return Me("Zmeneno")
       End Get
   End Property


   <PopisParametru(102)> _
   Public ReadOnly Property Zmenil As clsUzivatel
       Get
           Return cz.solrovan.common.TableBasedCollection(Of clsUzivatel, Short).GetItem(Me("Zmenil"))
       End Get
   End Property

   ''' <summary>
   ''' Null means active, which is the condition DejPlatneTypyProduktu filters on.
   ''' </summary>
   Public Property Zruseno As Nullable(Of Date)
       Get
           Return Me("Zruseno")
       End Get
       Set(ByVal value As Nullable(Of Date))
           If MenimHodnotuPropertky("Zruseno", value) = False Then Exit Property
           Me("Zruseno") = value
       End Set
   End Property

   ''' <summary>
   ''' Only IDUzivateleZrusil is renamed, to UzivatelZrusil; any other column keeps its own name.
   ''' </summary>
   Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
       Select Case ColumnName
           Case "IDUzivateleZrusil"
               Return {"UzivatelZrusil"}
           Case Else
               Return {ColumnName}
       End Select
   End Function

End Class

Public Class colTypyProduktu
   Inherits cz.solrovan.common.TableBasedCollection(Of clsTypProduktu, Short)

   ''' <summary>
   ''' Sorts the shared table's default view by Nazev once, then wraps it in the instance
   ''' DejTypyProduktu returns.
   ''' </summary>
   Shared Sub New()
       cz.solrovan.common.TableBasedCollection(Of clsTypProduktu, Short).SharedDataTable.DefaultView.Sort = "Nazev"
       mMyCollection = New colTypyProduktu(cz.solrovan.common.TableBasedCollection(Of clsTypProduktu, Short).SharedDataTable)
   End Sub

   Shared ReadOnly mMyCollection As colTypyProduktu

   Shared Function DejTypyProduktu() As colTypyProduktu
       Return mMyCollection
   End Function

   Public Sub New()

   End Sub

   Public Sub New(DT As DataTable)
       MyBase.New(DT)
   End Sub

End Class

Public Class vcolTypyProduktu
   Inherits cz.solrovan.common.ViewBasedCollection(Of clsTypProduktu, Short)

   Friend Sub New(RowFiltr As String, Sort As String)
       MyBase.New(RowFiltr, Sort)
   End Sub

   ''' <summary>
   ''' Returns Nothing at design time; otherwise the Static view is created on the first call and
   ''' then returned unchanged to every caller.
   ''' </summary>
   Shared Function DejPlatneTypyProduktu() As vcolTypyProduktu
       If clsJadroISKAM.GetJadro.DesignMode Then Return Nothing
       Static Result As New vcolTypyProduktu("Zruseno IS NULL", "Nazev")
       Return Result
   End Function


End Class
