' Represents serving periods from the DobyVydeje table as clsDobaVydeje objects and exposes them
' through colDobyVydeje. The first use of colDobyVydeje builds one shared collection over the
' shared data table, sorted by Nazev, and DejDobyVydeje hands out that same instance on every
' call, while DejDobyVydejeZJidelnicku builds a separate collection from a fresh query result each
' time. The initial load takes only rows whose Zruseno is empty. Nazev is validated as non-empty
' and truncated to the length held by the single shared DelkyRetezcu instance, and
' KatalogObjednavek lives in a field rather than in the row.
Imports cz.solrovan.common

Public Class clsDobaVydeje
    Inherits DataRowBasedObject


    ''' <summary>
    ''' The initial load keeps only rows with Zruseno IS NULL, so cancelled periods are not part of
    ''' the first shared load.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM DobyVydeje WHERE Zruseno IS NULL"
    End Sub

    ''' <summary>
    ''' A new, not yet saved item shows a localized placeholder from Roos.GRS; any other item shows
    ''' its Nazev.
    ''' </summary>
    Public Overrides ReadOnly Property ToStringP() As String
        Get
            If Me.IsNew Then Return Roos.GRS(4203)
            Return Me.Nazev
        End Get
    End Property

    ''' <summary>
    ''' A Nazev that is Nothing or empty yields a localized error message; any other property, or a
    ''' valid Nazev, falls through to the base validation.
    ''' </summary>
    Protected Overrides Function Validace(ByVal PropertyName As String) As String
        Select Case PropertyName
            Case "Nazev"
                If Me.Nazev Is Nothing OrElse Me.Nazev = "" Then Return Roos.GRS(4160)
        End Select
        Return MyBase.Validace(PropertyName)
    End Function

    ''' <summary>
    ''' Kept in this object only and never written to the data row; the setter raises
    ''' OnPropertyChanged so bound views can refresh.
    ''' </summary>
    Private mKatalogObjednavek As colKatalogObjednavek
    Public Property KatalogObjednavek As colKatalogObjednavek
        Get
            Return mKatalogObjednavek
        End Get
        Set(ByVal value As colKatalogObjednavek)
            mKatalogObjednavek = value
            OnPropertyChanged("KatalogObjednavek")
        End Set
    End Property

    ''' <summary>
    ''' One shared instance serves all items because the limits are fixed values; its Friend
    ''' constructor keeps code outside the assembly from creating more.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property


    Protected Overrides Function GetLoadParams() As LoadParams
        Dim lp As LoadParams
        lp.LoadCommandForAllMembers = "SELECT * FROM DobyVydeje WHERE 1=1"
        lp.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM DobyVydeje"
        lp.PrimaryKeyNameForQuery = "ID"
        lp.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        lp.ConnectionName = "Stravovani"
        lp.TableName = "DobyVydeje"
        lp.HasValue = True
        lp.HasColumnZmenil = True
        lp.HasColumnZmeneno = True
        lp.CollectionName = "colDobyVydeje"
        UpravLoadParams(lp)
        Return lp
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        ' Each new item starts with no order catalog attached.
        Me.mKatalogObjednavek = Nothing
    End Sub

    Public Property Barva() As Integer
        Get
            Return Me.Item("Barva")
        End Get
        Set(ByVal value As Integer)
            If Not Me.MenimHodnotuPropertky("Barva", value) Then Return
            Me.Item("Barva") = value
        End Set
    End Property

    ''' <summary>
    ''' Byte, matching the Byte key of colDobyVydeje and of the DobaVydeje lookup in clsJidelnicek.
    ''' </summary>
    Public ReadOnly Property ID() As Byte
        Get
            Return Me.Item("ID")
        End Get
    End Property

    <PopisParametru(1430)>
    Public Property UzivatelZrusil() As cz.solrovan.sys.clsUzivatel
        Get
            If Me.Item("IDUzivateleZrusil") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, Short).GetItem(Me.Item("IDUzivateleZrusil"))
        End Get
        Set(ByVal Value As cz.solrovan.sys.clsUzivatel)
            If value Is Nothing Then
                Me.Item("IDUzivateleZrusil") = DBNull.Value
            Else
                Me.Item("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    Public Property Nazev() As String
        Get
            Return Me.Item("Nazev")
        End Get
        Set(ByVal value As String)
            ' The change check sees the untruncated value; only afterwards is the text cut with
            ' Left to MaximalniDelka.Nazev, so a 70-character name is stored as its first 64
            ' characters, while Nothing skips truncation and is stored as is.
            If Not Me.MenimHodnotuPropertky("Nazev", value) then return
            if not value is nothing then
                value = left(value, MaximalniDelka.Nazev)
            end if
            Me.Item("Nazev") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return Me.Item("Zmeneno")
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil() As cz.solrovan.sys.clsUzivatel
        Get
            Return TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, Short).GetItem(Me.Item("Zmenil"))
        End Get
    End Property

    Public Property Zruseno() As Date?
        Get
            Return Me.Item("Zruseno")
        End Get
        Set(ByVal Value As Date?)
            If Not Me.MenimHodnotuPropertky("Zruseno", Value) Then Return
            Me.Item("Zruseno") = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the cancelling-user key is renamed, to "UzivatelZrusil"; every other column, including
    ''' Nazev and Zruseno, keeps its own name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDUzivateleZrusil"
                Return {"UzivatelZrusil"}
        End Select
        Return {ColumnName}
    End Function


    Public Class DelkyRetezcu
		Friend Sub New()
		End Sub


		Public ReadOnly Property Nazev As Integer
			Get
				' Length limit for Nazev, applied by the Nazev setter's truncation.
				Return 64
			End Get
		End Property

	End Class

End Class

Public Class colDobyVydeje
    Inherits TableBasedCollection(Of clsDobaVydeje, Byte)

    ''' <summary>
    ''' Assigned once in the shared constructor, which runs before any shared member of
    ''' colDobyVydeje is first used.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As colDobyVydeje
    Shared Sub New()
        mMyCollection = New colDobyVydeje(SharedDataTable)
        ' Sorting the shared table's default view orders items by name for anything reading
        ' through that view.
        SharedDataTable.DefaultView.Sort = "Nazev"
    End Sub


    ''' <summary>
    ''' Returns the same shared collection every time, so changes made through it are seen by every
    ''' caller.
    ''' </summary>
    Public Shared Function DejDobyVydeje() As colDobyVydeje
        Return colDobyVydeje.mMyCollection
    End Function


    ''' <summary>
    ''' Each call queries StravovaniDB for the given date and Provoz and wraps the result in a new
    ''' collection, separate from the shared one.
    ''' </summary>
    Public Shared Function DejDobyVydejeZJidelnicku(ByVal Datum As Date, ByVal Provoz As cz.solrovan.sys.clsProvoz) As colDobyVydeje
        Dim dt = StravovaniDB.DejDobyVydejeZJidelnicku(Datum, Provoz)
        Return New colDobyVydeje(dt)
    End Function

    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
