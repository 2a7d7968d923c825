' Maps a row of the CenyLuzek table to a bed price that belongs to one room price and is
' identified by bed type and, for one type, a count. The bed type is held in a one-character
' column and converted to and from the TypyLuzek enumeration by character code. TypyLuzekPopis
' derives a readable description from the list in colTypyLuzek. Load settings follow the same
' pattern as the other row objects, with UpravLoadParams applied last.
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports System.Collections.ObjectModel

Public Class clsCenaLuzka
    Inherits DataRowBasedObject

#Region "Výchozí instance objektu"
    ''' <summary>
    ''' Replaces the defaults from GetLoadParams so the whole table is read in advance rather than
    ''' starting empty.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadInAdvance
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM CenyLuzek WHERE 1=1 "
    End Sub
#End Region

#Region "Maximální délka a povinné položky"
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Width of the bed-type column: the value is the single character that Chr produces in the
        ''' IDkTypyLuzek setter.
        ''' </summary>
        Public ReadOnly Property IDkTypyLuzek As Integer
            Get
                Return 1
            End Get
        End Property
    End Class
    Private Shared ReadOnly mDelky As New DelkyRetezcu()

    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

#End Region


    Protected Overrides Function GetLoadParams() As LoadParams
        Dim cParams As New LoadParams
        cParams.LoadCommandForAllMembers = "SELECT * FROM CenyLuzek WHERE 1=1"
        cParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM CenyLuzek"
        cParams.PrimaryKeyNameForQuery = "ID"
        cParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        cParams.ConnectionName = "Hotel"
        cParams.TableName = "CenyLuzek"
        cParams.HasValue = True
        cParams.HasColumnZmenil = True
        cParams.HasColumnZmeneno = True

        cParams.CollectionName = "colCenyLuzek"
        UpravLoadParams(cParams)

        Return cParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Property Cena As Decimal
        Get
            Return Me("Cena")
        End Get
        Set(ByVal Value As Decimal)
            If MenimHodnotuPropertky("Cena", Value) Then Me("Cena") = Value
        End Set
    End Property

    Public ReadOnly Property ID As Integer
        Get
            Return Me("ID")
        End Get
    End Property

    Public Property CenaPokoje As clsCenaPokoje
        Get
            ' An empty room-price key returns Nothing; otherwise the room price is looked up by ID
            ' in its Integer-keyed collection.
            If Me("IDCenyPokoju") Is Nothing Then Return Nothing
            Return cz.solrovan.common.TableBasedCollection(Of clsCenaPokoje, Integer).GetItem(Me("IDCenyPokoju"))
        End Get
        Set(ByVal value As clsCenaPokoje)
            If value Is Nothing Then
                Me("IDCenyPokoju") = DBNull.Value
            Else
                Me("IDCenyPokoju") = value.ID
            End If
        End Set
    End Property

    Public ReadOnly Property kTypyLuzek As ReadOnlyCollection(Of clsPopisEnumu(Of TypyLuzek))
        Get
            Return colTypyLuzek.DejKolekci
        End Get
    End Property

    Public Property IDkTypyLuzek As TypyLuzek
        Get
            ' The stored character is turned back into the enum by its code, so a column value of
            ' "S" reads as 83. The setter does the reverse with Chr and writes without the
            ' MenimHodnotuPropertky check.
            Return Asc(Me("IDkTypyLuzek"))
        End Get
        Set(ByVal Value As TypyLuzek)
            Me("IDkTypyLuzek") = Chr(Value)
        End Set
    End Property

    Public Property Pocet As Nullable(Of Byte)
        Get
            Return Me("Pocet")
        End Get
        Set(ByVal Value As Nullable(Of Byte))
            If MenimHodnotuPropertky("Pocet", Value) Then Me("Pocet") = Value
        End Set
    End Property

    Public ReadOnly Property Zmeneno As DateTime
        Get
            Return Me("Zmeneno")
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return cz.solrovan.common.TableBasedCollection(Of clsUzivatel, Short).GetItem(Me("Zmenil"))
        End Get
    End Property

    Public ReadOnly Property TypyLuzekPopis As String
        Get
            ' SingleOrDefault yields Nothing when the current type is not in the list, which gives
            ' an empty description. It throws if two entries share the ID.
            Dim typ = kTypyLuzek.SingleOrDefault(Function(f) f.ID = IDkTypyLuzek)
            If typ IsNot Nothing Then
                Return typ.Popis
            Else
                Return ""
            End If
        End Get
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDCenyPokoju" : Return New String() {"CenaPokoje"}
            ' The description is derived from this column, so both properties are reported for it.
            ' IDCenyPokoju maps to CenaPokoje, and all other columns keep their names.
            Case "IDkTypyLuzek" : Return New String() {"IDkTypyLuzek", "TypyLuzekPopis"}
            Case Else : Return New String() {ColumnName}
        End Select
    End Function
End Class
