' Wraps rows of LOCNastaveniVydeju, settings rows keyed by a Short ID that refer to a user through
' IDLOCUzivatele. GetLoadParams ends in UpravLoadParams, so the whole table is read at start with
' the SmallStaticNoUpdate load type. Most properties are nullable values read and written directly
' through the row indexer, and the row also records who changed it and when. colLOCNastaveniVydeju
' exposes one shared collection sorted by ID. It finds a user's settings by asking StravovaniDB
' for the row ID and resolving it through GetItem.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsLOCNastaveniVydeje
    Inherits DataRowBasedObject

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStaticNoUpdate
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM LOCNastaveniVydeju"
    End Sub

    ''' <summary>
    ''' Fills the function's own return variable. HasColumnZmenil and HasColumnZmeneno are True
    ''' here, matching the Zmenil and Zmeneno columns read further down.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As common.DataRowBasedObject.LoadParams
        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM LOCNastaveniVydeju WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCNastaveniVydeju"
            .PrimaryKeyNameForQuery = "ID"

            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
            .ConnectionName = "Local"
            .TableName = "LOCNastaveniVydeju"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colLOCNastaveniVydeju"
            ' Runs last: the load type becomes SmallStaticNoUpdate and the initial
            ' load command is replaced.
            UpravLoadParams(GetLoadParams)
        End With
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> Public Sub New()
    End Sub

    ''' <summary>
    ''' Short key, matching the Short key type of colLOCNastaveniVydeju. CShort throws if the stored
    ''' value lies outside the Short range.
    ''' </summary>
    Public ReadOnly Property ID() As Short
        Get
            Return CShort(Me("ID"))
        End Get
    End Property

    Public ReadOnly Property IDLOCUzivatele() As Short
        Get
            Return CShort(Me("IDLOCUzivatele"))
        End Get
    End Property

    ''' <summary>
    ''' Typed as Byte?, so only 0 to 255 or Nothing can be assigned. The setter writes straight to
    ''' the row with no further check, and PSloupcu and PStranek below work the same way.
    ''' </summary>
    Public Property PRadku As Byte?
        Get
            Return CType(Me("PRadku"), Byte?)
        End Get
        Set(value As Byte?)
            Me("PRadku") = value
        End Set
    End Property

    Public Property PSloupcu As Byte?
        Get
            Return CType(Me("PSloupcu"), Byte?)
        End Get
        Set(value As Byte?)
            Me("PSloupcu") = value
        End Set
    End Property

    Public Property PStranek As Byte?
        Get
            Return CType(Me("PStranek"), Byte?)
        End Get
        Set(value As Byte?)
            Me("PStranek") = value
        End Set
    End Property

    ''' <summary>
    ''' First of the Boolean? flags. Each reads and writes its own column of the same name with no
    ''' extra logic, so a new flag can follow the same pattern.
    ''' </summary>
    Public Property Buben As Boolean?
        Get
            Return CType(Me("Buben"), Boolean?)
        End Get
        Set(value As Boolean?)
            Me("Buben") = value
        End Set
    End Property

    Public Property Nadpisy As Boolean?
        Get
            Return CType(Me("Nadpisy"), Boolean?)
        End Get
        Set(value As Boolean?)
            Me("Nadpisy") = value
        End Set
    End Property

    Public Property Rozsah As Boolean?
        Get
            Return CType(Me("Rozsah"), Boolean?)
        End Get
        Set(value As Boolean?)
            Me("Rozsah") = value
        End Set
    End Property

    Public Property Zalozky As Boolean?
        Get
            Return CType(Me("Zalozky"), Boolean?)
        End Get
        Set(value As Boolean?)
            Me("Zalozky") = value
        End Set
    End Property

    Public Property Stranky As Boolean?
        Get
            Return CType(Me("Stranky"), Boolean?)
        End Get
        Set(value As Boolean?)
            Me("Stranky") = value
        End Set
    End Property

    Public Property Zalamovani As Boolean?
        Get
            Return CType(Me("Zalamovani"), Boolean?)
        End Get
        Set(value As Boolean?)
            Me("Zalamovani") = value
        End Set
    End Property

    Public Property Rotace As Boolean?
        Get
            Return CType(Me("Rotace"), Boolean?)
        End Get
        Set(value As Boolean?)
            Me("Rotace") = value
        End Set
    End Property

    Public Property ViceMenu As Boolean?
        Get
            Return CType(Me("ViceMenu"), Boolean?)
        End Get
        Set(value As Boolean?)
            Me("ViceMenu") = value
        End Set
    End Property

    Public Property Markovani As Boolean?
        Get
            Return CType(Me("Markovani"), Boolean?)
        End Get
        Set(value As Boolean?)
            Me("Markovani") = value
        End Set
    End Property

    Public Property Cislovani As Boolean?
        Get
            Return CType(Me("Cislovani"), Boolean?)
        End Get
        Set(value As Boolean?)
            Me("Cislovani") = value
        End Set
    End Property

    Public Property Zvyrazneni As Boolean?
        Get
            Return CType(Me("Zvyrazneni"), Boolean?)
        End Get
        Set(value As Boolean?)
            Me("Zvyrazneni") = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as Byte?, while ObjBarevneSchema further down uses Integer?, so the two columns
    ''' accept different ranges.
    ''' </summary>
    Public Property BarevneSchema As Byte?
        Get
            Return CType(Me("BarevneSchema"), Byte?)
        End Get
        Set(value As Byte?)
            Me("BarevneSchema") = value
        End Set
    End Property

    ''' <summary>
    ''' Resolves the user stored in Zmenil through colUzivatele, converting the column with CShort
    ''' first.
    ''' </summary>
    <PopisParametru(102)> Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            Return colUzivatele.GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    ''' <summary>
    ''' Time of the last change, read with CDate; there is no setter in this class.
    ''' </summary>
    Public ReadOnly Property Zmeneno() As DateTime
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    ''' <summary>
    ''' The settings from here on use Integer? for numbers, which is wider than the Byte? used for
    ''' the earlier numeric settings.
    ''' </summary>
    Public Property ObjPolozek As Integer?
        Get
            Return CType(Me("ObjPolozek"), Integer?)
        End Get
        Set(value As Integer?)
            Me("ObjPolozek") = value
        End Set
    End Property

    Public Property ObjRefresh As Integer?
        Get
            Return CType(Me("ObjRefresh"), Integer?)
        End Get
        Set(value As Integer?)
            Me("ObjRefresh") = value
        End Set
    End Property

    Public Property ObjRotace As Boolean?
        Get
            Return CType(Me("ObjRotace"), Boolean?)
        End Get
        Set(value As Boolean?)
            Me("ObjRotace") = value
        End Set
    End Property

    Public Property ObjVolna As Boolean?
        Get
            Return CType(Me("ObjVolna"), Boolean?)
        End Get
        Set(value As Boolean?)
            Me("ObjVolna") = value
        End Set
    End Property

    Public Property ObjBarevneSchema As Integer?
        Get
            Return CType(Me("ObjBarevneSchema"), Integer?)
        End Get
        Set(value As Integer?)
            Me("ObjBarevneSchema") = value
        End Set
    End Property

End Class

Public Class colLOCNastaveniVydeju
    Inherits TableBasedCollection(Of clsLOCNastaveniVydeje, Short)

    ''' <summary>
    ''' Single collection over SharedDataTable, handed out by DejNastaveniVydeju.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As New colLOCNastaveniVydeju(SharedDataTable)

    ''' <summary>
    ''' VB runs the mMyCollection initializer before this body, so the ID sort is set afterwards.
    ''' </summary>
    Shared Sub New()
        SharedDataTable.DefaultView.Sort = "ID"
    End Sub

    Public Shared Function DejNastaveniVydeju() As colLOCNastaveniVydeju
        Return mMyCollection
    End Function

    ''' <summary>
    ''' Asks the database for the settings ID of the user and returns Nothing when the query returns
    ''' Nothing. Otherwise the ID is narrowed to Short for GetItem: 12 becomes 12S, while a value
    ''' above 32767 throws an OverflowException.
    ''' </summary>
    Public Shared Function DejNastaveniVydejeUzivatele(IDUzivatel As Integer) As clsLOCNastaveniVydeje
        Dim Pom As Integer? = StravovaniDB.DejNastaveniVydejeUzivatele(IDUzivatel)
        If Pom Is Nothing Then Return Nothing
        Return GetItem(CType(Pom, Short))
    End Function

    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
