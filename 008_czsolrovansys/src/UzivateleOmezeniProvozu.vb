Imports cz.solrovan.common

Public Class clsUzivatelOmezeniProvozu
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Load settings for UzivateleOmezeniProvozu on the "System" connection. Unlike Tabulky,
    ''' UpdaterDotazy and Zpravy, HasColumnZmenil and HasColumnZmeneno are True here, matching the
    ''' read-only Zmeneno and Zmenil properties below. UpravLoadParams runs last and can override
    ''' any of these values.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams
        Dim parametry As New LoadParams()
        ' WHERE 1=1 keeps the base query returning all rows while accepting appended AND
        ' conditions.
        parametry.LoadCommandForAllMembers = "SELECT * FROM UzivateleOmezeniProvozu WHERE 1=1"
        parametry.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM UzivateleOmezeniProvozu"
        parametry.PrimaryKeyNameForQuery = "ID"
        parametry.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        parametry.ConnectionName = "System"
        parametry.TableName = "UzivateleOmezeniProvozu"
        parametry.HasValue = True
        parametry.HasColumnZmenil = True
        parametry.HasColumnZmeneno = True
        parametry.CollectionName = "colUzivateleOmezeniProvozu"
        UpravLoadParams(parametry)
        Return parametry
    End Function
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New()
    End Sub
    Public ReadOnly Property ID() As Short
        Get
            ' Short key, matching the Short key type of colUzivateleOmezeniProvozu.
            Return CType(Me("ID"), Short)
        End Get
    End Property
    Public Property Provoz() As clsProvoz
        Get
            ' Resolves IDProvozy through the shared clsProvoz collection. A Nothing column returns
            ' Nothing.
            If Me("IDProvozy") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsProvoz, Short).GetItem(CType(Me("IDProvozy"), Short))
            End If
        End Get
        Set(ByVal value As clsProvoz)
            If value Is Nothing Then
                Me("IDProvozy") = DBNull.Value
            Else
                Me("IDProvozy") = value.ID
            End If
        End Set
    End Property
    Public Property Uzivatel() As clsUzivatel
        Get
            ' Resolves IDUzivatele through the shared clsUzivatel collection keyed by Short.
            If Me("IDUzivatele") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CType(Me("IDUzivatele"), Short))
            End If
        End Get
        Set(ByVal value As clsUzivatel)
            ' Nothing stores DBNull to drop the link. Otherwise the user's ID is stored.
            If value Is Nothing Then
                Me("IDUzivatele") = DBNull.Value
            Else
                Me("IDUzivatele") = value.ID
            End If
        End Set
    End Property
    ''' <summary>
    ''' Read-only: no code here assigns Zmeneno.
    ''' </summary>
    Public ReadOnly Property Zmeneno() As DateTime
        Get
            Return CType(Me("Zmeneno"), DateTime)
        End Get
    End Property
    <PopisParametru(102)>
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            ' Unlike Uzivatel, there is no Nothing check: the Zmenil column is converted to Short
            ' and looked up directly.
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CType(Me("Zmenil"), Short))
        End Get
    End Property
    ''' <summary>
    ''' Maps IDProvozy to Provoz and IDUzivatele to Uzivatel. Other names, such as Zmenil, map to
    ''' themselves.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDProvozy"
                Return New String() {"Provoz"}
            Case "IDUzivatele"
                Return New String() {"Uzivatel"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

End Class
''' <summary>
''' Collection of clsUzivatelOmezeniProvozu rows from a DataTable, keyed by Short like its ID.
''' </summary>
Public Class colUzivateleOmezeniProvozu
    Inherits TableBasedCollection(Of clsUzivatelOmezeniProvozu, Short)
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
