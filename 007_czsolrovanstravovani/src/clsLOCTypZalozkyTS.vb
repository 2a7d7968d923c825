' Gives a read-only view of one LOCTypyZalozekTS row from the Local connection, with ID, Zkratka,
' Nazev and Poradi read straight from columns. GetLoadParams assembles the load settings for the
' shared collection, and UpravLoadParams adjusts them. Produkty holds an in-memory list of
' products tied to this tab type, separate from the row data. MaximalniDelka exposes one shared
' set of length limits.
Imports cz.solrovan.common
Imports System.Collections.ObjectModel
Public Class clsLOCTypZalozkyTS
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Applied last in GetLoadParams. It switches to SmallStatic and replaces the TOP 0
    ''' initial load with a full read.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic

        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM LOCTypyZalozekTS WHERE 1=1"
    End Sub

    ''' <summary>
    ''' This list is not filled from the row. Each instance starts with its own empty list, and the
    ''' setter replaces the whole list, so handlers attached to the old list remain on it.
    ''' </summary>
    Private mProdukty As New ObservableCollection(Of clsLOCProdukt)
    ''' <summary>
    ''' Položky daného typu záložky
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Produkty As ObservableCollection(Of clsLOCProdukt)
        Get
            Return mProdukty
        End Get
        Set(value As ObservableCollection(Of clsLOCProdukt))
            mProdukty = value
        End Set
    End Property


    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LoadParams As New DataRowBasedObject.LoadParams
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM LOCTypyZalozekTS WHERE 1=1"
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCTypyZalozekTS"
        LoadParams.PrimaryKeyNameForQuery = "ID"
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance
        LoadParams.ConnectionName = "Local"
        LoadParams.TableName = "LOCTypyZalozekTS"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = False
        LoadParams.HasColumnZmeneno = False
        LoadParams.CollectionName = "colLOCTypyZalozekTS"
        UpravLoadParams(LoadParams)
        Return LoadParams
    End Function

    ''' <summary>
    ''' Marked Obsolete, so any direct call is flagged. Instances are meant to come from the
    ''' collection's GetItem.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> Public Sub New()

    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID() As Int16
        Get
            Return Me.Item("ID")
        End Get
    End Property

    Public ReadOnly Property Zkratka() As String
        Get
            Return Me.Item("Zkratka")
        End Get
    End Property

    Public ReadOnly Property Nazev() As String
        Get
            Return Me.Item("Nazev")
        End Get
    End Property

    ''' <summary>
    ''' colLOCTypyZalozekTS sorts the shared table's default view on this column.
    ''' </summary>
    Public ReadOnly Property Poradi() As Byte?
        Get
            Return Me.Item("Poradi")
        End Get
    End Property

    ''' <summary>
    ''' The limits of 6 and 64 are exposed only through MaximalniDelka. The matching properties have
    ''' no setters, so nothing here trims text to them.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property Zkratka() As Int32
            Get
                Return 6
            End Get
        End Property

        Public ReadOnly Property Nazev() As Int32
            Get
                Return 64
            End Get
        End Property
    End Class
End Class
