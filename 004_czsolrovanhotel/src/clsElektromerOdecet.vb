''' <summary>
''' Represents one electricity meter reading as a row of the ElektromeryOdecty table, linked to its
''' meter and to the user who entered it. GetLoadParams sets SmallStatic and an empty TOP 0 query as
''' defaults. UpravLoadParams then replaces them with on-demand loading and an initial query limited
''' to about the last two months of readings. Each writable scalar property passes its value through
''' MenimHodnotuPropertky before writing the column, while the meter and user references store only
''' an ID or DBNull. TranslateColumnNameToProperty ties the two foreign-key columns to those
''' reference properties.
''' </summary>
Public Class clsElektromerOdecet
    Inherits cz.solrovan.common.DataRowBasedObject


#Region " Virtuální procedury "
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        ' DATEADD(m, -2, GETDATE()) is evaluated on the database server, so a reading dated two
        ' and a half months back is not in the initial table. Newest readings come first, and
        ' readings with the same DatumOdectu are ordered by Zadano, newest entry first.
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM ElektromeryOdecty WHERE DatumOdectu > DATEADD(m, -2, GETDATE()) ORDER BY DatumOdectu DESC, Zadano DESC"
    End Sub

#End Region

#Region " Konstruktor "
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LoadParams As New DataRowBasedObject.LoadParams
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM ElektromeryOdecty WHERE 1=1"
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM ElektromeryOdecty"
        LoadParams.PrimaryKeyNameForQuery = "ID"
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        LoadParams.ConnectionName = "Hotel"
        LoadParams.TableName = "ElektromeryOdecty"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True
        LoadParams.CollectionName = "colElektromeryOdecty"
        UpravLoadParams(LoadParams)
        Return LoadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region " Vlastnosti "

    Public Property CenaZaOsobu As [Decimal]
        Get
            Return CDec(MyBase.Item("CenaZaOsobu"))
        End Get
        Set(ByVal value As [Decimal])
            Dim NovaHodnota As [Decimal] = value
            ' The value stored is NovaHodnota, so any change MenimHodnotuPropertky makes to it
            ' applies. When it returns False, the row is not touched.
            If MyBase.MenimHodnotuPropertky("CenaZaOsobu", NovaHodnota) Then value = NovaHodnota Else Return

            Me.Item("CenaZaOsobu") = value
        End Set
    End Property

    ''' <summary>
    ''' DatumOdectu drives both the two-month cut-off and the main sort order of the initial load.
    ''' </summary>
    Public Property DatumOdectu As DateTime
        Get
            Return CDate(MyBase.Item("DatumOdectu"))
        End Get
        Set(ByVal value As DateTime)
            Dim NovaHodnota As DateTime = value
            If MyBase.MenimHodnotuPropertky("DatumOdectu", NovaHodnota) Then value = NovaHodnota Else Return

            Me.Item("DatumOdectu") = value
        End Set
    End Property

    Public Property Hodnota As [Double]
        Get
            Return CDbl(MyBase.Item("Hodnota"))
        End Get
        Set(ByVal value As [Double])
            Dim NovaHodnota As [Double] = value
            If MyBase.MenimHodnotuPropertky("Hodnota", NovaHodnota) Then value = NovaHodnota Else Return

            Me.Item("Hodnota") = value
        End Set
    End Property

    ''' <summary>
    ''' Readings use an Int32 key, while meters and users are looked up by Int16.
    ''' </summary>
    Public ReadOnly Property ID As [Int32]
        Get
            Return CInt(MyBase.Item("ID"))
        End Get
    End Property

    Public Property Elektromer As clsElektromer
        Get
            ' A set IDElektromery is resolved through the shared clsElektromer collection by its
            ' Int16 ID.
            If Me.Item("IDElektromery") Is Nothing Then
                Return Nothing
            Else
                Return common.TableBasedCollection(Of clsElektromer, Short).GetItem(CType(Me.Item("IDElektromery"), Int16))
            End If
        End Get
        Set(ByVal value As clsElektromer)
            ' Clearing the meter writes DBNull.Value; otherwise only the meter's ID is stored.
            ' This setter writes the column directly, without MenimHodnotuPropertky.
            If value Is Nothing Then
                Me.Item("IDElektromery") = DBNull.Value
            Else
                Me.Item("IDElektromery") = value.ID
            End If
        End Set
    End Property

    <common.PopisParametru(596)>
    Public Property UzivatelZadal As sys.clsUzivatel
        Get
            ' Same lookup and clearing as Elektromer, against the shared clsUzivatel collection.
            If Me.Item("IDUzivateleZadal") Is Nothing Then
                Return Nothing
            Else
                Return common.TableBasedCollection(Of sys.clsUzivatel, Short).GetItem(CType(Me.Item("IDUzivateleZadal"), Int16))
            End If
        End Get
        Set(ByVal value As sys.clsUzivatel)
            If value Is Nothing Then
                Me.Item("IDUzivateleZadal") = DBNull.Value
            Else
                Me.Item("IDUzivateleZadal") = value.ID
            End If
        End Set
    End Property

    Public Property PocetOsob As Int16
        Get
            Return CShort(MyBase.Item("PocetOsob"))
        End Get
        Set(ByVal value As Int16)
            Dim NovaHodnota As Int16 = value
            If MyBase.MenimHodnotuPropertky("PocetOsob", NovaHodnota) Then value = NovaHodnota Else Return

            Me.Item("PocetOsob") = value
        End Set
    End Property

    Public Property Rozdil As [Double]
        Get
            Return CDbl(MyBase.Item("Rozdil"))
        End Get
        Set(ByVal value As [Double])
            Dim NovaHodnota As [Double] = value
            ' Rozdil is stored exactly as given. Nothing in this class computes it from Hodnota or
            ' from earlier readings.
            If MyBase.MenimHodnotuPropertky("Rozdil", NovaHodnota) Then value = NovaHodnota Else Return

            Me.Item("Rozdil") = value
        End Set
    End Property

    Public Property Zadano As DateTime
        Get
            Return CDate(MyBase.Item("Zadano"))
        End Get
        Set(ByVal value As DateTime)
            Dim NovaHodnota As DateTime = value
            ' Zadano is written like any other column here, and it is also the second sort key of
            ' the initial load.
            If MyBase.MenimHodnotuPropertky("Zadano", NovaHodnota) Then value = NovaHodnota Else Return

            Me.Item("Zadano") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno As DateTime
        Get
            Return CDate(MyBase.Item("Zmeneno"))
        End Get
    End Property

    <common.PopisParametru(102)> Public ReadOnly Property Zmenil As sys.clsUzivatel
        Get
            ' Resolves the Zmenil column to a user through the shared clsUzivatel collection by
            ' its Int16 ID.
            Return common.TableBasedCollection(Of sys.clsUzivatel, Short).GetItem(CType(Me.Item("Zmenil"), Int16))
        End Get
    End Property


#End Region

#Region " Implementace potomků "
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        ' Both foreign-key columns map to the reference properties that expose them: IDElektromery
        ' to Elektromer and IDUzivateleZadal to UzivatelZadal. Every other column keeps its own
        ' name.
        Select Case ColumnName
            Case "IDElektromery"
                Return {"Elektromer"}

            Case "IDUzivateleZadal"
                Return {"UzivatelZadal"}

            Case Else
                Return New String() {ColumnName}
        End Select
    End Function
#End Region

End Class
