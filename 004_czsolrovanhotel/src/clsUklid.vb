''' <summary>
''' Wraps one row of the Uklidy table on the "Hotel" connection. Plain properties read and write
''' columns by name through Item. The reference properties keep only an ID column and resolve it
''' through the shared TableBasedCollection of the target type. TranslateColumnNameToProperty maps
''' those ID columns back to their property names. GetLoadParams configures how the colUklidy
''' collection loads and caches rows. Instances are meant to come from the collection's GetItem, not
''' from the constructor.
''' </summary>
Public Class clsUklid
    Inherits common.DataRowBasedObject

    ''' <summary>
    ''' Shared by all instances and exposed through MaximalniDelka.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    Protected Overrides Function GetLoadParams() As LoadParams
        Dim Params As LoadParams
        Params.LoadCommandForAllMembers = "SELECT * FROM Uklidy WHERE 1=1"
        ' Not run under SmallWithTimestampNoUpdates: its first load is the query above with AND
        ' 0=1, which gets the schema without reading any cleanings. GetItem loads them one by one.
        Params.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Uklidy"
        Params.PrimaryKeyNameForQuery = "ID"
        Params.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        Params.ConnectionName = "Hotel"
        Params.TableName = "Uklidy"
        Params.HasValue = True
        Params.HasColumnZmenil = False
        Params.HasColumnZmeneno = False
        Params.CollectionName = "colUklidy"
        ' Called last, after every field above is set.
        UpravLoadParams(Params)
        Return Params
    End Function

    ''' <summary>
    ''' The attribute makes the compiler warn on direct calls, while the public parameterless
    ''' constructor stays available to the collection.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    ''' <summary>
    ''' Datum uklizeni
    ''' </summary>
    Public Property Datum As Date
        Get
            Return Me.Item("Datum")
        End Get
        Set(Value As Date)
            ' When MenimHodnotuPropertky returns False, the column keeps its current value.
            If Not Me.MenimHodnotuPropertky("Datum", Value) Then Return

            Me.Item("Datum") = Value
        End Set
    End Property

    ''' <summary>
    ''' ID záznamu
    ''' </summary>
    Public ReadOnly Property ID As Integer
        Get
            Return Me.Item("ID")
        End Get
    End Property

    ''' <summary>
    ''' Pokoj k vyčištění
    ''' </summary>
    Public Property Pokoj As clsPokoj
        Get
            ' The stored ID is converted to Integer to match the key type of the clsPokoj
            ' collection.
            If Me.Item("IDPokoje") Is Nothing Then Return Nothing

            Return common.TableBasedCollection(Of clsPokoj, Integer).GetItem(CInt(Me.Item("IDPokoje")))
        End Get
        Set(Value As clsPokoj)
            ' This setter, unlike Datum, Poznamka and Provedeno, writes the column without calling
            ' MenimHodnotuPropertky.
            If Value Is Nothing Then
                Me.Item("IDPokoje") = DBNull.Value
            Else
                Me.Item("IDPokoje") = Value.ID
            End If
        End Set
    End Property

    ''' <summary>
    ''' Typ úklidu - celý pokoj, poschodí, apod
    ''' </summary>
    Public Property TypUklidu As clsTypUklidu
        Get
            If Me.Item("IDTypyUklidu") Is Nothing Then Return Nothing

            ' The clsTypUklidu collection is keyed by Short, so CShort is used; an ID outside the
            ' Short range makes CShort throw OverflowException.
            Return common.TableBasedCollection(Of clsTypUklidu, Short).GetItem(CShort(Me.Item("IDTypyUklidu")))
        End Get
        Set(Value As clsTypUklidu)
            If Value Is Nothing Then
                Me.Item("IDTypyUklidu") = DBNull.Value
            Else
                Me.Item("IDTypyUklidu") = Value.ID
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uživatel, který úklid provedl
    ''' </summary>
    <cz.solrovan.common.PopisParametru(1052)>
    Public Property UzivatelProvedl As sys.clsUzivatel
        Get
            If Me.Item("IDUzivateleProvedl") Is Nothing Then Return Nothing

            ' The user collection is also keyed by Short, so the same conversion and range apply.
            Return common.TableBasedCollection(Of sys.clsUzivatel, Short).GetItem(CShort(Me.Item("IDUzivateleProvedl")))
        End Get
        Set(Value As sys.clsUzivatel)
            If Value Is Nothing Then
                Me.Item("IDUzivateleProvedl") = DBNull.Value
            Else
                Me.Item("IDUzivateleProvedl") = Value.ID
            End If
        End Set
    End Property

    ''' <summary>
    ''' Poznámka k úklidu
    ''' </summary>
    Public Property Poznamka As String
        Get
            Return Me.Item("Poznamka")
        End Get
        Set(Value As String)
            If Not Me.MenimHodnotuPropertky("Poznamka", Value) Then Return

            ' The change check above runs on the untruncated text. A 350-character note is then
            ' stored as its first 300 characters.
            If Value IsNot Nothing Then Value = Left(Value, 300)

            Me.Item("Poznamka") = Value
        End Set
    End Property

    ''' <summary>
    ''' Datum provedení úklidu
    ''' </summary>
    Public Property Provedeno As Date?
        Get
            Return Me.Item("Provedeno")
        End Get
        Set(Value As Date?)
            If Not Me.MenimHodnotuPropertky("Provedeno", Value) Then Return

            Me.Item("Provedeno") = Value
        End Set
    End Property

    ''' <summary>
    ''' Přeloží název sloupce na název property.
    ''' Návratovou hodnotou je pole, jelikož název sloupce může odkazovat na komplexní property.
    ''' </summary>
    ''' <param name="ColumnName">Název sloupce</param>
    ''' <returns>Pole názvu(ů) property</returns>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        ' Each of the three ID columns maps to its reference property. Any other column maps to
        ' itself, so "Datum" gives {"Datum"}.
        Select Case ColumnName
            Case "IDPokoje"
                Return {"Pokoj"}
            Case "IDTypyUklidu"
                Return {"TypUklidu"}
            Case "IDUzivateleProvedl"
                Return {"UzivatelProvedl"}
            Case Else
                Return {ColumnName}
        End Select
    End Function

    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property Poznamka As Integer
            Get
                ' Hardcoded separately from Left(Value, 300) in the Poznamka setter, so both must
                ' change together.
                Return 300
            End Get
        End Property
    End Class
End Class
