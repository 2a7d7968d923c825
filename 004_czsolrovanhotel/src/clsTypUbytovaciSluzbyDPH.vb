''' <summary>
''' Wraps one row of the TypyUbytovacichSluzebDPH table on the Hotel connection, linking a service
''' type to a value of the SazbyDPH enumeration from the date in Zacatek. Each property reads and
''' writes its column by name through the base class indexer. Setters of the date properties first
''' pass the value through MenimHodnotuPropertky. Foreign-key properties turn stored IDs into
''' objects through the shared TableBasedCollection GetItem. GetLoadParams tells the base class how
''' to load the shared collection, while colTypyUbytovacichSluzebDPH builds its own collections from
''' a direct query per service type.
''' </summary>
Public Class clsTypUbytovaciSluzbyDPH
    Inherits cz.solrovan.common.DataRowBasedObject

    ''' <summary>
    ''' Runs last in GetLoadParams, so values set here replace the defaults set there, and load type
    ''' 1 (LargeLoadWhenNeeded) becomes SmallWithTimestampNoUpdates.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = cz.solrovan.common.DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        ' Not run under SmallWithTimestampNoUpdates, whose first load (all-members query AND 0=1)
        ' likewise brings no rows; GetItem loads them one by one.
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM TypyUbytovacichSluzebDPH"
    End Sub

    ''' <summary>
    ''' One instance serves every row, because MaximalniDelka returns this object. The Friend
    ''' constructor of DelkyRetezcu means only code in this assembly can create one.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
        Dim Params As New cz.solrovan.common.DataRowBasedObject.LoadParams
        ' The WHERE 1=1 tail lets the base class append further conditions with AND, as it does
        ' with AND 0=1.
        Params.LoadCommandForAllMembers = "SELECT * FROM TypyUbytovacichSluzebDPH WHERE 1=1"
        Params.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM TypyUbytovacichSluzebDPH"
        ' The key column ID is the same column the ID property reads as a Short.
        Params.PrimaryKeyNameForQuery = "ID"
        Params.SharedCollectionLoadType = cz.solrovan.common.DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadWhenNeeded
        Params.ConnectionName = "Hotel"
        Params.TableName = "TypyUbytovacichSluzebDPH"
        Params.HasValue = True
        Params.HasColumnZmenil = True
        Params.HasColumnZmeneno = True
        Params.CollectionName = "colTypyUbytovacichSluzebDPH"
        UpravLoadParams(Params)
        Return Params
    End Function

    ''' <summary>
    ''' The Obsolete attribute makes every direct call of this constructor produce a compiler
    ''' warning, while the collection can still create instances through it.
    ''' </summary>
    <System.Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID As Short
        Get
            Return CShort(Me("ID"))
        End Get
    End Property

    Public ReadOnly Property kSazbyDPH As System.Collections.ObjectModel.ReadOnlyCollection(Of cz.solrovan.sys.clsPopisEnumu(Of cz.solrovan.sys.SazbyDPH))
        Get
            Return cz.solrovan.sys.colSazbyDPH.DejKolekci
        End Get
    End Property

    Public ReadOnly Property SazbyDPHPopis As String
        Get
            ' SingleOrDefault returns Nothing when no entry has this ID, which yields the empty
            ' string below. It throws InvalidOperationException if two entries share the ID.
            Dim Popis As cz.solrovan.sys.clsPopisEnumu(Of cz.solrovan.sys.SazbyDPH) = kSazbyDPH.SingleOrDefault(Function(f) f.ID = IDkSazbyDPH)
            If Popis IsNot Nothing Then
                Return Popis.Popis
            Else
                Return ""
            End If
        End Get
    End Property

    Public Property IDkSazbyDPH As cz.solrovan.sys.SazbyDPH
        Get
            ' The column holds a single character, so MaximalniDelka.IDkSazbyDPH is 1. Asc turns
            ' that character into its code and casts it to the enum, and the setter stores Chr of
            ' the enum's number. For example, enum value 65 is stored as "A" and read back as 65.
            Return CType(Asc(Me("IDkSazbyDPH")), cz.solrovan.sys.SazbyDPH)
        End Get
        Set(ByVal value As cz.solrovan.sys.SazbyDPH)
            Me("IDkSazbyDPH") = Chr(value)
        End Set
    End Property

    Public Property TypUbytovaciSluzby As clsTypUbytovaciSluzby
        Get
            ' The object is looked up only when the indexer yields something other than Nothing.
            ' The stored value is narrowed with CShort and resolved through the shared collection.
            ' The setter writes DBNull.Value for Nothing and the object's ID otherwise.
            If Me("IDTypyUbytovacichSluzeb") Is Nothing Then
                Return Nothing
            Else
                Return cz.solrovan.common.TableBasedCollection(Of clsTypUbytovaciSluzby, Short).GetItem(CShort(Me("IDTypyUbytovacichSluzeb")))
            End If
        End Get
        Set(ByVal value As clsTypUbytovaciSluzby)
            If value Is Nothing Then
                Me("IDTypyUbytovacichSluzeb") = DBNull.Value
            Else
                Me("IDTypyUbytovacichSluzeb") = value.ID
            End If
        End Set
    End Property

    <cz.solrovan.common.PopisParametru(596)>
    Public Property UzivatelZadal As cz.solrovan.sys.clsUzivatel
        Get
            If Me("IDUzivateleZadal") Is Nothing Then
                Return Nothing
            Else
                Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZadal")))
            End If
        End Get
        Set(ByVal value As cz.solrovan.sys.clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZadal") = DBNull.Value
            Else
                Me("IDUzivateleZadal") = value.ID
            End If
        End Set
    End Property

    <cz.solrovan.common.PopisParametru(1430)>
    Public Property UzivatelZrusil As cz.solrovan.sys.clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then
                Return Nothing
            Else
                Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZrusil")))
            End If
        End Get
        Set(ByVal value As cz.solrovan.sys.clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    Public Property Zacatek As Date
        Get
            Return CDate(Me("Zacatek"))
        End Get
        Set(ByVal value As Date)
            ' Hodnota is handed to MenimHodnotuPropertky with the column name, and value is then
            ' read back from it, so whatever the call leaves in Hodnota is what gets stored. The
            ' column is written only when the call returns True. Zadano and Zruseno follow the
            ' same steps with a nullable Date, so Nothing can pass through.
            Dim Hodnota As Object = value
            Dim Menim As Boolean = MenimHodnotuPropertky("Zacatek", Hodnota)
            value = CDate(Hodnota)
            If Menim Then Me("Zacatek") = value
        End Set
    End Property

    Public Property Zadano As Date?
        Get
            Return CType(Me("Zadano"), Date?)
        End Get
        Set(ByVal value As Date?)
            Dim Hodnota As Object = value
            Dim Menim As Boolean = MenimHodnotuPropertky("Zadano", Hodnota)
            value = CType(Hodnota, Date?)
            If Menim Then Me("Zadano") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno As Date
        Get
            ' Zmeneno and Zmenil have no setter. GetLoadParams declares these two columns to the
            ' base class through HasColumnZmeneno and HasColumnZmenil.
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <cz.solrovan.common.PopisParametru(102)>
    Public ReadOnly Property Zmenil As cz.solrovan.sys.clsUzivatel
        Get
            ' Unlike the other user properties, this one has no Nothing check: the column goes
            ' straight into CShort and GetItem.
            Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Public Property Zruseno As Date?
        Get
            Return CType(Me("Zruseno"), Date?)
        End Get
        Set(ByVal value As Date?)
            Dim Hodnota As Object = value
            Dim Menim As Boolean = MenimHodnotuPropertky("Zruseno", Hodnota)
            value = CType(Hodnota, Date?)
            If Menim Then Me("Zruseno") = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the property names that read a given column. IDkSazbyDPH yields two names because
    ''' SazbyDPHPopis is computed from that column. ID columns map to their object properties, and
    ''' any other column maps to itself, so Zacatek gives {"Zacatek"}.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDkSazbyDPH"
                Return New String() {"IDkSazbyDPH", "SazbyDPHPopis"}
            Case "IDTypyUbytovacichSluzeb"
                Return New String() {"TypUbytovaciSluzby"}
            Case "IDUzivateleZadal"
                Return New String() {"UzivatelZadal"}
            Case "IDUzivateleZrusil"
                Return New String() {"UzivatelZrusil"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property IDkSazbyDPH As Integer
            Get
                ' The 1 matches the single character that the IDkSazbyDPH setter writes with Chr.
                Return 1
            End Get
        End Property
    End Class
End Class

Public Class colTypyUbytovacichSluzebDPH
    Inherits cz.solrovan.common.TableBasedCollection(Of clsTypUbytovaciSluzbyDPH, Short)


    ''' <summary>
    ''' Returns Nothing for a Nothing argument. Otherwise it runs its own query on the Hotel
    ''' connection rather than searching the shared table, so each call returns a new collection
    ''' with current data. The collection holds only non-cancelled rows of that service type,
    ''' ordered by Zacatek from earliest to latest.
    ''' </summary>
    Public Shared Function DejTypySluzebDPH(ByVal TypUbytovaciSluzby As clsTypUbytovaciSluzby) As colTypyUbytovacichSluzebDPH
        If TypUbytovaciSluzby Is Nothing Then Return Nothing

        Return New colTypyUbytovacichSluzebDPH(cz.solrovan.common.clsSQLDatabase.GetDatabase("Hotel").SQL("SELECT * FROM TypyUbytovacichSluzebDPH WHERE IDTypyUbytovacichSluzeb=" & cz.solrovan.common.clsSQLDatabase.NotNull(TypUbytovaciSluzby.ID) & " AND Zruseno IS NULL ORDER BY Zacatek"))
    End Function


    ''' <summary>
    ''' Wraps the DataTable it is given; DejTypySluzebDPH passes in its query result here.
    ''' </summary>
    Public Sub New(ByVal DT As Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class
