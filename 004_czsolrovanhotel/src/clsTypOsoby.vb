' Maps rows of the TypyOsob table in the Hotel connection onto clsTypOsoby objects and offers
' several collections over them. GetLoadParams fills default load settings and then calls
' UpravLoadParams, which makes the shared data SmallStatic and loads the whole table, ordered by
' Nazev, at start-up. Plain properties read and write same-named columns, while
' KategorieTypuOsoby, Zdroj and UzivatelZrusil turn stored IDs into objects through their
' collections. colTypyOsob gives one shared instance over SharedDataTable, sorted by Zkratka, plus
' fresh collections built per call, one from a query on dbo.KdoMuzeNaTypPokoje for a room type and
' date range.
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports System.Text

Public Class clsTypOsoby

    Inherits DataRowBasedObject

    ' Musí mít parametr LoadParams jako ByRef, protože jinak se jeho změny neprojeví mimo proceduru
    ' UpravLoadParams. Funguje to ale i bez "Overrides".

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        ' Because GetLoadParams calls this after setting its defaults, these values replace
        ' LargeOnDemandUpdateIfPossible and the TOP 0 start-up query, and the full table arrives
        ' already ordered by Nazev.
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        LoadParams.LoadCommandForInitialLoad = "SELECT * " & _
         "FROM TypyOsob ORDER BY Nazev"
    End Sub

    Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
        ' Zdroj is listed alongside the two text properties; its column IDZdroje is reported under
        ' the Zdroj name by TranslateColumnNameToProperty.
        Return New String() {"Nazev", "Zkratka", "Zdroj"}
    End Function

    Public Sub ObnovMe()
        ' Hands this object to HotelDB.ObnovZrusenyTypOsoby and does nothing else itself.
        HotelDB.ObnovZrusenyTypOsoby(Me)
    End Sub

    Public Overrides ReadOnly Property ToStringP() As String
        Get
            If Me.IsNew Then
                Return GRS(3640)
            Else
                Return Me.Nazev
            End If
        End Get
    End Property

    ' Shared velky kousek si pujcim primo z NoRelo clsNorelo
    Private Shared ReadOnly mDelky As DelkyRetezcu = New DelkyRetezcu

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        ' Kod shodny pro naplneni hodnotami v konstruktoru

        Dim LoadParams As New LoadParams

        LoadParams.LoadCommandForAllMembers = "SELECT * " & _
        "FROM TypyOsob WHERE 1=1"

        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * " & _
         "FROM TypyOsob"

        LoadParams.PrimaryKeyNameForQuery = "ID" ' Nebo jiny nazev sloupce
        ' Default only: UpravLoadParams, called below, replaces this load type and the TOP 0
        ' start-up query, so it must stay after these assignments.
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible

        LoadParams.ConnectionName = "Hotel"
        LoadParams.TableName = "TypyOsob"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True
        LoadParams.CollectionName = "colTypyOsob"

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

    Public Property AutomatickaVyuctovani() As Boolean
        Get
            Return Me("AutomatickaVyuctovani")
        End Get
        Set(ByVal Value As Boolean)
            If Me.MenimHodnotuPropertky("AutomatickaVyuctovani", Value) = False Then Exit Property

            Me("AutomatickaVyuctovani") = Value
        End Set
    End Property

    Public ReadOnly Property ID() As Short
        Get
            Return Me("ID")
        End Get
    End Property

    Public Property KategorieTypuOsoby() As clsKategorieTypuOsoby
        Get
            ' An empty category column gives Nothing; otherwise the stored ID is looked up through
            ' colKategorieTypuOsob.GetItem.
            If Me("IDKategorieTypuOsob") Is Nothing Then Return Nothing

            Return colKategorieTypuOsob.GetItem(Me("IDKategorieTypuOsob"))
        End Get
        Set(ByVal Value As clsKategorieTypuOsoby)
            ' Nothing clears the category with DBNull.Value; any other category stores only its
            ' ID.
            If Value Is Nothing Then
                Me("IDKategorieTypuOsob") = DBNull.Value
            Else
                Me("IDKategorieTypuOsob") = Value.ID
            End If
        End Set
    End Property

    <PopisParametru(1430)> _
    Public Property UzivatelZrusil() As cz.solrovan.sys.clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing

            Return colUzivatele.GetItem(Me("IDUzivateleZrusil"))

        End Get
        Set(ByVal Value As cz.solrovan.sys.clsUzivatel)
            If Value Is Nothing Then
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = Value.ID
            End If
        End Set
    End Property


    Public Property Zdroj() As cz.solrovan.sys.clsZdroj
        Get
            ' The IDZdroje column holds the key, and colZdroje.GetItem turns it into the source
            ' object; an empty column gives Nothing.
            If Me("IDZdroje") Is Nothing Then Return Nothing

            Return colZdroje.GetItem(Me("IDZdroje"))
        End Get
        Set(ByVal Value As cz.solrovan.sys.clsZdroj)
            If Value Is Nothing Then
                Me("IDZdroje") = DBNull.Value
            Else
                Me("IDZdroje") = Value.ID
            End If
        End Set
    End Property

    Public Property Kauce() As Nullable(Of Decimal)
        Get
            Return Me("Kauce")
        End Get
        Set(ByVal Value As Nullable(Of Decimal))
            ' The value may be Nothing; like the other setters it passes MenimHodnotuPropertky and
            ' is then written unchanged.
            If Me.MenimHodnotuPropertky("Kauce", Value) = False Then Exit Property

            Me("Kauce") = Value
        End Set
    End Property

    Public Property MesicniCeny() As Boolean
        Get
            Return Me("MesicniCeny")
        End Get
        Set(ByVal Value As Boolean)
            If Me.MenimHodnotuPropertky("MesicniCeny", Value) = False Then Exit Property

            Me("MesicniCeny") = Value
        End Set
    End Property

    Public Property Navsteva() As Boolean
        Get
            Return Me("Navsteva")
        End Get
        Set(ByVal Value As Boolean)
            If Me.MenimHodnotuPropertky("Navsteva", Value) = False Then Exit Property

            Me("Navsteva") = Value
        End Set
    End Property

    Public Property Nazev() As String
        Get
            Return Me("Nazev")
        End Get
        Set(ByVal Value As String)
            If Me.MenimHodnotuPropertky("Nazev", Value) = False Then Exit Property

            If Value IsNot Nothing Then Value = Left(Value, 50)

            Me("Nazev") = Value
        End Set
    End Property

    Public Property OsvobozenoOdDPH() As Boolean
        Get
            Return Me("OsvobozenoOdDPH")
        End Get
        Set(ByVal Value As Boolean)
            If Me.MenimHodnotuPropertky("OsvobozenoOdDPH", Value) = False Then Exit Property

            Me("OsvobozenoOdDPH") = Value
        End Set
    End Property

    Public Property PlanovatAkce() As Boolean
        Get
            Return Me("PlanovatAkce")
        End Get
        Set(ByVal Value As Boolean)
            If Me.MenimHodnotuPropertky("PlanovatAkce", Value) = False Then Exit Property

            Me("PlanovatAkce") = Value
        End Set
    End Property

    Public Property UbytovaciPruvodce() As Boolean
        Get
            Return Me("UbytovaciPruvodce")
        End Get
        Set(ByVal Value As Boolean)
            If Me.MenimHodnotuPropertky("UbytovaciPruvodce", Value) = False Then Exit Property

            Me("UbytovaciPruvodce") = Value
        End Set
    End Property

    Public Property Zkratka() As String
        Get
            Return Me("Zkratka")
        End Get
        Set(ByVal Value As String)
            If Me.MenimHodnotuPropertky("Zkratka", Value) = False Then Exit Property

            ' Cut to 4 characters, the limit DelkyRetezcu.Zkratka reports, so "ABCDE" is stored as
            ' "ABCD"; MenimHodnotuPropertky has already seen the uncut text.
            If Value IsNot Nothing Then Value = Left(Value, 4)

            Me("Zkratka") = Value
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
    ''' Each of the three ID columns is reported under the property that wraps it, for example
    ''' IDZdroje as Zdroj; every other column keeps its own name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName

            Case "IDKategorieTypuOsob"
                Return {"KategorieTypuOsoby"}

            Case "IDUzivateleZrusil"
                Return {"UzivatelZrusil"}

            Case "IDZdroje"
                Return {"Zdroj"}

            Case Else
                Return {ColumnName}
        End Select


    End Function
    ''' <summary>
    ''' Lengths used by the Nazev and Zkratka setters; the Friend constructor limits creation to
    ''' this assembly, and mDelky is the one shared instance.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
            ' Nechceme můct vytvořit
        End Sub

        Public ReadOnly Property Zkratka() As Integer
            Get
                Return 4
            End Get
        End Property

        Public ReadOnly Property Nazev() As Integer
            Get
                Return 50
            End Get
        End Property

    End Class

End Class

Public Class colTypyOsob
    Inherits cz.solrovan.common.TableBasedCollection(Of clsTypOsoby, Short)

    ''' <summary>
    ''' Stays Nothing in design mode, because the shared constructor skips creating it there.
    ''' </summary>
    Private Shared ReadOnly mMyCollectionVsechny As colTypyOsob


    Shared Sub New()
        ' In design mode nothing is touched; otherwise the shared table's default view is sorted
        ' by Zkratka before the shared collection is built over that table.
        If clsJadroISKAM.GetJadro.DesignMode = False Then
            SharedDataTable.DefaultView.Sort = "Zkratka"
            mMyCollectionVsechny = New colTypyOsob(SharedDataTable)
        End If
    End Sub

    ''' <summary>
    ''' Vrací vechlny typy osob
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Toto je jediná kolekce typů osob, která smí obsahovat Neaktivní typ osoby</remarks>
    Public Shared Function DejVsechnyTypyOsob() As colTypyOsob
        ' Returns Nothing in design mode, where the shared constructor leaves the field unset;
        ' otherwise the same shared instance on every call.
        If clsJadroISKAM.GetJadro.DesignMode Then Return Nothing

        Return mMyCollectionVsechny
    End Function

    Public Shared Function DejTypyOsobPodleKategorie() As colTypyOsob
        ' Builds a new collection on every call from what HotelDB.DejTypyOsobPodleKategorie
        ' returns, so callers never share it.
        Return New colTypyOsob(HotelDB.DejTypyOsobPodleKategorie)
    End Function


    Public Shared Function DejTypyOsobProKapacitu( _
                ByVal Kapacita As clsKapacita, _
                ByVal DatumOd As Date, _
                ByVal DatumDo As Date) _
            As colTypyOsob


        ' Kapacita and its TypPokoje must not be Nothing, since the room type's ID is read from
        ' them while the query text is built.
        Dim CommandText As New StringBuilder

        ' Only ID and Zmeneno are selected, for the person types that dbo.KdoMuzeNaTypPokoje
        ' returns for the room type between DatumOd and DatumDo.
        CommandText.AppendLine("SELECT TOS.ID, TOS.Zmeneno")
        CommandText.AppendLine("FROM TypyOsob TOS")
        ' The room type ID and both dates are written into the SQL text through
        ' clsSQLDatabase.NotNull before the statement is run.
        CommandText.AppendLine("INNER JOIN (SELECT IDTypOsoby FROM dbo.KdoMuzeNaTypPokoje(" & clsSQLDatabase.NotNull(Kapacita.TypPokoje.ID) & ", " & clsSQLDatabase.NotNull(DatumOd) & ", " & clsSQLDatabase.NotNull(DatumDo) & ")) KSK ON KSK.IDTypOsoby=TOS.ID")
        ' Types with a Zruseno value are left out, and the result is ordered by name.
        CommandText.AppendLine("WHERE TOS.Zruseno IS NULL")
        CommandText.AppendLine("ORDER BY TOS.Nazev")

        ' The finished SELECT goes to the Friend constructor that takes a String, giving a new
        ' collection on each call.
        Return New colTypyOsob(CommandText.ToString)
    End Function


    Friend Sub New(ByVal Where As String)
        MyBase.New(Where)
    End Sub


    ''' <summary>
    ''' Wraps an existing DataTable; the shared instance in the shared constructor is built through
    ''' this overload.
    ''' </summary>
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
