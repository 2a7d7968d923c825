' Wraps one row of the LOCStravenky table, read over the Local connection, and exposes it through
' IProduktStravenka. GetLoadParams builds the load settings for the shared collection and passes
' them to UpravLoadParams for the final values. Zkratka and Nazev read and write row columns and
' cut the text to the lengths that DelkyRetezcu reports. Barva is kept in a field, and the two
' flags are fixed. A Nazev change is forwarded to NazevProTS, which returns Nazev.
Imports cz.solrovan.common
Public Class clsLOCStravenka
    Inherits DataRowBasedObject
    Implements IProduktStravenka

    ''' <summary>
    ''' GetLoadParams calls this last, so these values win. The shared load type becomes
    ''' SmallStatic, and the initial load reads every row instead of the empty TOP 0 schema.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic

        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM LOCStravenky WHERE 1=1"
    End Sub
    ''' <summary>
    ''' Kept only in this instance, not in a row column, so every new object starts at 0 and the
    ''' value is not part of what the table loads.
    ''' </summary>
    Private mBarva As Integer = 0
    Public Property Barva As Integer Implements IProduktStravenka.Barva
        Get
            Return mBarva
        End Get
        Set(value As Integer)
            mBarva = value
        End Set
    End Property

    Public ReadOnly Property NazevProTS As String Implements IProduktStravenka.NazevProTS
        Get
            Return Nazev
        End Get
    End Property

    ''' <summary>
    ''' Always reports True, and the setter discards its value, so assigning False through the
    ''' interface has no effect.
    ''' </summary>
    Public Property JePovolen() As Boolean Implements IProduktStravenka.JePovolen
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' Fixed True, as JePovolen is, with a setter that ignores its argument.
    ''' </summary>
    Public Property JeZobrazovano() As Boolean Implements IProduktStravenka.JeZobrazovano
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
        MyBase.OnPropertyChanged(PropertyName)
        'Pokud se změní název, vyvolá se událost i pro IProduktStravenka.NazevProTS
        Select Case PropertyName
            Case "Nazev"
                OnPropertyChanged("NazevProTS")
        End Select
    End Sub


    ''' <summary>
    ''' One DelkyRetezcu instance is shared by every object, and MaximalniDelka hands it out.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LoadParams As New DataRowBasedObject.LoadParams
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM LOCStravenky WHERE 1=1"
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCStravenky"
        LoadParams.PrimaryKeyNameForQuery = "ID"
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance
        LoadParams.ConnectionName = "Local"
        LoadParams.TableName = "LOCStravenky"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = False
        LoadParams.HasColumnZmeneno = False
        LoadParams.CollectionName = "colLOCStravenky"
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

    Public Property Zkratka() As String
        Get
            Return Me.Item("Zkratka")
        End Get
        Set(ByVal value As String)
            ' Left keeps at most 5 characters, which matches DelkyRetezcu.Zkratka: "ABCDEFG" is
            ' stored as "ABCDE", and shorter text is unchanged. Nothing skips the cut and is
            ' written as it is.
            If value IsNot Nothing Then value = Left(value, 5)
            Me.Item("Zkratka") = value
        End Set
    End Property

    Public Property Nazev() As String
        Get
            Return Me.Item("Nazev")
        End Get
        Set(ByVal value As String)
            ' The same cut applies at 64 characters, which matches DelkyRetezcu.Nazev, so a
            ' 70-character name loses its last 6.
            If value IsNot Nothing Then value = Left(value, 64)
            Me.Item("Nazev") = value
        End Set
    End Property

    Public Property Hodnota() As Decimal
        Get
            Return Me.Item("Hodnota")
        End Get
        Set(ByVal value As Decimal)
            Me.Item("Hodnota") = value
        End Set
    End Property


    Public Class DelkyRetezcu
        ''' <summary>
        ''' The constructor is Friend, so code outside this assembly cannot create its own instance
        ''' and reaches the limits only through MaximalniDelka.
        ''' </summary>
        Friend Sub New()
        End Sub

        Public ReadOnly Property Zkratka() As Int32
            Get
                Return 5
            End Get
        End Property

        Public ReadOnly Property Nazev() As Int32
            Get
                Return 64
            End Get
        End Property

    End Class

End Class
