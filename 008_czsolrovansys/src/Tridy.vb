' Maps rows of several tables on the "System" connection to typed objects. Each item class derives
' from DataRowBasedObject, describes its table and loading mode in GetLoadParams, and reads or
' writes columns through the base class's default indexer keyed by column name. Foreign-key
' columns are resolved to objects through shared collections such as colTerminaly or colUzivatele,
' and TranslateColumnNameToProperty tells the base class which property stands for each such
' column. Each paired TableBasedCollection is keyed by the same integer type as its item's ID and
' is built from a DataTable.
Imports cz.solrovan.common

''' <summary>
''' Read-only view of one LogLokalni row: every property has only a getter, so nothing in this class
''' writes to the row.
''' </summary>
Public Class clsLogLokalni
    Inherits DataRowBasedObject
    ''' <summary>
    ''' One DelkyRetezcu instance is shared by every row object of this class and is handed out by
    ''' MaximalniDelka.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    ''' <summary>
    ''' Fills the function's own return variable inside the With block, then passes it to
    ''' UpravLoadParams before it is returned.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams

        With GetLoadParams
            ' WHERE 1=1 filters nothing, so this command selects every row of the table.
            .LoadCommandForAllMembers = "SELECT * FROM LogLokalni WHERE 1=1"
            ' TOP 0 returns the table's columns without any rows.
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LogLokalni"
            .PrimaryKeyNameForQuery = "ID"
            ' The log classes use SmallWithTimestampNoUpdates, while the other classes here use
            ' SmallStatic or LargeOnDemandUpdateIfPossible.
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
            .ConnectionName = "System"
            .TableName = "LogLokalni"
            .HasValue = True
            ' Set to True here because the table has the Zmenil and Zmeneno columns that the
            ' properties below read; the classes without those columns set both flags to False.
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colLogLokalni"
            ' Runs after every assignment above, so any change it makes to these values is not
            ' overwritten in this method.
            UpravLoadParams(GetLoadParams)
        End With
    End Function

    ''' <summary>
    ''' The parameterless constructor stays public for the collection, but the Obsolete attribute
    ''' marks any direct call, and its message sends callers to the collection's GetItem instead.
    ''' </summary>
    <System.Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Returns the shared mDelky, so all rows of the class see the same numbers.
    ''' </summary>
    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property Data() As String
        Get
            Return Me("Data")
        End Get
    End Property

    ''' <summary>
    ''' Returns the column as a byte array, with no conversion beyond the cast from the indexer's
    ''' value.
    ''' </summary>
    Public ReadOnly Property DataBin() As Byte()
        Get
            Return Me("DataBin")
        End Get
    End Property

    Public ReadOnly Property DatumZmeny() As Date
        Get
            Return Me("DatumZmeny")
        End Get
    End Property

    Public ReadOnly Property ID() As Int32
        Get
            Return Me("ID")
        End Get
    End Property

    Public ReadOnly Property Terminal() As clsTerminal
        Get
            ' A Nothing column value gives no terminal; otherwise the stored ID is looked up in
            ' colTerminaly, so the object comes from that shared collection and is not built here.
            If Me("IDTerminaly") Is Nothing Then Return Nothing Else Return colTerminaly.GetItem(Me("IDTerminaly"))
        End Get
    End Property

    Public ReadOnly Property NazevSouboru() As String
        Get
            Return Me("NazevSouboru")
        End Get
    End Property

    Public ReadOnly Property ProbihaPrenos() As Boolean
        Get
            Return Me("ProbihaPrenos")
        End Get
    End Property

    ''' <summary>
    ''' Nullable, so a row without a size can be represented; the other numeric properties in this
    ''' class are not nullable.
    ''' </summary>
    Public ReadOnly Property VelikostSouboru() As Int32?
        Get
            Return Me("VelikostSouboru")
        End Get
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property

    <PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            ' Unlike Terminal, there is no Nothing check: the raw column value goes straight to
            ' colUzivatele.GetItem.
            Return colUzivatele.GetItem(Me("Zmenil"))
        End Get
    End Property

    ''' <summary>
    ''' Returns the names of the properties that expose a column. The foreign key IDTerminaly maps
    ''' to Terminal, and any other name maps to itself, e.g. "Data" gives {"Data"}.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        If ColumnName = "IDTerminaly" Then Return {"Terminal"}
        Return {ColumnName}
    End Function

    ''' <summary>
    ''' Holds one fixed number per string property; the Friend constructor means only code in the
    ''' same assembly can create an instance.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property NazevSouboru() As Integer
            Get
                Return 200
            End Get
        End Property
    End Class
End Class

''' <summary>
''' Collection of clsLogLokalni keyed by Int32, matching the ID property; the constructor only
''' passes the DataTable to the base.
''' </summary>
Public Class colLogLokalni
    Inherits TableBasedCollection(Of clsLogLokalni, Int32)

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class


''' <summary>
''' Same read-only pattern as clsLogLokalni over the LogSystemovy table, with an Udalost text column
''' in place of the file columns.
''' </summary>
Public Class clsLogSystemovy
    Inherits DataRowBasedObject
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    Protected Overrides Function GetLoadParams() As LoadParams

        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM LogSystemovy WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LogSystemovy"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
            .ConnectionName = "System"
            .TableName = "LogSystemovy"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colLogSystemovy"
            UpravLoadParams(GetLoadParams)
        End With
    End Function

    <System.Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property Data() As String
        Get
            Return Me("Data")
        End Get
    End Property

    Public ReadOnly Property ID() As Int32
        Get
            Return Me("ID")
        End Get
    End Property

    Public ReadOnly Property Terminal() As clsTerminal
        Get
            If Me("IDTerminaly") Is Nothing Then Return Nothing Else Return colTerminaly.GetItem(Me("IDTerminaly"))
        End Get
    End Property

    ''' <summary>
    ''' DelkyRetezcu.Udalost gives 30 for this column; this read-only class never applies that
    ''' number itself.
    ''' </summary>
    Public ReadOnly Property Udalost() As String
        Get
            Return Me("Udalost")
        End Get
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property

    <PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            Return colUzivatele.GetItem(Me("Zmenil"))
        End Get
    End Property

    ''' <summary>
    ''' Only IDTerminaly is renamed, to Terminal; every other column name is returned unchanged.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        If ColumnName = "IDTerminaly" Then Return {"Terminal"}
        Return {ColumnName}
    End Function

    ''' <summary>
    ''' Only Udalost has a number here, since Data is the other text column and has none.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Udalost() As Integer
            Get
                Return 30
            End Get
        End Property
    End Class
End Class

''' <summary>
''' Collection of clsLogSystemovy keyed by Int32, like the ID property.
''' </summary>
Public Class colLogSystemovy
    Inherits TableBasedCollection(Of clsLogSystemovy, Int32)

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class


''' <summary>
''' Read-only view of a LogWebu row; it links to a client through IDKlienti instead of a terminal
''' and adds the IDIS text column.
''' </summary>
Public Class clsLogWebu
    Inherits DataRowBasedObject
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    Protected Overrides Function GetLoadParams() As LoadParams

        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM LogWebu WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LogWebu"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
            .ConnectionName = "System"
            .TableName = "LogWebu"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colLogWebu"
            UpravLoadParams(GetLoadParams)
        End With
    End Function

    <System.Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property Data() As String
        Get
            Return Me("Data")
        End Get
    End Property

    Public ReadOnly Property ID() As Int32
        Get
            Return Me("ID")
        End Get
    End Property

    Public ReadOnly Property IDIS() As String
        Get
            Return Me("IDIS")
        End Get
    End Property

    Public ReadOnly Property Klient() As clsKlient
        Get
            ' Returns Nothing when IDKlienti yields Nothing; otherwise the client comes from the
            ' shared colKlienti collection.
            If Me("IDKlienti") Is Nothing Then Return Nothing Else Return colKlienti.GetItem(Me("IDKlienti"))
        End Get
    End Property

    Public ReadOnly Property Udalost() As String
        Get
            Return Me("Udalost")
        End Get
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property

    <PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            Return colUzivatele.GetItem(Me("Zmenil"))
        End Get
    End Property

    ''' <summary>
    ''' IDKlienti is reported as the Klient property; every other column keeps its own name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        If ColumnName = "IDKlienti" Then Return {"Klient"}
        Return {ColumnName}
    End Function

    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Udalost() As Integer
            Get
                Return 30
            End Get
        End Property
        ''' <summary>
        ''' IDIS shares the value 30 with Udalost.
        ''' </summary>
        Public ReadOnly Property IDIS() As Integer
            Get
                Return 30
            End Get
        End Property
    End Class
End Class

''' <summary>
''' Collection of clsLogWebu keyed by Int32.
''' </summary>
Public Class colLogWebu
    Inherits TableBasedCollection(Of clsLogWebu, Int32)

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class


''' <summary>
''' Collection of clsPodKontaPrevod items keyed by Int32, built from a DataTable like the others.
''' </summary>
Public Class colPodKontaPrevody
    Inherits TableBasedCollection(Of clsPodKontaPrevod, Int32)

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class


''' <summary>
''' Read-only view of a PopisyPohledavek row with text columns only and no links to other objects.
''' </summary>
Public Class clsPopisPohledavky
    Inherits DataRowBasedObject
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    Protected Overrides Function GetLoadParams() As LoadParams

        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM PopisyPohledavek WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM PopisyPohledavek"
            .PrimaryKeyNameForQuery = "ID"
            ' SmallStatic, unlike the log tables' timestamp-based mode.
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
            .ConnectionName = "System"
            .TableName = "PopisyPohledavek"
            .HasValue = True
            ' Both flags are False because this table has no Zmenil or Zmeneno column and the
            ' class exposes neither.
            .HasColumnZmenil = False
            .HasColumnZmeneno = False
            .CollectionName = "colPopisyPohledavek"
            UpravLoadParams(GetLoadParams)
        End With
    End Function

    <System.Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID() As Int32
        Get
            Return Me("ID")
        End Get
    End Property

    Public ReadOnly Property Popis() As String
        Get
            Return Me("Popis")
        End Get
    End Property

    Public ReadOnly Property TypSluzby() As String
        Get
            Return Me("TypSluzby")
        End Get
    End Property

    Public ReadOnly Property Zkratka() As String
        Get
            Return Me("Zkratka")
        End Get
    End Property

    ''' <summary>
    ''' Three numbers: 3 for TypSluzby, 5 for Zkratka and 50 for Popis; no setter in this class uses
    ''' them.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property TypSluzby() As Integer
            Get
                Return 3
            End Get
        End Property
        Public ReadOnly Property Zkratka() As Integer
            Get
                Return 5
            End Get
        End Property
        Public ReadOnly Property Popis() As Integer
            Get
                Return 50
            End Get
        End Property
    End Class
End Class

''' <summary>
''' Collection of clsPopisPohledavky keyed by Int32.
''' </summary>
Public Class colPopisyPohledavek
    Inherits TableBasedCollection(Of clsPopisPohledavky, Int32)

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class


''' <summary>
''' Editable row of PrehledyPouziti that links a clsPrehled to a clsUzivatel and carries a count and
''' a last-use date.
''' </summary>
Public Class clsPrehledPouziti
    Inherits DataRowBasedObject

    Protected Overrides Function GetLoadParams() As LoadParams

        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM PrehledyPouziti WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM PrehledyPouziti"
            .PrimaryKeyNameForQuery = "ID"
            ' LargeOnDemandUpdateIfPossible, unlike the small-table modes used by the classes
            ' above.
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
            .ConnectionName = "System"
            .TableName = "PrehledyPouziti"
            .HasValue = True
            .HasColumnZmenil = False
            .HasColumnZmeneno = False
            .CollectionName = "colPrehledyPouziti"
            UpravLoadParams(GetLoadParams)
        End With
    End Function

    <System.Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Int16, which matches the Int16 key of colPrehledyPouziti; the two must agree.
    ''' </summary>
    Public ReadOnly Property ID() As Int16
        Get
            Return Me("ID")
        End Get
    End Property

    ''' <summary>
    ''' The getter resolves IDPrehledy through colPrehledy and returns Nothing when the column
    ''' yields Nothing.
    ''' </summary>
    Public Property Prehled() As clsPrehled
        Get
            If Me("IDPrehledy") Is Nothing Then Return Nothing Else Return colPrehledy.GetItem(Me("IDPrehledy"))
        End Get
        Set(ByVal value As clsPrehled)
            ' Nothing is stored as DBNull.Value, otherwise only the object's ID is written; unlike
            ' the scalar setters, no MenimHodnotuPropertky check runs first.
            If value Is Nothing Then Me("IDPrehledy") = DBNull.Value Else Me("IDPrehledy") = value.ID
        End Set
    End Property

    Public Property Uzivatel() As clsUzivatel
        Get
            If Me("IDUzivatele") Is Nothing Then Return Nothing Else Return colUzivatele.GetItem(Me("IDUzivatele"))
        End Get
        Set(ByVal value As clsUzivatel)
            If value Is Nothing Then Me("IDUzivatele") = DBNull.Value Else Me("IDUzivatele") = value.ID
        End Set
    End Property

    Public Property NaposledyPouzit() As Date?
        Get
            Return Me("NaposledyPouzit")
        End Get
        Set(ByVal value As Date?)
            ' When MenimHodnotuPropertky returns False, the setter leaves without writing, so the
            ' column keeps its old value.
            If Not MenimHodnotuPropertky("NaposledyPouzit", value) Then Exit Property

            Me("NaposledyPouzit") = value
        End Set
    End Property

    ''' <summary>
    ''' Int16 count; the same check-then-write order as NaposledyPouzit.
    ''' </summary>
    Public Property Pocet() As Int16
        Get
            Return Me("Pocet")
        End Get
        Set(ByVal value As Int16)
            If Not MenimHodnotuPropertky("Pocet", value) Then Exit Property

            Me("Pocet") = value
        End Set
    End Property

    ''' <summary>
    ''' Both foreign keys are renamed: IDPrehledy to Prehled and IDUzivatele to Uzivatel; other
    ''' names pass through.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        If ColumnName = "IDPrehledy" Then Return {"Prehled"}
        If ColumnName = "IDUzivatele" Then Return {"Uzivatel"}
        Return {ColumnName}
    End Function
End Class

''' <summary>
''' Collection of clsPrehledPouziti keyed by Int16, matching its ID type.
''' </summary>
Public Class colPrehledyPouziti
    Inherits TableBasedCollection(Of clsPrehledPouziti, Int16)

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class


''' <summary>
''' Editable row of the Sloupce table that belongs to a clsTabulka; its text setters cut values to
''' the numbers in its DelkyRetezcu.
''' </summary>
Public Class clsSloupec
    Inherits DataRowBasedObject
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    Protected Overrides Function GetLoadParams() As LoadParams

        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM Sloupce WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Sloupce"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
            .ConnectionName = "System"
            .TableName = "Sloupce"
            .HasValue = True
            .HasColumnZmenil = False
            .HasColumnZmeneno = False
            .CollectionName = "colSloupce"
            UpravLoadParams(GetLoadParams)
        End With
    End Function

    <System.Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    ''' <summary>
    ''' Kept as a plain nullable Int16 and not resolved to an object, unlike Tabulka.
    ''' </summary>
    Public Property ForeignKey() As Int16?
        Get
            Return Me("ForeignKey")
        End Get
        Set(ByVal value As Int16?)
            If Not MenimHodnotuPropertky("ForeignKey", value) Then Exit Property

            Me("ForeignKey") = value
        End Set
    End Property

    Public ReadOnly Property ID() As Int16
        Get
            Return Me("ID")
        End Get
    End Property

    Public Property Tabulka() As clsTabulka
        Get
            If Me("IDTabulky") Is Nothing Then Return Nothing Else Return colTabulky.GetItem(Me("IDTabulky"))
        End Get
        Set(ByVal value As clsTabulka)
            ' Writes DBNull.Value for Nothing, otherwise the table's ID.
            If value Is Nothing Then Me("IDTabulky") = DBNull.Value Else Me("IDTabulky") = value.ID
        End Set
    End Property

    Public Property Nazev() As String
        Get
            Return Me("Nazev")
        End Get
        Set(ByVal value As String)
            ' MenimHodnotuPropertky sees the value before it is cut, e.g. a 250-character name is
            ' checked whole, and only its first 200 characters reach the column.
            If Not MenimHodnotuPropertky("Nazev", value) Then Exit Property

            ' Left cuts to at most 200 characters, the same number as DelkyRetezcu.Nazev; a
            ' Nothing value skips the cut and is written as Nothing.
            If value IsNot Nothing Then value = Left(value, 200)
            Me("Nazev") = value
        End Set
    End Property

    Public Property NazevROOS() As Int16
        Get
            Return Me("NazevROOS")
        End Get
        Set(ByVal value As Int16)
            If Not MenimHodnotuPropertky("NazevROOS", value) Then Exit Property

            Me("NazevROOS") = value
        End Set
    End Property

    Public Property Prehledy() As Boolean
        Get
            Return Me("Prehledy")
        End Get
        Set(ByVal value As Boolean)
            If Not MenimHodnotuPropertky("Prehledy", value) Then Exit Property

            Me("Prehledy") = value
        End Set
    End Property

    Public Property SpecialEnumData() As String
        Get
            Return Me("SpecialEnumData")
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("SpecialEnumData", value) Then Exit Property

            ' Same cut at 100 characters, matching DelkyRetezcu.SpecialEnumData.
            If value IsNot Nothing Then value = Left(value, 100)
            Me("SpecialEnumData") = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as a Byte, so only values 0 to 255 fit.
    ''' </summary>
    Public Property Typ() As Byte
        Get
            Return Me("Typ")
        End Get
        Set(ByVal value As Byte)
            If Not MenimHodnotuPropertky("Typ", value) Then Exit Property

            Me("Typ") = value
        End Set
    End Property

    ''' <summary>
    ''' Only IDTabulky is renamed, to Tabulka.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        If ColumnName = "IDTabulky" Then Return {"Tabulka"}
        Return {ColumnName}
    End Function

    ''' <summary>
    ''' Nazev (200) and SpecialEnumData (100) repeat the literals passed to Left in the setters, so
    ''' a change must be made in both places.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Nazev() As Integer
            Get
                Return 200
            End Get
        End Property
        Public ReadOnly Property SpecialEnumData() As Integer
            Get
                Return 100
            End Get
        End Property
    End Class
End Class

''' <summary>
''' Collection of clsSloupec keyed by Int16, matching its ID type.
''' </summary>
Public Class colSloupce
    Inherits TableBasedCollection(Of clsSloupec, Int16)

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class


''' <summary>
''' Editable row of SmenarnaHotovostPokladnyCastky linking a currency to a
''' clsSmenarnaHotovostPokladny with amounts; Zmenil and Zmeneno are read-only.
''' </summary>
Public Class clsSmenarnaHotovostPokladnyCastka
    Inherits DataRowBasedObject

    Protected Overrides Function GetLoadParams() As LoadParams

        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM SmenarnaHotovostPokladnyCastky WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM SmenarnaHotovostPokladnyCastky"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
            .ConnectionName = "System"
            .TableName = "SmenarnaHotovostPokladnyCastky"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colSmenarnaHotovostPokladnyCastky"
            UpravLoadParams(GetLoadParams)
        End With
    End Function

    <System.Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Nullable, so the amount may be absent, while StavPred below always needs a value.
    ''' </summary>
    Public Property Castka() As Decimal?
        Get
            Return Me("Castka")
        End Get
        Set(ByVal value As Decimal?)
            If Not MenimHodnotuPropertky("Castka", value) Then Exit Property

            Me("Castka") = value
        End Set
    End Property

    Public ReadOnly Property ID() As Int32
        Get
            Return Me("ID")
        End Get
    End Property

    Public Property Mena() As clsMena
        Get
            If Me("IDMeny") Is Nothing Then Return Nothing Else Return colMeny.GetItem(Me("IDMeny"))
        End Get
        Set(ByVal value As clsMena)
            ' Nothing becomes DBNull.Value, otherwise the currency's ID is stored in IDMeny.
            If value Is Nothing Then Me("IDMeny") = DBNull.Value Else Me("IDMeny") = value.ID
        End Set
    End Property

    Public Property SmenarnaHotovostPokladny() As clsSmenarnaHotovostPokladny
        Get
            ' The parent object comes from colSmenarnaHotovostPokladny by the stored ID, or
            ' Nothing when the column yields Nothing.
            If Me("IDSmenarnaHotovostPokladny") Is Nothing Then Return Nothing Else Return colSmenarnaHotovostPokladny.GetItem(Me("IDSmenarnaHotovostPokladny"))
        End Get
        Set(ByVal value As clsSmenarnaHotovostPokladny)
            If value Is Nothing Then Me("IDSmenarnaHotovostPokladny") = DBNull.Value Else Me("IDSmenarnaHotovostPokladny") = value.ID
        End Set
    End Property

    ''' <summary>
    ''' Non-nullable Decimal; it goes through the same MenimHodnotuPropertky check as Castka before
    ''' writing.
    ''' </summary>
    Public Property StavPred() As Decimal
        Get
            Return Me("StavPred")
        End Get
        Set(ByVal value As Decimal)
            If Not MenimHodnotuPropertky("StavPred", value) Then Exit Property

            Me("StavPred") = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only here; HasColumnZmeneno is True for this table in GetLoadParams.
    ''' </summary>
    Public ReadOnly Property Zmeneno() As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property

    <PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            Return colUzivatele.GetItem(Me("Zmenil"))
        End Get
    End Property

    ''' <summary>
    ''' Maps IDMeny to Mena and IDSmenarnaHotovostPokladny to SmenarnaHotovostPokladny; other names
    ''' are returned as they are.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        If ColumnName = "IDMeny" Then Return {"Mena"}
        If ColumnName = "IDSmenarnaHotovostPokladny" Then Return {"SmenarnaHotovostPokladny"}
        Return {ColumnName}
    End Function
End Class

''' <summary>
''' Collection of clsSmenarnaHotovostPokladnyCastka keyed by Int32, the type of its ID.
''' </summary>
Public Class colSmenarnaHotovostPokladnyCastky
    Inherits TableBasedCollection(Of clsSmenarnaHotovostPokladnyCastka, Int32)

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class
