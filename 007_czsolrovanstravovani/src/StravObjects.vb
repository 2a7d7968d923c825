' Two row-backed entity classes, each paired with a Guid-keyed collection, wrap the Stravovani
' tables SlozeneVydeje and StornovaneOdbery. Each class's GetLoadParams describes how its table is
' queried and which collection holds its rows. Properties read and write columns through
' MyBase.Item, and foreign-key columns are turned into related objects by looking them up in other
' collections. TranslateColumnNameToProperty maps each key column back to the property that
' exposes it, so a column and its object property are tied by name.
Imports System.Data.SqlClient
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsSlozenyVydej
    Inherits DataRowBasedObject

    Protected Overrides Function GetLoadParams() As LoadParams
        ' The With block fills the function's implicit return value, so every setting below ends
        ' up in the returned LoadParams without a local variable.
        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM SlozeneVydeje WHERE 1=1"
            ' TOP 0 returns no rows but still gives the table's columns, so the initial load only
            ' gets the schema.
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM SlozeneVydeje"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
            .ConnectionName = "Stravovani"
            .TableName = "SlozeneVydeje"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colSlozeneVydeje"
            ' UpravLoadParams runs after all the fields are set, so it sees them and can replace
            ' any of them before they are returned.
            UpravLoadParams(GetLoadParams)
        End With
    End Function

    ''' <summary>
    ''' The attribute's message forbids direct calls; rows are meant to be obtained through the
    ''' collection's GetItem.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property ID() As System.Guid
        Get
            Return MyBase.Item("ID")
        End Get
    End Property

    ''' <summary>
    ''' When the getter finds no value it returns Nothing; otherwise it casts the IDOdbery value to
    ''' Guid and fetches the matching clsOdber from colOdbery. The setter writes DBNull.Value for
    ''' Nothing, which clears the key, and otherwise stores the object's ID.
    ''' </summary>
    <PopisParametru(4196)> Public Property Odber() As clsOdber
        Get
            If MyBase.Item("IDOdbery") Is Nothing Then Return Nothing
            Return colOdbery.GetItem(CType(MyBase.Item("IDOdbery"), Guid))
        End Get
        Set(ByVal Value As clsOdber)
            If Value Is Nothing Then
                MyBase.Item("IDOdbery") = DBNull.Value
            Else
                MyBase.Item("IDOdbery") = Value.ID
            End If
        End Set
    End Property

    <PopisParametru(2071)> Public Property Produkt() As clsProdukt
        Get
            If MyBase.Item("IDProdukty") Is Nothing Then Return Nothing
            ' Unlike Odber, the IDProdukty key is cast to Integer before the lookup in
            ' colProdukty.
            Return colProdukty.GetItem(CType(MyBase.Item("IDProdukty"), Integer))
        End Get
        Set(ByVal Value As clsProdukt)
            If Value Is Nothing Then
                MyBase.Item("IDProdukty") = DBNull.Value
            Else
                MyBase.Item("IDProdukty") = Value.ID
            End If
        End Set
    End Property

    Public ReadOnly Property Zmeneno As Date
        Get
            Return MyBase.Item("Zmeneno")
        End Get
    End Property

    <PopisParametru(102)> Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            ' The Zmenil column holds a Short user key. The key is looked up in the
            ' TableBasedCollection of clsUzivatel keyed by Short.
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(MyBase.Item("Zmenil")))
        End Get
    End Property

    ''' <summary>
    ''' Key columns are mapped to the object properties that expose them, and every other column
    ''' keeps its own name. For example, "IDProdukty" gives {"Produkt"} and "Zmeneno" gives
    ''' {"Zmeneno"}.
    ''' </summary>
    Protected Overloads Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDOdbery"
                Return New String() {"Odber"}
            Case "IDProdukty"
                Return New String() {"Produkt"}
        End Select
        Return New String() {ColumnName}
    End Function
End Class

''' <summary>
''' The collection is keyed by Guid, matching the ID property, and passes its DataTable straight to
''' the base constructor.
''' </summary>
Public Class colSlozeneVydeje
    Inherits TableBasedCollection(Of clsSlozenyVydej, Guid)

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class

Public Class clsStornovanyOdber
    Inherits DataRowBasedObject

    Protected Overrides Function GetLoadParams() As LoadParams
        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM StornovaneOdbery WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM StornovaneOdbery"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
            .ConnectionName = "Stravovani"
            .TableName = "StornovaneOdbery"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colStornovaneOdbery"
            UpravLoadParams(GetLoadParams)
        End With
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property ID() As System.Guid
        Get
            Return MyBase.Item("ID")
        End Get
    End Property

    Public Property IDOpravnehoOdberu() As Guid
        Get
            Return MyBase.Item("IDOpravnehoOdberu")
        End Get
        Set(ByVal value As Guid)
            ' When MenimHodnotuPropertky returns False, the setter leaves without writing the
            ' column.
            If Not MenimHodnotuPropertky("IDOpravnehoOdberu", value) Then Exit Property
            MyBase.Item("IDOpravnehoOdberu") = value
        End Set
    End Property

    Public Property PolozkaUzaverkyOdberu() As clsPolozkaUzaverkyOdberu
        Get
            If MyBase.Item("IDPolozkyUzaverkyOdberu") Is Nothing Then Return Nothing
            ' The IDPolozkyUzaverkyOdberu key is cast to Integer before the lookup in
            ' colPolozkyUzaverkyOdberu.
            Return colPolozkyUzaverkyOdberu.GetItem(CType(MyBase.Item("IDPolozkyUzaverkyOdberu"), Integer))
        End Get
        Set(ByVal value As clsPolozkaUzaverkyOdberu)
            If value Is Nothing Then
                MyBase.Item("IDPolozkyUzaverkyOdberu") = DBNull.Value
            Else
                MyBase.Item("IDPolozkyUzaverkyOdberu") = value.ID
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stornoval is exposed as the raw Short value, not resolved to a user object the way Zmenil
    ''' is.
    ''' </summary>
    Public Property Stornoval() As Short
        Get
            Return MyBase.Item("Stornoval")
        End Get
        Set(ByVal value As Short)
            If Not MenimHodnotuPropertky("Stornoval", value) Then Exit Property
            MyBase.Item("Stornoval") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno As Date
        Get
            Return MyBase.Item("Zmeneno")
        End Get
    End Property

    <PopisParametru(102)> Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(MyBase.Item("Zmenil")))
        End Get
    End Property

    ''' <summary>
    ''' Only IDPolozkyUzaverkyOdberu is renamed, to PolozkaUzaverkyOdberu. IDOpravnehoOdberu and
    ''' Stornoval are properties under their own column names, so they fall through unchanged.
    ''' </summary>
    Protected Overloads Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDPolozkyUzaverkyOdberu"
                Return New String() {"PolozkaUzaverkyOdberu"}
        End Select
        Return New String() {ColumnName}
    End Function
End Class

Public Class colStornovaneOdbery
    Inherits TableBasedCollection(Of clsStornovanyOdber, Guid)

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
