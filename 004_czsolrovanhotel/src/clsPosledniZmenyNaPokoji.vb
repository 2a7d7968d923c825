' Maps rows of PosledniZmenyNaPokoji, exposing each row's ID, the time of the change and the user
' who made it, and keeps one shared collection of those rows. Rows are loaded on demand because
' the initial load matches nothing. The collection's shared constructor registers a NewItem
' handler that looks up each new row by its ID.
Option Strict On
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsPosledniZmenaNaPokoji
    Inherits DataRowBasedObject

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        ' Base settings are applied first, then the initial load is replaced by an empty one.
        MyBase.UpravLoadParams(LoadParams)
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM PosledniZmenyNaPokoji WHERE 0=1"
    End Sub

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim Params As New DataRowBasedObject.LoadParams
        Params.LoadCommandForAllMembers = "SELECT * FROM PosledniZmenyNaPokoji WHERE 1=1"
        Params.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM PosledniZmenyNaPokoji"
        Params.PrimaryKeyNameForQuery = "ID"
        Params.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        Params.ConnectionName = "Hotel"
        Params.TableName = "PosledniZmenyNaPokoji"
        Params.HasValue = True
        Params.HasColumnZmenil = True
        Params.HasColumnZmeneno = True
        Params.CollectionName = "colPosledniZmenyNaPokoji"
        ' Runs last, so the empty initial load above replaces TOP 0.
        UpravLoadParams(Params)
        Return Params
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public ReadOnly Property ID() As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    ''' <summary>
    ''' Typed as Date?, unlike the Zmeneno of the other tables, so callers get Nothing rather than a
    ''' Date when the cast value is Nothing.
    ''' </summary>
    Public ReadOnly Property Zmeneno() As Date?
        Get
            Return DirectCast(Me("Zmeneno"), Date?)
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property
End Class
Public Class colPosledniZmenyNaPokoji
    Inherits TableBasedCollection(Of clsPosledniZmenaNaPokoji, Integer)

    ''' <summary>
    ''' Created lazily by DejVsechnyPosledniZmenyNaPokoji and reused afterwards.
    ''' </summary>
    Private Shared mVsechny As colPosledniZmenyNaPokoji = Nothing

    ''' <summary>
    ''' The first call wraps SharedDataTable in a new collection; every later call returns that same
    ''' instance.
    ''' </summary>
    Shared Function DejVsechnyPosledniZmenyNaPokoji() As colPosledniZmenyNaPokoji
        If mVsechny Is Nothing Then mVsechny = New colPosledniZmenyNaPokoji(SharedDataTable)
        Return mVsechny
    End Function

''' <summary>
''' The shared constructor subscribes NewItemOccured once, before any shared member of the type is
''' first used.
''' </summary>
Shared Sub New()
        AddHandler NewItem, AddressOf NewItemOccured
End Sub

    ''' <summary>
    ''' Reads the new row's ID as Integer, which is the collection's key type, and calls GetItem
    ''' only for its effect; the returned item is discarded.
    ''' </summary>
    Private Shared Sub NewItemOccured(ByVal sender As Object, ByVal e As TableBasedCollectionNewItemEventArgs)
        GetItem(CInt(e.Item("ID"))) 'Kvůli tomu, aby se načítaly nové položky

    End Sub
    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class
