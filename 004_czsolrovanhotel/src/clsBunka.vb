' Represents one row of the Bunky table on the Hotel connection as an object whose properties read
' and write named columns of that row through the base class indexer. GetLoadParams builds the
' table and load settings and then hands them to UpravLoadParams, so the shared collection starts
' from every row. Rooms are reached through a view collection that is created on first use. The
' name has a 50-character limit, which MaximalniDelka reports and the Nazev setter enforces.
Imports cz.solrovan.common
Imports cz.solrovan.sys


Public Class clsBunka
    Inherits DataRowBasedObject


#Region "Instance"
    ''' <summary>
    ''' Called last in GetLoadParams, so its values replace the defaults set there:
    ''' LargeOnDemandUpdateIfPossible becomes SmallStatic, and the empty TOP 0 query becomes one
    ''' that returns every row.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Bunky"
    End Sub
#End Region
#Region "1:N - 1a"
    Public ReadOnly Property Pokoje As vcolPokoje
        Get
            ' An unsaved object has no rooms, so Nothing is returned; otherwise the view is built
            ' once and reused on later reads.
            If IsNew Then Return Nothing
            If mPokoje Is Nothing Then mPokoje = New vcolPokoje(Me)
            Return mPokoje
        End Get
    End Property

    Private mPokoje As vcolPokoje
#End Region
#Region "Pomocné vlastnosti"
    Public Property NazevBunkyProDialog As String
        Get
            Return Nazev
        End Get
        Set(ByVal value As String)
            ' Unlike Nazev, this setter saves the object at once, so skipping an unchanged value
            ' avoids a needless save.
            If Nazev = value Then Exit Property
            Nazev = value
            SaveMe()
        End Set
    End Property

    Public Overrides ReadOnly Property ToStringP As String
        Get
            If IsNew Then Return GRS(3877)
            Return IIf(String.IsNullOrEmpty(Nazev), "", Nazev)
        End Get
    End Property

#End Region

#Region "Maximální délka a povinné položky"
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property Nazev As Integer
            Get
                Return 50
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
        cParams.LoadCommandForAllMembers = "SELECT * FROM Bunky WHERE 1=1"
        cParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Bunky"
        cParams.PrimaryKeyNameForQuery = "ID"
        cParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        cParams.ConnectionName = "Hotel"
        cParams.TableName = "Bunky"
        cParams.HasValue = True
        cParams.HasColumnZmenil = True
        cParams.HasColumnZmeneno = True

        cParams.CollectionName = "colBunky"
        UpravLoadParams(cParams)

        Return cParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property ID As Short
        Get
            Return Me("ID")
        End Get
    End Property

    Public Property IgnorovatPohlavi As Boolean
        Get
            Return Me("IgnorovatPohlavi")
        End Get
        Set(ByVal value As Boolean)
            If MenimHodnotuPropertky("IgnorovatPohlavi", value) Then Me("IgnorovatPohlavi") = value
        End Set
    End Property

    Public Property Nazev As String
        Get
            Return Me("Nazev")
        End Get
        Set(ByVal Value As String)
            ' The check receives the untrimmed value; a 60-character name is stored as its first
            ' 50 characters, while Nothing is stored as is.
            If MenimHodnotuPropertky("Nazev", Value) Then
                If Value IsNot Nothing Then Value = Left(Value, 50)
                Me("Nazev") = Value
            End If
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



End Class
