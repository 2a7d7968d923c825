' Wraps rows of LOCKatalogObjednavek, each linked to a menu through IDLOCJidelnicky, with an
' optional window number and maximum count. Besides the row columns, each item carries two values
' held only in fields, which raise property-change notifications when set. colLOCKatalogObjednavek
' gives one shared collection sorted by ID. It can also build a separate collection from a
' database query for a date and serving time.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsLOCKatalogObjednavky
    Inherits DataRowBasedObject

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As common.DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM LOCKatalogObjednavek WHERE 1=1"
    End Sub

    '  Vlastní vlastnost třídy
    Private mPocetNeodebranychObjednavek As Integer = 0
    ''' <summary>
    ''' Kept in a field, not in the row, so setting it leaves the table untouched. The setter raises
    ''' OnPropertyChanged with the property's name.
    ''' </summary>
    Public Property PocetNeodebranychObjednavek As Integer
        Get
            Return mPocetNeodebranychObjednavek
        End Get
        Set(value As Integer)
            mPocetNeodebranychObjednavek = value
            Me.OnPropertyChanged("PocetNeodebranychObjednavek")
        End Set
    End Property

    Private mZbyvaVolnych As Integer? = Nothing
    ''' <summary>
    ''' Starts as Nothing until a caller sets it. Like the count above, it lives outside the row and
    ''' raises its own change notice.
    ''' </summary>
    Public Property ZbyvaVolnych As Integer?
        Get
            Return mZbyvaVolnych
        End Get
        Set(value As Integer?)
            mZbyvaVolnych = value
            Me.OnPropertyChanged("ZbyvaVolnych")
        End Set
    End Property

    Protected Overrides Function GetLoadParams() As common.DataRowBasedObject.LoadParams
        With GetLoadParams

            .LoadCommandForAllMembers = "SELECT * FROM LOCKatalogObjednavek WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCKatalogObjednavek"
            .PrimaryKeyNameForQuery = "ID"

            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible

            'pokud je objekt ve sdílené kolekci s hodnotou null, testuje se před vyvoláním metody .Load
            .ConnectionName = "Local"
            .TableName = "LOCKatalogObjednavek"
            .HasValue = True
            .HasColumnZmenil = False
            .HasColumnZmeneno = False
            .CollectionName = "colLOCKatalogObjednavek"
            ' Must stay last. It replaces the initial load command with a full read of the
            ' catalogue and the load type with SmallStatic.
            UpravLoadParams(GetLoadParams)
        End With
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> Public Sub New()
    End Sub

    '####################################
    '  Vlastní metody a vlastnosti třídy

    Public ReadOnly Property ID() As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing when the IDLOCJidelnicky column yields Nothing; otherwise resolves the ID
    ''' through colLOCJidelnicky.
    ''' </summary>
    Public ReadOnly Property LOCJidelnicek() As clsLOCJidelnicek
        Get
            If Me("IDLOCJidelnicky") Is Nothing Then Return Nothing
            Return colLOCJidelnicky.GetItem(CInt(Me("IDLOCJidelnicky")))
        End Get
    End Property
    ''' <summary>
    ''' Both this column and MaximalniPocet are read as nullable values through CType, so there is
    ''' no fixed default here.
    ''' </summary>
    Public ReadOnly Property CisloOkna As Short?
        Get
            Return CType(Me("CisloOkna"), Short?)
        End Get
    End Property
    Public ReadOnly Property MaximalniPocet As Integer?
        Get
            Return CType(Me("MaximalniPocet"), Integer?)
        End Get
    End Property

    ''' <summary>
    ''' Maps IDLOCJidelnicky to LOCJidelnicek; every other column maps to itself in a one-element
    ''' array.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDLOCJidelnicky"
                Return {"LOCJidelnicek"}
            Case Else
                Return {ColumnName}
        End Select
    End Function


End Class

Public Class colLOCKatalogObjednavek
    Inherits TableBasedCollection(Of clsLOCKatalogObjednavky, Integer)

    Private Shared ReadOnly mMyCollection As New colLOCKatalogObjednavek(SharedDataTable)

    ''' <summary>
    ''' VB runs the mMyCollection initializer first, so the ID sort is applied after the shared
    ''' collection is created.
    ''' </summary>
    Shared Sub New()
        SharedDataTable.DefaultView.Sort = "ID"
    End Sub

    Public Shared Function DejKatalogObjednavek() As colLOCKatalogObjednavek
        Return mMyCollection
    End Function

    ''' <summary>
    ''' Builds a new collection over the table StravovaniDB returns for the serving time and date,
    ''' without using or changing the shared collection. The result is Nothing only when the query
    ''' returns Nothing; a table with no rows still yields a collection.
    ''' </summary>
    Public Shared Function DejKatalogObjednavekDobyVydeje(Datum As Date, DobaVydeje As clsLOCDobaVydeje) _
        As colLOCKatalogObjednavek

        Dim DT As DataTable = StravovaniDB.DejLOCKatalogObjednavek(DobaVydeje, Datum)

        If DT IsNot Nothing Then
            Return New colLOCKatalogObjednavek(DT)
        End If

        Return Nothing
    End Function

    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
