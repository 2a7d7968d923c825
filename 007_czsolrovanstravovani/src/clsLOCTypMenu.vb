' Gives a read-only view of one LOCTypyMenu row loaded over the Local connection: ID, Zkratka,
' Nazev, Poradi and VicePolozek read columns directly and have no setters. GetLoadParams fills in
' the load settings for the shared collection. UpravLoadParams, called at its end, turns them into
' a SmallStatic load whose initial query reads every row. Produkty is a separate in-memory list of
' products attached to the object.
Imports cz.solrovan.common
Imports System.Collections.ObjectModel
Public Class clsLOCTypMenu
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Its assignments replace the LargeLoadInAdvance type and the TOP 0 initial query only because
    ''' GetLoadParams calls it after setting them.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic

        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM LOCTypyMenu WHERE 1=1"
    End Sub

    ''' <summary>
    ''' This list is not filled from the row. Each instance starts with its own empty list, and the
    ''' setter swaps the whole list, so handlers attached to the old list stay on it.
    ''' </summary>
    Private mProdukty As New ObservableCollection(Of clsLOCProdukt)
    ''' <summary>
    ''' Položky daného typu menu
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
        ' WHERE 1=1 is always true, so this query selects every row of the table.
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM LOCTypyMenu WHERE 1=1"
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCTypyMenu"
        LoadParams.PrimaryKeyNameForQuery = "ID"
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance
        LoadParams.ConnectionName = "Local"
        LoadParams.TableName = "LOCTypyMenu"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = False
        LoadParams.HasColumnZmeneno = False
        LoadParams.CollectionName = "colLOCTypyMenu"
        UpravLoadParams(LoadParams)
        Return LoadParams
    End Function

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

    Public ReadOnly Property Poradi() As Byte?
        Get
            Return Me.Item("Poradi")
        End Get
    End Property

    Public ReadOnly Property VicePolozek() As Boolean
        Get
            Return Me.Item("VicePolozek")
        End Get
    End Property

    ''' <summary>
    ''' The limits of 6 and 64 are only reported through MaximalniDelka. Zkratka and Nazev have no
    ''' setters, so nothing in this class trims text to these lengths.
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
