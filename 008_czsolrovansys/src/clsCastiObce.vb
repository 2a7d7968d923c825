' Wraps one row of the CastiObce table as a clsCastObce, a named part of a municipality with its
' parent clsObec, an optional Kod and a Nazev capped at 50 characters. Its load settings use the
' SmallStaticNoUpdate type and fetch the whole table on the initial load. The street list is
' cached per object, while the postal code list is fetched on each read. colCastiObce loads the
' parts of one municipality, or of all, straight from the System database.
Imports cz.solrovan.common

Public Class clsCastObce
    Inherits DataRowBasedObject

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        With LoadParams
            ' Overrides the TOP 0 command set in GetLoadParams with a full select, so the initial
            ' load brings every row of CastiObce.
            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStaticNoUpdate
            .LoadCommandForInitialLoad = "SELECT * FROM CastiObce"
        End With
    End Sub

    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' When the part has the same name as its municipality only the town is shown, e.g.
            ' Mesto and Nazev both Brno give Brno, while Nazev Lisen gives Brno - Lisen.
            Return IIf(Obec.Mesto = Nazev, Obec.Mesto, Obec.Mesto & " - " & Nazev)
        End Get
    End Property

    Public ReadOnly Property SeznamDostupnychUlic As colUlice
        Get
            ' A Static local in an instance property is kept per object, so colUlice.DejUlice runs
            ' on the first read only and later reads return that same list.
            Static Seznam As colUlice = colUlice.DejUlice(Me)

            Return Seznam
        End Get
    End Property

    Public ReadOnly Property UmoznitZmenu As Boolean
        Get
            ' True only while Kod is Nothing, that is for parts without a code.
            Return Kod Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' vrací seznam psč, které se vážou na aktuální správní obvod
    ''' </summary>
    ''' <value>seznam psč k aktuální části obce</value>
    ''' <returns>seznam psč k aktuální části obce</returns>
    Public ReadOnly Property PSC As colPSC
        Get
            ' A new part yields Nothing; otherwise colPSC.PSC is called on every read, without the
            ' caching used for the street list.
            If IsNew Then Return Nothing
            Return colPSC.PSC(Me)
        End Get
    End Property

    ''' <summary>
    ''' One shared instance is returned by MaximalniDelka from every object; its Friend constructor
    ''' keeps creation inside this assembly.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    Protected Overrides Function GetLoadParams() As LoadParams
        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM CastiObce WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM CastiObce"
            .PrimaryKeyNameForQuery = "ID"

            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStaticNoUpdate
            .ConnectionName = "System"
            .TableName = "CastiObce"

            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True

            .CollectionName = "colCastiObce"
            UpravLoadParams(GetLoadParams)

        End With
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public Property Obec As clsObec
        Get
            If Me("IDObce") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsObec, Integer).GetItem(CInt(Me("IDObce")))
        End Get
        Set(ByVal value As clsObec)
            If value Is Nothing Then
                Me("IDObce") = DBNull.Value
            Else
                Me("IDObce") = value.ID
            End If
        End Set
    End Property

    Public Property Kod As Integer?
        Get
            Return Me("Kod")
        End Get
        Set(ByVal value As Integer?)
            If MenimHodnotuPropertky("Kod", value) Then Me("Kod") = value
        End Set
    End Property

    Public Property Nazev As String
        Get
            Return CStr(Me("Nazev"))
        End Get
        Set(ByVal value As String)
            If MenimHodnotuPropertky("Nazev", value) Then
                ' Cut to 50 characters, the limit DelkyRetezcu.Nazev reports; a 60-character name
                ' is stored as its first 50. MenimHodnotuPropertky sees the value before it is
                ' cut.
                If value IsNot Nothing Then value = Left(value, 50)
                Me("Nazev") = value
            End If
        End Set
    End Property

    Public ReadOnly Property Zmeneno As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDObce"
                Return {"Obec"}
            Case Else
                Return {ColumnName}
        End Select
    End Function

    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property Nazev As Integer
            Get
                Return 50
            End Get
        End Property
    End Class

End Class

Public Class colCastiObce
    Inherits TableBasedCollection(Of clsCastObce, Integer)

    ''' <summary>
    ''' Selects the rows whose IDObce equals the municipality's ID; Obec must not be Nothing, since
    ''' its ID is read to build the query.
    ''' </summary>
    Public Shared Function NactiCastiObce(ByVal Obec As clsObec) As colCastiObce
        Return New colCastiObce(clsSQLDatabase.GetDatabase("System").SQL("SELECT * FROM CastiObce WHERE IDObce=" & clsSQLDatabase.NotNull(Obec.ID)))
    End Function

    Public Shared Function VsechnyCastiObci() As colCastiObce
        Static Seznam As colCastiObce = Nothing

        If Seznam Is Nothing Then
            ' The first call runs the full query into the function's return value, then caches a
            ' collection over SharedDataTable, which this and every later call return.
            VsechnyCastiObci = New colCastiObce(clsSQLDatabase.GetDatabase("System").SQL("SELECT * FROM CastiObce"))
            Seznam = New colCastiObce(SharedDataTable)
        End If

        Return Seznam
    End Function


    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
