' Maps rows of the TypyMenu table to clsTypMenu objects and offers two ways to reach them:
' colTypyMenu, one name-sorted collection over the shared DataTable, and vcolTypyMenu, views built
' from a row filter and a sort. Each property reads or writes its column through the row indexer.
' Setters skip the write when MenimHodnotuPropertky returns False and cut text to the limits
' DelkyRetezcu reports. GetLoadParams describes the table to the base class and lets
' UpravLoadParams override two of its settings last.
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports System.Collections.ObjectModel

Public Class clsTypMenu
   Inherits cz.solrovan.common.DataRowBasedObject
   Implements IStromTypuMenu, IStromProduktuAProdukt
#Region "NeDB vlastnosti"
   ''' <summary>
   ''' Kept only in memory, not in the data row; the setter raises the Selected change notification
   ''' on every assignment, even when the value does not change.
   ''' </summary>
   Private mSelected As Boolean = False

   Public Property Selected As Boolean
       Get
           Return mSelected
       End Get
       Set(value As Boolean)
           mSelected = value
           OnPropertyChanged("Selected")
       End Set
   End Property

#End Region

   ''' <summary>
   ''' GetLoadParams calls this last, so these values replace its own: the load type ends as
   ''' SmallStatic instead of LargeLoadInAdvance, and the initial load reads every TypyMenu row
   ''' instead of TOP 0.
   ''' </summary>
   Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
       LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
       LoadParams.LoadCommandForInitialLoad = "SELECT * FROM TypyMenu"
   End Sub

   Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
       Return New String() {"Nazev", "Zkratka"}
   End Function
   ''' <summary>
   ''' A record that is not yet saved has no name to show, so it displays the text Roos.GRS gives
   ''' for its fixed number.
   ''' </summary>
   Public Overrides ReadOnly Property ToStringP As String
       Get
           If Me.IsNew Then
               Return Roos.GRS(4186)
           Else
               Return Me.Nazev
           End If
       End Get
   End Property

   ''' <summary>
   ''' One implementation serves both tree interfaces; with Zkratka "OB" and Nazev "Obed" it returns
   ''' "OB Obed".
   ''' </summary>
   Public ReadOnly Property NazevProTVControll As String Implements IStromTypuMenu.NazevProTVControll, IStromProduktuAProdukt.NazevProTVControll
       Get
           Return Zkratka & " " & Nazev
       End Get
   End Property

   ''' <summary>
   ''' Both lists live only in memory and this class neither loads nor saves them; the setters below
   ''' replace the whole list without any change notification.
   ''' </summary>
   Private mProduktyTypuMenu As New ObservableCollection(Of clsProdukt)
   Private mProduktyTypuMenuProDuplikaciMenu As New ObservableCollection(Of clsProdukt)

   Public Property ProduktyTypuMenu As ObservableCollection(Of clsProdukt) Implements IStromTypuMenu.ProduktyTypuMenu
       Get
           Return mProduktyTypuMenu
       End Get
       Set(value As ObservableCollection(Of clsProdukt))
           mProduktyTypuMenu = value
       End Set
   End Property

   Public Property ProduktyTypuMenuProDuplikaciMenu As ObservableCollection(Of clsProdukt)
       Get
           Return mProduktyTypuMenuProDuplikaciMenu
       End Get
       Set(value As ObservableCollection(Of clsProdukt))
           mProduktyTypuMenuProDuplikaciMenu = value
       End Set
   End Property

   Private Shared ReadOnly mDelky As New DelkyRetezcu

   ''' <summary>
   ''' Fills the function's own return variable field by field, then passes it through
   ''' UpravLoadParams before returning it.
   ''' </summary>
   Protected Overrides Function GetLoadParams() As LoadParams
       GetLoadParams.LoadCommandForAllMembers = "SELECT * FROM TypyMenu WHERE 1=1"
       GetLoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM TypyMenu"
       GetLoadParams.PrimaryKeyNameForQuery = "ID"
       GetLoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance 'bez tohoto nelze provádět Deploy
       GetLoadParams.ConnectionName = "Stravovani"
       GetLoadParams.TableName = "TypyMenu"
       GetLoadParams.HasValue = True
       GetLoadParams.HasColumnZmenil = True
       GetLoadParams.HasColumnZmeneno = True
       GetLoadParams.CollectionName = "colTypyMenu"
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

   <PopisParametru(1430)> _
   Public Property UzivatelZrusil As clsUzivatel
       Get
           ' An empty reference gives Nothing. Otherwise the stored user ID is resolved through
           ' the shared user collection, and the setter below stores DBNull when it is given no
           ' user.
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
           ' When MenimHodnotuPropertky returns False, the row is left untouched.
           If MenimHodnotuPropertky("Nazev", value) = False Then Exit Property
           ' Matches MaximalniDelka.Nazev: a 70-character name is stored as its first 64
           ' characters.
           If value IsNot Nothing Then value = Strings.Left(value, 64)
           Me("Nazev") = value
       End Set
   End Property

   Public Property Poradi As Nullable(Of Byte)
       Get
           Return Me("Poradi")
       End Get
       Set(ByVal value As Nullable(Of Byte))
           If MenimHodnotuPropertky("Poradi", value) = False Then Exit Property
           Me("Poradi") = value
       End Set
   End Property

   Public Property VicePolozek As Boolean
       Get
           Return Me("VicePolozek")
       End Get
       Set(ByVal value As Boolean)
           If MenimHodnotuPropertky("VicePolozek", value) = False Then Exit Property
           Me("VicePolozek") = value
       End Set
   End Property


   Public Property Zkratka As String
       Get
           Return Me("Zkratka")
       End Get
       Set(ByVal value As String)
           If MenimHodnotuPropertky("Zkratka", value) = False Then Exit Property
           ' Same cap as MaximalniDelka.Zkratka, so "OBEDOVE" is stored as "OBEDOV".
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
   ''' Null marks an active record; VratTypMenu filters on Zruseno IS NULL, so setting a date hides
   ''' the record there.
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
   ''' Only the user-reference column is renamed, to the property that exposes it; every other
   ''' column maps to a property of the same name, e.g. Nazev to Nazev.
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

Public Class colTypyMenu
   Inherits cz.solrovan.common.TableBasedCollection(Of clsTypMenu, Short)

   ''' <summary>
   ''' Runs once, before colTypyMenu is first used: it sorts the shared table's default view by
   ''' Nazev, then wraps that table in the single instance that DejTypyMenu returns.
   ''' </summary>
   Shared Sub New()
       cz.solrovan.common.TableBasedCollection(Of clsTypMenu, Short).SharedDataTable.DefaultView.Sort = "Nazev"
       mMyCollection = New colTypyMenu(cz.solrovan.common.TableBasedCollection(Of clsTypMenu, Short).SharedDataTable)
   End Sub

   Shared ReadOnly mMyCollection As colTypyMenu

   Shared Function DejTypyMenu() As colTypyMenu
       Return mMyCollection
   End Function

   ''' <summary>
   ''' Builds a new view on every call and overwrites the Static variable. ID 5 gives the filter
   ''' "Zruseno IS NULL AND ID =5", and the result is Nothing when that ID is missing or cancelled.
   ''' </summary>
   Shared Function VratTypMenu(ID As Integer) As clsTypMenu
       Static mVcol As vcolTypyMenu
       mVcol = New vcolTypyMenu("Zruseno IS NULL AND ID =" & ID, "Nazev")
       Return mVcol.FirstOrDefault
   End Function


   Shared Function DejNejvyssiPoradi() As Integer
       Return StravovaniDB.DejNajvyssiPoradiTypyMenu()
   End Function

   Public Sub New()

   End Sub

   Public Sub New(DT As DataTable)
       MyBase.New(DT)
   End Sub

End Class

Public Class vcolTypyMenu
   Inherits cz.solrovan.common.ViewBasedCollection(Of clsTypMenu, Short)

   Public Sub New(RowFilter As String, Sort As String)
       MyBase.New(RowFilter, Sort)
   End Sub

   ''' <summary>
   ''' The filter "0=1" matches no row, so this view starts empty, sorted by Nazev.
   ''' </summary>
   Friend Sub New()
       MyBase.New("0=1", "Nazev")
   End Sub


End Class
