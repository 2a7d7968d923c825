' Maps a row of the CenyAtributuPokoju table to an object that pairs a price with an attribute
' type, a person type, a start date and the users who entered and cancelled it. Foreign-key
' columns are exposed as objects looked up in their shared collections.
' TranslateColumnNameToProperty ties each such column back to its property name. A row whose
' Zruseno is empty counts as active: the initial load and the lookups in colCenyAtributuPokoju and
' vcolCenyAtributuPokoju skip rows where it is set.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsCenaAtributuPokoje
    Inherits DataRowBasedObject

#Region "Výchozí instance objektu"
    ''' <summary>
    ''' Runs at the end of GetLoadParams and overrides its load type and initial query, so every row
    ''' with an empty Zruseno is loaded in advance instead of none.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadInAdvance
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM CenyAtributuPokoju WHERE Zruseno IS NULL"
    End Sub

#End Region

    Protected Overrides Function GetLoadParams() As LoadParams
        Dim cParams As New LoadParams
        cParams.LoadCommandForAllMembers = "SELECT * FROM CenyAtributuPokoju WHERE 1=1"
        cParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM CenyAtributuPokoju"
        cParams.PrimaryKeyNameForQuery = "ID"
        cParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        cParams.ConnectionName = "Hotel"
        cParams.TableName = "CenyAtributuPokoju"
        cParams.HasValue = True
        cParams.HasColumnZmenil = True
        cParams.HasColumnZmeneno = True

        cParams.CollectionName = "colCenyAtributuPokoju"
        UpravLoadParams(cParams)

        Return cParams
    End Function

#Region "Konstruktory"
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Vlastnost"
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

    Public Property TypAtributu As clsTypAtributu
        Get
            ' An empty key yields Nothing instead of a lookup; otherwise the attribute type is
            ' taken from its shared collection by the stored ID.
            If Me("IDTypyAtributu") Is Nothing Then Return Nothing
            Return colTypyAtributu.GetItem(Me("IDTypyAtributu"))
        End Get
        Set(ByVal value As clsTypAtributu)
            ' Nothing clears the key to DBNull. Unlike the plain value properties, the key is
            ' written directly without going through MenimHodnotuPropertky.
            If value Is Nothing Then
                Me("IDTypyAtributu") = DBNull.Value
            Else
                Me("IDTypyAtributu") = value.ID
            End If
        End Set
    End Property

    Public Property TypOsoby As clsTypOsoby
        Get
            If Me("IDTypyOsob") Is Nothing Then Return Nothing
            Return colTypyOsob.GetItem(Me("IDTypyOsob"))
        End Get
        Set(ByVal value As clsTypOsoby)
            If value Is Nothing Then
                Me("IDTypyOsob") = DBNull.Value
            Else
                Me("IDTypyOsob") = value.ID
            End If
        End Set
    End Property

    Public Property UzivatelZadal As clsUzivatel
        Get
            If Me("IDUzivateleZadal") Is Nothing Then Return Nothing
            Return colUzivatele.GetItem(Me("IDUzivateleZadal"))
        End Get
        Set(ByVal value As clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZadal") = DBNull.Value
            Else
                Me("IDUzivateleZadal") = value.ID
            End If
        End Set
    End Property

    Public Property UzivatelZrusil As clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing
            Return colUzivatele.GetItem(Me("IDUzivateleZrusil"))
        End Get
        Set(ByVal value As clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    ''' <summary>
    ''' DejCenuAtributuPokoje picks the active row with the latest Zacatek that is not after the
    ''' requested date.
    ''' </summary>
    Public Property Zacatek As DateTime
        Get
            Return Me("Zacatek")
        End Get
        Set(ByVal Value As DateTime)
            If MenimHodnotuPropertky("Zacatek", Value) Then Me("Zacatek") = Value
        End Set
    End Property

    Public Property Zadano As DateTime
        Get
            Return Me("Zadano")
        End Get
        Set(ByVal Value As DateTime)
            If MenimHodnotuPropertky("Zadano", Value) Then Me("Zadano") = Value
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

    ''' <summary>
    ''' Nullable so that an active row can keep the column empty; setting a value removes the row
    ''' from every filter that requires Zruseno IS NULL.
    ''' </summary>
    Public Property Zruseno As Date?
        Get
            Return Me("Zruseno")
        End Get
        Set(ByVal Value As Date?)
            If MenimHodnotuPropertky("Zruseno", Value) Then Me("Zruseno") = Value
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Gives the property names that correspond to a column. Each foreign-key column maps to the
    ''' object property built from it, so IDTypyOsob yields TypOsoby. Any other column returns its
    ''' own name, because its property has the same name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDTypyAtributu" : Return New String() {"TypAtributu"}
            Case "IDTypyOsob" : Return New String() {"TypOsoby"}
            Case "IDUzivateleZadal" : Return New String() {"UzivatelZadal"}
            Case "IDUzivateleZrusil" : Return New String() {"UzivatelZrusil"}
            Case Else : Return New String() {ColumnName}
        End Select
    End Function


End Class
