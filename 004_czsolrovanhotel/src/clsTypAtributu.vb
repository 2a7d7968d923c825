Imports cz.solrovan.common
Imports cz.solrovan.sys

''' <summary>
''' Attribute type catalogue row on table TypyAtributu. Nazev is required and capped at 50
''' characters. Cancelled rows stay in the table and are left out of the view filtered on Zruseno IS
''' NULL.
''' </summary>
Public Class clsTypAtributu
    Inherits cz.solrovan.common.DataRowBasedObject

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
        ' Replaces the LargeOnDemandUpdateIfPossible value set in GetLoadParams, so the shared table is handled as
        ' static data.
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic

        ' Loads every row at start. It replaces the TOP 0 command from GetLoadParams, which
        ' returns only the column layout.
        LoadParams.LoadCommandForInitialLoad = "SELECT * " & _
        "FROM TypyAtributu"
    End Sub


    Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
        Return New String() {"Nazev"}
    End Function


    Public Overrides ReadOnly Property ToStringP() As String
        Get
            If Me.IsNew Then
                ' A new row has no name yet, so a fixed resource text is shown instead.
                Return GRS(3638)
            Else
                Return Me.Nazev
            End If
        End Get
    End Property

    ' Shared velky kousek si pujcim primo z NoRelo clsNorelo
    Private Shared ReadOnly mDelky As DelkyRetezcu = New DelkyRetezcu

    ''' <summary>
    ''' The defaults must be set before UpravLoadParams runs. The call comes last so that the values
    ''' it sets win.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        ' Kod shodny pro naplneni hodnotami v konstruktoru

        Dim LoadParams As New LoadParams

        ' WHERE 1=1 keeps a WHERE clause in place, so any condition appended to this text must
        ' begin with AND.
        LoadParams.LoadCommandForAllMembers = "SELECT * " & _
        "FROM TypyAtributu WHERE 1=1"

        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * " & _
        "FROM TypyAtributu"

        LoadParams.PrimaryKeyNameForQuery = "ID" ' Nebo jiny nazev sloupce
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible

        LoadParams.ConnectionName = "Hotel"
        LoadParams.TableName = "TypyAtributu"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True
        LoadParams.CollectionName = "colTypyAtributu"

        ' Maly kousek kodu ziskaneho z nastroje
        UpravLoadParams(LoadParams)

        Return LoadParams
    End Function


    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        ' Pokud tu náhodou nebudou žádné parametry a přesto napíšu New(),
        ' Intellisense se mi znovu zmate a říkne, že existuje jen konstruktory bez
        ' parametrů a proto už nabízet konstruktor s parametry nebude. Tato vlastnost
        ' neexistuje v C#, kde Intellisense nabízí prostě vše, včetně parametrizovaných
        ' konstruktorů, i když si jimi namotám nohy.

        MyBase.New()
    End Sub


    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property


    Public ReadOnly Property ID() As Short
        Get
            ' Short matches the key type of colTypyAtributu and vcolTypyAtributu.
            Return Me("ID")
        End Get
    End Property

    <PopisParametru(1430)> _
    Public Property UzivatelZrusil() As cz.solrovan.sys.clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing

            Return colUzivatele.GetItem(Me("IDUzivateleZrusil"))

        End Get
        Set(ByVal Value As cz.solrovan.sys.clsUzivatel)
            If Value Is Nothing Then
                ' Clearing writes DBNull.Value, so the column becomes a database null.
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = Value.ID
            End If
        End Set
    End Property

    Public Property Nazev() As String
        Get
            Return Me("Nazev")
        End Get
        Set(ByVal Value As String)
            ' The change check sees the value before it is cut by Left.
            If Me.MenimHodnotuPropertky("Nazev", Value) = False Then Exit Property

            ' Must match DelkyRetezcu.Nazev. A 60-character name is stored as its first 50
            ' characters. The Nothing check keeps a null name from reaching Left.
            If Value IsNot Nothing Then Value = Left(Value, 50)

            Me("Nazev") = Value
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property

    <PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As cz.solrovan.sys.clsUzivatel
        Get
            Return colUzivatele.GetItem(Me("Zmenil"))
        End Get
    End Property


    Public Property Zruseno() As Nullable(Of Date)
        Get
            Return Me("Zruseno")
        End Get
        Set(ByVal Value As Nullable(Of Date))
            If Me.MenimHodnotuPropertky("Zruseno", Value) = False Then Exit Property

            Me("Zruseno") = Value
        End Set
    End Property


    ''' <summary>
    ''' Only a column whose property has a different name needs a case here. Every other column maps
    ''' to the property of the same name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDUzivateleZrusil"
                Return {"UzivatelZrusil"}

            Case Else
                Return {ColumnName}
        End Select
    End Function


    Public Class DelkyRetezcu
        Friend Sub New()
            ' Nechceme můct vytvořit
        End Sub


        Public ReadOnly Property Nazev() As Integer
            Get
                ' Must match the Left(Value, 50) in the Nazev setter.
                Return 50
            End Get
        End Property
    End Class

End Class

Public Class colTypyAtributu
    Inherits cz.solrovan.common.TableBasedCollection(Of clsTypAtributu, Short)

    ''' <summary>
    ''' Built once, when the class is first used. DejTypyAtributu returns this same instance on
    ''' every call.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As New colTypyAtributu(SharedDataTable)


    Public Shared Function DejTypyAtributu() As colTypyAtributu
        Return mMyCollection
    End Function


    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class


Public Class vcolTypyAtributu
    Inherits cz.solrovan.common.ViewBasedCollection(Of clsTypAtributu, Short)

    Friend Sub New(ByVal RowFiltr As String, ByVal Sort As String)
        MyBase.New(RowFiltr, Sort)
    End Sub

    ''' <summary>
    ''' Vrací čitelné NEznovunačitelné kolekce, které je pak nutné zahodit. Jednodušší než mít nějakou vlastní definici v
    ''' uživatelovi nebo jinde.
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function DejPlatneTypyAtributu() As vcolTypyAtributu
        ' In design mode this returns Nothing before the Static view is ever created.
        If clsJadroISKAM.GetJadro.DesignMode Then Return Nothing

        ' Created on the first call outside design mode and shared by all later callers. It holds
        ' only rows with no Zruseno, ordered by Nazev.
        Static Kolekce As vcolTypyAtributu = New vcolTypyAtributu("Zruseno IS NULL", "Nazev")

        Return Kolekce
    End Function

End Class
