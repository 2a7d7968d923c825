''' <summary>
''' Wraps rows of the Allotmenty table on the Hotel connection as objects, and colAllotmenty builds
''' collections of them over either the shared table or tables returned by HotelDB queries.
''' GetLoadParams fills in the table's load settings, then hands them to UpravLoadParams, which
''' changes the load mode so that rows with a null Zruseno are read up front. The IDFirmy and
''' user-ID columns are exposed as objects looked up in colFirmy and colUzivatele, and
''' TranslateColumnNameToProperty maps those columns back to the property names. Zacatek and Konec
''' are not stored on the row but derived from its capacity rows through vcolAllotmentyKapacity.
''' </summary>
Public Class clsAllotment
    Inherits cz.solrovan.common.DataRowBasedObject

    ''' <summary>
    ''' Called at the end of GetLoadParams with the settings passed ByRef, so the two values set
    ''' here replace the defaults there: LargeLoadInAdvance instead of LargeLoadWhenNeeded, and an
    ''' initial query for every row with a null Zruseno instead of TOP 0.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As common.DataRowBasedObject.LoadParams)
        With LoadParams
            .SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance
            .LoadCommandForInitialLoad = "SELECT * FROM Allotmenty WHERE Zruseno IS NULL"
        End With
    End Sub

    Public Overrides ReadOnly Property ToStringP() As String
        Get
            ' New items may have no Firma yet, so a fixed resource text is returned instead. For a
            ' saved item with Firma.Nazev X and OpceDny 14 the text is "X: 14".
            If IsNew Then
                Return common.Roos.GRS(2269)
            Else
                Return Firma.Nazev & ": " & OpceDny
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property ToStringPvP() As String
        Get
            If IsNew Then
                Return common.Roos.GRS(2269)
            Else
                ' Same text as ToStringP with "; " and Poznamka appended, e.g. "X: 14; note".
                Return Firma.Nazev & ": " & OpceDny & "; " & Poznamka
            End If
        End Get
    End Property

    Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
        ' These are property names, not column names: Firma is the name
        ' TranslateColumnNameToProperty gives the IDFirmy column.
        Return {"Firma"}
    End Function

    Protected Overrides Sub OnBeforeSaveOfNewItem()
        ' Both stamps are written before the base hook runs, so the base already sees
        ' UzivatelZadal and Zadano filled.
        UzivatelZadal = sys.clsJadroISKAM.GetJadro.PrihlasenyUzivatel
        Zadano = Date.Now
        MyBase.OnBeforeSaveOfNewItem()
    End Sub

    Public ReadOnly Property AllotmentyKapacity() As vcolAllotmentyKapacity
        Get
            ' A new view collection is built on every access, filtered to this allotment's rows
            ' with a null Zruseno. Zacatek and Konec each call this, so each walks the rows again.
            Return New vcolAllotmentyKapacity(Me)
        End Get
    End Property

    Public ReadOnly Property Zacatek() As Date
        Get
            ' An allotment with no capacity rows gives the default Date here. Konec does the same
            ' through Max.
            Return AllotmentyKapacity.Select(Function(x) x.Zacatek).DefaultIfEmpty().Min()
        End Get
    End Property

    Public ReadOnly Property Konec() As Date
        Get
            ' Latest Konec over the capacity rows: with rows spanning days 1-5 and 3-10, Zacatek
            ' gives day 1 and Konec gives day 10.
            Return AllotmentyKapacity.Select(Function(x) x.Konec).DefaultIfEmpty().Max()
        End Get
    End Property

    ''' <summary>
    ''' One length table shared by every allotment and returned by MaximalniDelka.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Protected Overrides Function GetLoadParams() As common.DataRowBasedObject.LoadParams
        ' The settings are assigned member by member to a local value that starts as Nothing.
        ' UpravLoadParams receives it ByRef, so its changes are part of the value returned below.
        Dim LoadParams As common.DataRowBasedObject.LoadParams = Nothing
        With LoadParams
            .LoadCommandForAllMembers = "SELECT * FROM Allotmenty WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Allotmenty"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadWhenNeeded
            .ConnectionName = "Hotel"
            .TableName = "Allotmenty"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colAllotmenty"
            UpravLoadParams(LoadParams)
        End With
        Return LoadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            Return MyBase.Item("ID")
        End Get
    End Property

    Public Property Firma() As sys.clsFirma
        Get
            If MyBase.Item("IDFirmy") Is Nothing Then
                Return Nothing
            Else
                ' A null IDFirmy gives Nothing without a lookup; any other value is resolved
                ' through colFirmy.GetItem.
                Return colFirmy.GetItem(MyBase.Item("IDFirmy"))
            End If
        End Get
        Set(value As sys.clsFirma)
            ' Passing Nothing writes DBNull.Value to the column; otherwise only the ID is stored.
            If value Is Nothing Then
                Me("IDFirmy") = DBNull.Value
            Else
                Me("IDFirmy") = value.ID
            End If
        End Set
    End Property

    <common.PopisParametru(596)> Public Property UzivatelZadal() As sys.clsUzivatel
        Get
            If MyBase.Item("IDUzivateleZadal") Is Nothing Then
                Return Nothing
            Else
                Return colUzivatele.GetItem(MyBase.Item("IDUzivateleZadal"))
            End If
        End Get
        Set(value As sys.clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZadal") = DBNull.Value
            Else
                Me("IDUzivateleZadal") = value.ID
            End If
        End Set
    End Property

    <common.PopisParametru(1430)> Public Property UzivatelZrusil() As sys.clsUzivatel
        Get
            If MyBase.Item("IDUzivateleZrusil") Is Nothing Then
                Return Nothing
            Else
                Return colUzivatele.GetItem(MyBase.Item("IDUzivateleZrusil"))
            End If
        End Get
        Set(value As sys.clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    Public Property OpceDny() As Integer
        Get
            Return MyBase.Item("OpceDny")
        End Get
        Set(value As Integer)
            ' When MenimHodnotuPropertky returns False, the setter exits and the row is left
            ' untouched.
            If Not MenimHodnotuPropertky("OpceDny", value) Then Return
            Me("OpceDny") = value
        End Set
    End Property

    Public Property Poznamka() As String
        Get
            Return MyBase.Item("Poznamka")
        End Get
        Set(value As String)
            If Not MenimHodnotuPropertky("Poznamka", value) Then Return
            ' Text longer than 200 characters is cut to its first 200, so a 250-character note
            ' keeps 200. This limit matches DelkyRetezcu.Poznamka, so the two numbers must change
            ' together. A value of Nothing is stored as is.
            If Not value Is Nothing Then
                value = Left(value, 200)
            End If
            Me("Poznamka") = value
        End Set
    End Property

    Public Property Zadano() As Date
        Get
            Return MyBase.Item("Zadano")
        End Get
        Set(value As Date)
            If Not MenimHodnotuPropertky("Zadano", value) Then Return
            Me("Zadano") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return MyBase.Item("Zmeneno")
        End Get
    End Property

    <common.PopisParametru(102)> Public ReadOnly Property Zmenil() As sys.clsUzivatel
        Get
            Return colUzivatele.GetItem(MyBase.Item("Zmenil"))
        End Get
    End Property

    Public Property Zruseno() As Nullable(Of Date)
        Get
            Return MyBase.Item("Zruseno")
        End Get
        Set(value As Nullable(Of Date))
            If Not MenimHodnotuPropertky("Zruseno", value) Then Return
            Me("Zruseno") = value
        End Set
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        ' Foreign-key columns map to the properties that expose the related objects, so IDFirmy
        ' yields Firma. Any other column keeps its own name.
        Select Case ColumnName
            Case "IDFirmy"
                Return {"Firma"}
            Case "IDUzivateleZadal"
                Return {"UzivatelZadal"}
            Case "IDUzivateleZrusil"
                Return {"UzivatelZrusil"}

            Case Else
                Return {ColumnName}
        End Select
    End Function

    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Poznamka() As Integer
            Get
                Return 200
            End Get
        End Property
    End Class
End Class

Public Class colAllotmenty
    Inherits cz.solrovan.common.TableBasedCollection(Of clsAllotment, Integer)

    Public Shared Function DejAllotmenty() As colAllotmenty
        ' Wraps the shared table. The other factories wrap tables returned by HotelDB queries.
        Return New colAllotmenty(colAllotmenty.SharedDataTable)
    End Function

    Public Shared Function DejAllotmentyFirmy(ByVal Firma As sys.clsFirma) As colAllotmenty
        Return New colAllotmenty(HotelDB.DejAllotmentyFirmy(Firma))
    End Function

    Public Shared Function DejAllotmentyVObdobi(ByVal Zacatek As Date, ByVal Konec As Date) As colAllotmenty
        Return New colAllotmenty(HotelDB.DejAllotmentyVObdobi(Zacatek, Konec))
    End Function

    Public Shared Function DejAllotmentyVObdobiFirmy(ByVal Zacatek As Date, ByVal Konec As Date, ByVal Firma As sys.clsFirma) As colAllotmenty
        Return New colAllotmenty(HotelDB.DejAllotmentyVObdobiProFirmu(Zacatek, Konec, Firma))
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
