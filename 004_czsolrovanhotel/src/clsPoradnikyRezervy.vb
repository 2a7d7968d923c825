' Maps rows of the PoradnikyRezervy table to bed reservations of a queue and keeps all of them in
' one shared collection. clsPoradnikRezerva reads and writes columns through the base row indexer
' and looks up the queue and the operation by their stored IDs. Its load settings make the whole
' table load at start. colPoradnikyRezervy wraps the shared data table once and hands out that
' same instance.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsPoradnikRezerva
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Replaces the defaults from GetLoadParams with a SmallStatic load whose initial query selects
    ''' every row, since WHERE 1=1 is always true.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM PoradnikyRezervy WHERE 1=1"
    End Sub

    ''' <summary>
    ''' A row that has not been saved yet shows the text from Roos.GRS(3898). A saved row shows
    ''' Popis, or an empty string when Popis is Nothing or empty.
    ''' </summary>
    Public Overrides ReadOnly Property ToStringP() As String
        Get
            If IsNew Then
                Return Roos.GRS(3898)
            Else
                Return CType(IIf(String.IsNullOrEmpty(Popis), "", Popis), String)
            End If
        End Get
    End Property

    ''' <summary>
    ''' After the base setup runs, a new reservation gets an explicit False, so BlokovatCelePokoje
    ''' holds a Boolean before it is first read.
    ''' </summary>
    Protected Overrides Sub OnNewItem()
        MyBase.OnNewItem()
        BlokovatCelePokoje = False
    End Sub

    ''' <summary>
    ''' One shared length table serves every reservation.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu()

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim Params As New DataRowBasedObject.LoadParams
        Params.LoadCommandForAllMembers = "SELECT * FROM PoradnikyRezervy WHERE 1=1"
        Params.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM PoradnikyRezervy"
        Params.PrimaryKeyNameForQuery = "ID"
        Params.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        Params.ConnectionName = "Hotel"
        Params.TableName = "PoradnikyRezervy"
        Params.HasValue = True
        Params.HasColumnZmenil = True
        Params.HasColumnZmeneno = True
        Params.CollectionName = "colPoradnikyRezervy"
        ' Must run last: it replaces LargeOnDemandUpdateIfPossible with SmallStatic and the empty TOP 0 load with
        ' a full select, so all reservations load at start. Called earlier, the defaults above
        ' would win.
        UpravLoadParams(Params)
        Return Params
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    ''' <summary>
    ''' Written only when MenimHodnotuPropertky returns True, as with PocetLuzek and Popis.
    ''' </summary>
    Public Property BlokovatCelePokoje() As Boolean
        Get
            Return CBool(Me("BlokovatCelePokoje"))
        End Get
        Set(ByVal value As Boolean)
            If MenimHodnotuPropertky("BlokovatCelePokoje", value) Then Me("BlokovatCelePokoje") = value
        End Set
    End Property

    ''' <summary>
    ''' The key is Short, matching the key type of colPoradnikyRezervy.
    ''' </summary>
    Public ReadOnly Property ID() As Short
        Get
            Return CShort(Me("ID"))
        End Get
    End Property

    ''' <summary>
    ''' Setting Nothing clears the column with DBNull.Value; the getter converts the stored ID to
    ''' Short before the lookup.
    ''' </summary>
    Public Property Poradnik() As clsPoradnik
        Get
            If Me("IDPoradniky") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsPoradnik, Short).GetItem(CShort(Me("IDPoradniky")))
            End If
        End Get
        Set(ByVal value As clsPoradnik)
            If value Is Nothing Then
                Me("IDPoradniky") = DBNull.Value
            Else
                Me("IDPoradniky") = value.ID
            End If
        End Set
    End Property

    <PopisParametru(64)>
    Public Property ProvozKolej() As clsProvoz
        Get
            If Me("IDProvozyKolej") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsProvoz, Short).GetItem(CShort(Me("IDProvozyKolej")))
            End If
        End Get
        Set(ByVal value As clsProvoz)
            If value Is Nothing Then
                Me("IDProvozyKolej") = DBNull.Value
            Else
                Me("IDProvozyKolej") = value.ID
            End If
        End Set
    End Property

    Public Property PocetLuzek() As Integer
        Get
            Return CInt(Me("PocetLuzek"))
        End Get
        Set(ByVal value As Integer)
            If MenimHodnotuPropertky("PocetLuzek", value) Then Me("PocetLuzek") = value
        End Set
    End Property

    Public Property Popis() As String
        Get
            Return CStr(Me("Popis"))
        End Get
        Set(ByVal value As String)
            ' The change check receives the untrimmed value, and only the stored value is cut to
            ' 50 characters, the limit that DelkyRetezcu.Popis reports. A 60-character text is
            ' stored as its first 50 characters, and Nothing is stored unchanged.
            If MenimHodnotuPropertky("Popis", value) Then
                If value IsNot Nothing Then value = Left(value, 50)
                Me("Popis") = value
            End If
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    ''' <summary>
    ''' Maps the key columns to the object properties that expose them, so a change to IDPoradniky
    ''' or IDProvozyKolej is reported as Poradnik or ProvozKolej.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDPoradniky"
                Return New String() {"Poradnik"}
            Case "IDProvozyKolej"
                Return New String() {"ProvozKolej"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property Popis() As Integer
            Get
                Return 50
            End Get
        End Property
    End Class

End Class
Public Class colPoradnikyRezervy
    Inherits TableBasedCollection(Of clsPoradnikRezerva, Short)
    ''' <summary>
    ''' Created once, when the type is initialized, over SharedDataTable.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As New colPoradnikyRezervy(SharedDataTable)

    ''' <summary>
    ''' Returns the same shared instance on every call.
    ''' </summary>
    Public Shared Function DejVsechnyRezervy() As colPoradnikyRezervy
        Return mMyCollection
    End Function
    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class
