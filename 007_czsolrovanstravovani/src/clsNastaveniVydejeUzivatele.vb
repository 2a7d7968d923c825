''' <summary>
''' Maps one row of the NastaveniVydejeUzivatelu table in the Stravovani connection to typed
''' properties, and reads and writes each column through the base class's string indexer.
''' GetLoadParams tells the base class which table, queries, key and collection to use.
''' colNastaveniVydejeUzivatelu, whose name matches CollectionName, holds the loaded items keyed by
''' the Short ID. Every setter except Uzivatel's first calls MenimHodnotuPropertky and writes only
''' when it returns True. TranslateColumnNameToProperty lets the base class tie the IDUzivatele
''' column to the Uzivatel property.
''' </summary>
Public Class clsNastaveniVydejeUzivatele
    Inherits cz.solrovan.common.DataRowBasedObject
    ''' <summary>
    ''' Builds a new LoadParams on each call and fills it with fixed settings. UpravLoadParams is
    ''' called only after every field is set, so it receives the complete set, and the same object,
    ''' with any changes it makes, is what gets returned.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
        Dim p As New LoadParams
        ' WHERE 1=1 is always true, so this query as written selects every row of the table.
        p.LoadCommandForAllMembers = "SELECT * FROM NastaveniVydejeUzivatelu WHERE 1=1"
        ' TOP 0 returns no rows, only the column layout, so this query yields an empty table that
        ' still carries the table's schema.
        p.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM NastaveniVydejeUzivatelu"
        p.PrimaryKeyNameForQuery = "ID"
        p.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        p.ConnectionName = "Stravovani"
        p.TableName = "NastaveniVydejeUzivatelu"
        p.HasValue = True
        ' Both flags are True here, matching the read-only Zmeneno and Zmenil properties below.
        ' The language and translation classes set them False and have no such properties.
        p.HasColumnZmenil = True
        p.HasColumnZmeneno = True
        ' Matches the name of the collection class declared after this one,
        ' colNastaveniVydejeUzivatelu.
        p.CollectionName = "colNastaveniVydejeUzivatelu"
        UpravLoadParams(p)
        Return p
    End Function

    ''' <summary>
    ''' Kept public and parameterless but marked Obsolete so that direct calls are flagged. As its
    ''' message says, items are to be obtained through the collection's GetItem.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> Public Sub New()
    End Sub

    Public Property BarevneSchema() As Byte?
        Get
            Return Me("BarevneSchema")
        End Get
        Set(value As Byte?)
            ' When MenimHodnotuPropertky returns False, the setter returns before writing and the
            ' column keeps its old value. The same guard comes before the write in every setter of
            ' this class except Uzivatel's.
            If Not MenimHodnotuPropertky("BarevneSchema", value) Then Return
            Me("BarevneSchema") = value
        End Set
    End Property

    Public Property Buben() As Boolean?
        Get
            Return Me("Buben")
        End Get
        Set(value As Boolean?)
            If Not MenimHodnotuPropertky("Buben", value) Then Return
            Me("Buben") = value
        End Set
    End Property

    Public Property Cislovani() As Boolean?
        Get
            Return Me("Cislovani")
        End Get
        Set(value As Boolean?)
            If Not MenimHodnotuPropertky("Cislovani", value) Then Return
            Me("Cislovani") = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only Short key from the ID column named in PrimaryKeyNameForQuery. Its type matches the
    ''' Short key argument of colNastaveniVydejeUzivatelu.
    ''' </summary>
    Public ReadOnly Property ID() As Short
        Get
            Return Me("ID")
        End Get
    End Property

    Public Property Uzivatel() As cz.solrovan.sys.clsUzivatel
        Get
            ' A Nothing column value returns Nothing without a lookup. Any other value is passed
            ' as the key to the shared GetItem of the Short-keyed user collection.
            If Me("IDUzivatele") Is Nothing Then Return Nothing
            Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, Short).GetItem(Me("IDUzivatele"))
        End Get
        Set(value As cz.solrovan.sys.clsUzivatel)
            ' Clearing the user stores DBNull.Value in IDUzivatele. Otherwise only the user's ID
            ' is stored, not the object, so the getter resolves it again through GetItem on every
            ' read.
            If value Is Nothing Then
                Me("IDUzivatele") = DBNull.Value
            Else
                Me("IDUzivatele") = value.ID
            End If
        End Set
    End Property

    Public Property Markovani() As Boolean?
        Get
            Return Me("Markovani")
        End Get
        Set(value As Boolean?)
            If Not MenimHodnotuPropertky("Markovani", value) Then Return
            Me("Markovani") = value
        End Set
    End Property

    Public Property Nadpisy() As Boolean?
        Get
            Return Me("Nadpisy")
        End Get
        Set(value As Boolean?)
            If Not MenimHodnotuPropertky("Nadpisy", value) Then Return
            Me("Nadpisy") = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike BarevneSchema, which is Byte?, this column is read and written as Integer?.
    ''' </summary>
    Public Property ObjBarevneSchema() As Integer?
        Get
            Return Me("ObjBarevneSchema")
        End Get
        Set(value As Integer?)
            If Not MenimHodnotuPropertky("ObjBarevneSchema", value) Then Return
            Me("ObjBarevneSchema") = value
        End Set
    End Property

    Public Property ObjPolozek() As Integer?
        Get
            Return Me("ObjPolozek")
        End Get
        Set(value As Integer?)
            If Not MenimHodnotuPropertky("ObjPolozek", value) Then Return
            Me("ObjPolozek") = value
        End Set
    End Property

    Public Property ObjRefresh() As Integer?
        Get
            Return Me("ObjRefresh")
        End Get
        Set(value As Integer?)
            If Not MenimHodnotuPropertky("ObjRefresh", value) Then Return
            Me("ObjRefresh") = value
        End Set
    End Property

    Public Property ObjRotace() As Boolean?
        Get
            Return Me("ObjRotace")
        End Get
        Set(value As Boolean?)
            If Not MenimHodnotuPropertky("ObjRotace", value) Then Return
            Me("ObjRotace") = value
        End Set
    End Property

    Public Property ObjVolna() As Boolean?
        Get
            Return Me("ObjVolna")
        End Get
        Set(value As Boolean?)
            If Not MenimHodnotuPropertky("ObjVolna", value) Then Return
            Me("ObjVolna") = value
        End Set
    End Property

    Public Property PRadku() As Byte?
        Get
            Return Me("PRadku")
        End Get
        Set(value As Byte?)
            If Not MenimHodnotuPropertky("PRadku", value) Then Return
            Me("PRadku") = value
        End Set
    End Property

    Public Property PSloupcu() As Byte?
        Get
            Return Me("PSloupcu")
        End Get
        Set(value As Byte?)
            If Not MenimHodnotuPropertky("PSloupcu", value) Then Return
            Me("PSloupcu") = value
        End Set
    End Property

    Public Property PStranek() As Byte?
        Get
            Return Me("PStranek")
        End Get
        Set(value As Byte?)
            If Not MenimHodnotuPropertky("PStranek", value) Then Return
            Me("PStranek") = value
        End Set
    End Property

    Public Property Rotace() As Boolean?
        Get
            Return Me("Rotace")
        End Get
        Set(value As Boolean?)
            If Not MenimHodnotuPropertky("Rotace", value) Then Return
            Me("Rotace") = value
        End Set
    End Property

    Public Property Rozsah() As Boolean?
        Get
            Return Me("Rozsah")
        End Get
        Set(value As Boolean?)
            If Not MenimHodnotuPropertky("Rozsah", value) Then Return
            Me("Rozsah") = value
        End Set
    End Property

    Public Property Stranky() As Boolean?
        Get
            Return Me("Stranky")
        End Get
        Set(value As Boolean?)
            If Not MenimHodnotuPropertky("Stranky", value) Then Return
            Me("Stranky") = value
        End Set
    End Property

    Public Property ViceMenu() As Boolean?
        Get
            Return Me("ViceMenu")
        End Get
        Set(value As Boolean?)
            If Not MenimHodnotuPropertky("ViceMenu", value) Then Return
            Me("ViceMenu") = value
        End Set
    End Property

    Public Property Zalamovani() As Boolean?
        Get
            Return Me("Zalamovani")
        End Get
        Set(value As Boolean?)
            If Not MenimHodnotuPropertky("Zalamovani", value) Then Return
            Me("Zalamovani") = value
        End Set
    End Property

    Public Property Zalozky() As Boolean?
        Get
            Return Me("Zalozky")
        End Get
        Set(value As Boolean?)
            If Not MenimHodnotuPropertky("Zalozky", value) Then Return
            Me("Zalozky") = value
        End Set
    End Property

    ''' <summary>
    ''' There is no setter here, so callers can only read this value. HasColumnZmeneno is True for
    ''' this table.
    ''' </summary>
    Public ReadOnly Property Zmeneno() As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property

    ''' <summary>
    ''' Passes the Zmenil column straight to GetItem of the Short-keyed user collection, without the
    ''' Nothing check that the Uzivatel getter makes.
    ''' </summary>
    <cz.solrovan.common.PopisParametru(102)> Public ReadOnly Property Zmenil() As cz.solrovan.sys.clsUzivatel
        Get
            Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, Short).GetItem(Me("Zmenil"))
        End Get
    End Property

    Public Property Zvyrazneni() As Boolean?
        Get
            Return Me("Zvyrazneni")
        End Get
        Set(value As Boolean?)
            If Not MenimHodnotuPropertky("Zvyrazneni", value) Then Return
            Me("Zvyrazneni") = value
        End Set
    End Property

    ''' <summary>
    ''' Tells the base class which property names belong to a column. IDUzivatele maps to
    ''' {"Uzivatel"}, and any other name, such as "Buben", comes back unchanged as {"Buben"},
    ''' because those properties share their column's name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDUzivatele" : Return New String() {"Uzivatel"}
            Case Else : Return New String() {ColumnName}
        End Select
    End Function

End Class
''' <summary>
''' Collection of clsNastaveniVydejeUzivatele keyed by Short. Its name is the one given as
''' CollectionName in GetLoadParams.
''' </summary>
Public Class colNastaveniVydejeUzivatelu
    Inherits cz.solrovan.common.TableBasedCollection(Of clsNastaveniVydejeUzivatele, Short)
    ''' <summary>
    ''' Passes the supplied DataTable unchanged to the base constructor; this class adds no
    ''' behaviour of its own.
    ''' </summary>
    Sub New(DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class
