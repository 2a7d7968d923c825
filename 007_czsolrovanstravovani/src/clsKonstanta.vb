' Represents one named decimal constant from the Konstanty table of the Stravovani database.
' GetLoadParams fills in the generated defaults and then lets UpravLoadParams switch the
' collection to on-demand loading, with an initial query limited to rows that are not cancelled.
' Nazev is capped at the length published through MaximalniDelka, and ToStringP supplies the
' display text.
Imports cz.solrovan.common

Public Class clsKonstanta
    Inherits cz.solrovan.common.DataRowBasedObject

    ''' <summary>
    ''' Replaces the generated LargeLoadInAdvance setting. It also swaps the empty TOP 0 initial
    ''' query for one that reads every row whose Zruseno is empty.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        MyBase.UpravLoadParams(LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Konstanty WHERE Zruseno IS NULL"
    End Sub

    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' When IsNew is True, a fixed text from Roos.GRS is shown; otherwise the display text
            ' is the name.
            If IsNew Then Return Roos.GRS(4236)
            Return Me.Nazev
        End Get
    End Property

    ''' <summary>
    ''' One shared DelkyRetezcu instance serves every constant, since the limits do not depend on
    ''' the row.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    Protected Overrides Function GetLoadParams() As LoadParams
        Dim pGeneratedLoadParams As New LoadParams
        With pGeneratedLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM Konstanty WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Konstanty"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadInAdvance
            .ConnectionName = "Stravovani"
            .TableName = "Konstanty"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colKonstanty"
        End With
        UpravLoadParams(pGeneratedLoadParams)
        Return pGeneratedLoadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    ''' <summary>
    ''' Lists maximum string lengths. The Friend constructor keeps creation inside this assembly,
    ''' where mDelky is the instance handed out.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Nazev As Integer
            Get
                ' Matches the 20-character cut applied in the Nazev setter.
                Return 20
            End Get
        End Property
    End Class


    Public Property Hodnota() As Decimal
        Get
            Return Me.Item("Hodnota")
        End Get
        Set(ByVal pValue As Decimal)
            If Me.MenimHodnotuPropertky("Hodnota", pValue) Then Me.Item("Hodnota") = pValue
        End Set
    End Property

    ''' <summary>
    ''' Constants are keyed by Short, matching the key type of colKonstanty.
    ''' </summary>
    Public ReadOnly Property ID() As Short
        Get
            Return CShort(Me.Item("ID"))
        End Get
    End Property

    <PopisParametru(1430)> Public Property UzivatelZrusil() As sys.clsUzivatel
        Get
            If Me.Item("IDUzivateleZrusil") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of sys.clsUzivatel, Short).GetItem(CShort(Me.Item("IDUzivateleZrusil")))
        End Get
        Set(ByVal value As sys.clsUzivatel)
            If value Is Nothing Then
                Me.Item("IDUzivateleZrusil") = DBNull.Value
            Else
                Me.Item("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    Public Property Nazev() As String
        Get
            Return CStr(Me.Item("Nazev"))
        End Get
        Set(ByVal pValue As String)
            ' The change check uses the untruncated value, and only then is the text cut to 20
            ' characters. A 25-character name is stored as its first 20, and Nothing is written
            ' unchanged.
            If Me.MenimHodnotuPropertky("Nazev", pValue) Then
                If pValue IsNot Nothing Then
                    pValue = Left(pValue, 20)
                End If
                Me.Item("Nazev") = pValue
            End If
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return CDate(Me.Item("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)> Public ReadOnly Property Zmenil() As sys.clsUzivatel
        Get
            Return TableBasedCollection(Of sys.clsUzivatel, Short).GetItem(CShort(Me.Item("Zmenil")))
        End Get
    End Property

    Public Property Zruseno() As Nullable(Of Date)
        Get
            Return Me.Item("Zruseno")
        End Get
        Set(ByVal pValue As Nullable(Of Date))
            If Me.MenimHodnotuPropertky("Zruseno", pValue) Then Me.Item("Zruseno") = pValue
        End Set
    End Property

    ''' <summary>
    ''' Only IDUzivateleZrusil is renamed; every other column already matches its property name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDUzivateleZrusil"
                Return {"UzivatelZrusil"}
            Case Else
                Return {ColumnName}
        End Select
    End Function


End Class
