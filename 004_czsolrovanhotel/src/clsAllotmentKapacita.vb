''' <summary>
''' Wraps rows of AllotmentyKapacity. Each row ties an allotment to a Kapacita and a ProvozBlok with
''' Zacatek, Konec and PocetPokoju, and is loaded through the same
''' GetLoadParams-then-UpravLoadParams sequence as clsAllotment. colAllotmentyKapacity builds
''' collections over the shared table or over tables returned by HotelDB queries.
''' vcolAllotmentyKapacity instead filters a view, either by one allotment or by overlap with a date
''' span. For a span it also starts a background HotelDB load of that span, and NastavData moves the
''' span and repeats the load only when a bound changes. ToTable builds a fresh DataView over the
''' shared table using the current filter plus an extra condition.
''' </summary>
Public Class clsAllotmentKapacity
    Inherits cz.solrovan.common.DataRowBasedObject

    ''' <summary>
    ''' Runs after GetLoadParams and replaces LargeLoadWhenNeeded and TOP 0. Every capacity row that is not
    ''' cancelled is loaded at start.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As common.DataRowBasedObject.LoadParams)
        With LoadParams
            .SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance
            .LoadCommandForInitialLoad = "SELECT * FROM AllotmentyKapacity WHERE Zruseno IS NULL"
        End With
    End Sub

    Public Overrides ReadOnly Property ToStringP() As String
        Get
            If IsNew Then
                Return common.Roos.GRS(5196)
            Else
                ' Shows Allotment.Firma.Nazev and both dates in the current culture's short date
                ' form.
                Return Allotment.Firma.Nazev & ": " & Zacatek.ToShortDateString & " - " & Konec.ToShortDateString
            End If
        End Get
    End Property

    Public ReadOnly Property ZacatekOpce() As Date
        Get
            ' Returns the later of Zacatek and today plus OpceDny. With OpceDny 14, a Zacatek 20
            ' days away is returned as is; a Zacatek 5 days away gives today plus 14 days. On a
            ' tie the else branch runs, with the same result.
            If Zacatek > Today.AddDays(Allotment.OpceDny) Then
                Return Zacatek
            Else
                Return Today.AddDays(Allotment.OpceDny)
            End If
        End Get
    End Property

    Protected Overrides Sub OnBeforeSaveOfNewItem()
        MyBase.OnBeforeSaveOfNewItem()
        ' The base hook runs first, and the stamps are written only if the item is still new
        ' afterwards; clsAllotment stamps before calling the base.
        If IsNew Then
            Zadano = Date.Now
            UzivatelZadal = sys.clsJadroISKAM.GetJadro.PrihlasenyUzivatel
        End If
    End Sub

    Public Function ZkontrolujKapacityNaBloku() As Boolean
        ' The result comes wholly from HotelDB, which receives this item.
        Return HotelDB.ZkontrolujDoskupnostKapacityNaBloku(Me)
    End Function

    Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
        ' All six are property names; the four foreign keys appear under the names
        ' TranslateColumnNameToProperty maps them to.
        Return {"Allotment", "Kapacita", "Zacatek", "Konec", "ProvozBlok", "PocetPokoju"}
    End Function

    Protected Overrides Function GetLoadParams() As common.DataRowBasedObject.LoadParams
        Dim LoadParams As common.DataRowBasedObject.LoadParams = Nothing
        With LoadParams
            .LoadCommandForAllMembers = "SELECT * FROM AllotmentyKapacity WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM AllotmentyKapacity"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadWhenNeeded
            .ConnectionName = "Hotel"
            .TableName = "AllotmentyKapacity"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colAllotmentyKapacity"
            UpravLoadParams(LoadParams)
        End With
        Return LoadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub
    Public ReadOnly Property ID() As Integer
        Get
            Return MyBase.Item("ID")
        End Get
    End Property

    Public Property Allotment() As clsAllotment
        Get
            If MyBase.Item("IDAllotmenty") Is Nothing Then
                Return Nothing
            Else
                ' A null IDAllotmenty gives Nothing; otherwise the allotment is fetched from
                ' colAllotmenty by its ID.
                Return colAllotmenty.GetItem(MyBase.Item("IDAllotmenty"))
            End If
        End Get
        Set(value As clsAllotment)
            If value Is Nothing Then
                Me("IDAllotmenty") = DBNull.Value
            Else
                Me("IDAllotmenty") = value.ID
            End If
        End Set
    End Property

    Public Property Kapacita() As clsKapacita
        Get
            If MyBase.Item("IDKapacity") Is Nothing Then
                Return Nothing
            Else
                Return colKapacity.GetItem(MyBase.Item("IDKapacity"))
            End If
        End Get
        Set(value As clsKapacita)
            If value Is Nothing Then
                Me("IDKapacity") = DBNull.Value
            Else
                Me("IDKapacity") = value.ID
            End If
        End Set
    End Property

    <common.PopisParametru(386)> Public Property ProvozBlok() As sys.clsProvoz
        Get
            If MyBase.Item("IDProvozyBlok") Is Nothing Then
                Return Nothing
            Else
                Return colProvozy.GetItem(MyBase.Item("IDProvozyBlok"))
            End If
        End Get
        Set(value As sys.clsProvoz)
            If value Is Nothing Then
                Me("IDProvozyBlok") = DBNull.Value
            Else
                Me("IDProvozyBlok") = value.ID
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

    Public Property Konec() As Date
        Get
            Return MyBase.Item("Konec")
        End Get
        Set(value As Date)
            ' Exits without writing when MenimHodnotuPropertky returns False; Konec is not
            ' compared with Zacatek here.
            If Not MenimHodnotuPropertky("Konec", value) Then Return
            Me("Konec") = value
        End Set
    End Property

    Public Property PocetPokoju() As Integer
        Get
            Return MyBase.Item("PocetPokoju")
        End Get
        Set(value As Integer)
            If Not MenimHodnotuPropertky("PocetPokoju", value) Then Return
            Me("PocetPokoju") = value
        End Set
    End Property


    Public Property Zacatek() As Date
        Get
            Return MyBase.Item("Zacatek")
        End Get
        Set(value As Date)
            If Not MenimHodnotuPropertky("Zacatek", value) Then Return
            Me("Zacatek") = value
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
        ' Maps the five foreign-key columns to the properties exposing their objects; other
        ' columns keep their names.
        Select Case ColumnName
            Case "IDAllotmenty"
                Return {"Allotment"}
            Case "IDKapacity"
                Return {"Kapacita"}
            Case "IDProvozyBlok"
                Return {"ProvozBlok"}
            Case "IDUzivateleZadal"
                Return {"UzivatelZadal"}
            Case "IDUzivateleZrusil"
                Return {"UzivatelZrusil"}

            Case Else
                Return {ColumnName}
        End Select
    End Function
End Class

Public Class colAllotmentyKapacity
    Inherits cz.solrovan.common.TableBasedCollection(Of clsAllotmentKapacity, Integer)

    Public Shared Function DejAllotmentyKapacityVRozmezi(ByVal Zacatek As Date, ByVal Konec As Date)
        ' Wraps the table HotelDB returns for the span. vcolAllotmentyKapacity calls this on a
        ' background thread and does nothing with the returned collection.
        Return New colAllotmentyKapacity(HotelDB.DejAllotmentyKapacityVRozmezi(Zacatek, Konec))
    End Function
    Public Shared Function DejAllotmentyKapacity() As colAllotmentyKapacity
        Return New colAllotmentyKapacity(colAllotmentyKapacity.SharedDataTable)
    End Function
    Public Shared Function DejAllotmentyKapacityAllotmentu(ByVal allotment As clsAllotment) As colAllotmentyKapacity
        Return New colAllotmentyKapacity(HotelDB.DejAllotmentyKapacityAllotmentu(allotment))
    End Function
    Public Shared Function DejAllotmentyKapacityFirmy(ByVal Firma As sys.clsFirma) As colAllotmentyKapacity
        Return New colAllotmentyKapacity(HotelDB.DejAllotmentyKapacityFirmy(Firma))
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class

Public Class vcolAllotmentyKapacity
    Inherits cz.solrovan.common.ViewBasedCollection(Of clsAllotmentKapacity, Integer)

    ''' <summary>
    ''' The span currently applied to the view. The other two constructors leave both at the default
    ''' Date, so NastavData on such a view applies its span unless both arguments equal that
    ''' default.
    ''' </summary>
    Private mZacatek As Date
    Private mKonec As Date

    Public Sub New(ByVal RowFilter As String, ByVal Sort As String)
        MyBase.New(RowFilter, Sort)
    End Sub

    Public Sub New(ByVal Allotment As clsAllotment)
        ' Rows of one allotment with a null Zruseno, ordered by Zacatek ascending and, for equal
        ' starts, Konec descending.
        MyBase.New("IDAllotmenty = " & Allotment.ID & " AND Zruseno IS NULL", "Zacatek, Konec DESC")
    End Sub

    Public Sub New(ByVal Zacatek As Date, ByVal Konec As Date)
        ' A row passes when its span overlaps the requested one. For days 10-20, a row for days
        ' 5-12 passes (12>=10 and 5<=20), while one for days 21-25 fails (21<=20 is false).
        MyBase.New("Konec>=" & clsSQLDatabase.NotNullFiltr(Zacatek) & " AND Zacatek<=" & clsSQLDatabase.NotNullFiltr(Konec) & " AND Zruseno IS NULL", "Zacatek, Konec DESC")
        mZacatek = Zacatek
        mKonec = Konec
        ' The lambda reads mZacatek and mKonec when it runs on the background thread, not when it
        ' is queued, so it uses whatever span is stored at that moment.
        common.clsLogError.RunAsLoggedBackgroundThread(Sub() colAllotmentyKapacity.DejAllotmentyKapacityVRozmezi(mZacatek, mKonec))
    End Sub

    Public Sub NastavData(ByVal Zacatek As Date, ByVal Konec As Date)
        ' Nothing changes when both bounds equal the stored ones.
        If mZacatek <> Zacatek Or mKonec <> Konec Then
            mZacatek = Zacatek
            mKonec = Konec
            mView.RowFilter = "Konec>=" & clsSQLDatabase.NotNullFiltr(Zacatek) & " AND Zacatek<=" & clsSQLDatabase.NotNullFiltr(Konec) & " AND Zruseno IS NULL"
            common.clsLogError.RunAsLoggedBackgroundThread(Sub() colAllotmentyKapacity.DejAllotmentyKapacityVRozmezi(mZacatek, mKonec))
        End If
    End Sub

    Public Overloads Function ToTable(ByVal Filtr As String) As DataTable
        ' With view filter A and Filtr B the condition becomes "(A) AND  (B)". With an empty view
        ' filter it is " (B)", and an empty Filtr leaves A unchanged.
        Dim Podminka As String = mView.RowFilter
        If Filtr <> "" Then
            If Podminka <> "" Then
                Podminka = "(" & Podminka & ") AND "
            End If
            Podminka &= " (" & Filtr & ")"
        End If
        ' Built over colAllotmentyKapacity.SharedDataTable with this view's sort and row-state
        ' filter; ToTable returns the matching rows as a new DataTable.
        Dim V As New DataView(colAllotmentyKapacity.SharedDataTable, Podminka, mView.Sort, mView.RowStateFilter)
        Return V.ToTable
    End Function
End Class
