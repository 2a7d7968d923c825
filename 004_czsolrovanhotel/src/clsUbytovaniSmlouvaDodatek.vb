' Wraps one row of the UbytovaniSmlouvyDodatky table, which holds addenda to accommodation
' contracts. It follows the pattern of clsUbytovaniSmlouva: the same load settings and override,
' the same signing call through HotelDB, and the same lookups of letter, stay and user. It adds
' UbytovaniSmlouva, which resolves the parent contract through the shared collection of
' clsUbytovaniSmlouva.
Imports cz.solrovan.common

Public Class clsUbytovaniSmlouvaDodatek
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Sets an empty first load and loading on demand. GetLoadParams calls this last, so these
    ''' settings override its TOP 0 query and LargeLoadInAdvance.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM UbytovaniSmlouvyDodatky WHERE 0=1"
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
    End Sub

    Public Sub PodepsatDodatek(ByVal Zpusob As ZpusobyPodpisu)
        ' Signing is done entirely in HotelDB with this addendum and the chosen method.
        HotelDB.PodepsatDodatek(Me, Zpusob)
    End Sub

    Private Shared ReadOnly mDelky As New DelkyRetezcu

    ''' <summary>
    ''' Default settings for the shared collection "colUbytovaniSmlouvyDodatky". The call to
    ''' UpravLoadParams at the end replaces the initial-load query and the load type.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams
        Dim Params As New LoadParams
        Params.LoadCommandForAllMembers = "SELECT * FROM UbytovaniSmlouvyDodatky WHERE 1=1"
        Params.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM UbytovaniSmlouvyDodatky"
        Params.PrimaryKeyNameForQuery = "ID"
        Params.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadInAdvance
        Params.ConnectionName = "Hotel"
        Params.TableName = "UbytovaniSmlouvyDodatky"
        Params.HasValue = True
        Params.HasColumnZmenil = True
        Params.HasColumnZmeneno = True
        Params.CollectionName = "colUbytovaniSmlouvyDodatky"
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

    Public ReadOnly Property ID() As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public ReadOnly Property Dopis() As sys.clsDopis
        Get
            If Me("IDDopisy") Is Nothing Then
                Return Nothing
            Else
                ' The letter ID is converted to Integer because the shared letter collection is
                ' keyed by Integer.
                Return TableBasedCollection(Of sys.clsDopis, Integer).GetItem(CInt(Me("IDDopisy")))
            End If
        End Get
    End Property

    Public ReadOnly Property kZpusobyPodpisu() As ObjectModel.ReadOnlyCollection(Of sys.clsPopisEnumu(Of ZpusobyPodpisu))
        Get
            Return colZpusobyPodpisu.DejKolekci
        End Get
    End Property

    Public ReadOnly Property ZpusobyPodpisuPopis() As String
        Get
            ' Returns the description whose ID matches the stored signing method, or an empty
            ' string if none matches. More than one match makes SingleOrDefault throw.
            Dim Popis As sys.clsPopisEnumu(Of ZpusobyPodpisu) = kZpusobyPodpisu.SingleOrDefault(Function(f) f.ID = IDkZpusobyPodpisu)
            If Popis IsNot Nothing Then
                Return Popis.Popis
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property IDkZpusobyPodpisu() As ZpusobyPodpisu
        Get
            ' Converts the character code of the stored one-character value to the enum;
            ' MaximalniDelka gives 1 for this column.
            Return Asc(Me("IDkZpusobyPodpisu"))
        End Get
    End Property

    Public ReadOnly Property Ubytovani() As clsUbytovani
        Get
            If Me("IDUbytovani") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsUbytovani, Integer).GetItem(CInt(Me("IDUbytovani")))
            End If
        End Get
    End Property

    Public ReadOnly Property UbytovaniSmlouva() As clsUbytovaniSmlouva
        Get
            If Me("IDUbytovaniSmlouvy") Is Nothing Then
                Return Nothing
            Else
                ' Resolves the parent contract, so an addendum can reach the contract's letter and
                ' signing state.
                Return TableBasedCollection(Of clsUbytovaniSmlouva, Integer).GetItem(CInt(Me("IDUbytovaniSmlouvy")))
            End If
        End Get
    End Property

    Public Property UzivatelZrusil() As sys.clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then
                Return Nothing
            Else
                ' User IDs are Short because the shared user collection is keyed by Short.
                Return TableBasedCollection(Of sys.clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZrusil")))
            End If
        End Get
        Set(ByVal value As sys.clsUzivatel)
            If value Is Nothing Then
                ' A cleared user is stored as DBNull, so the column returns to NULL.
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    Public ReadOnly Property Podepsano() As Date?
        Get
            Return CType(Me("Podepsano"), Date?)
        End Get
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil() As sys.clsUzivatel
        Get
            ' Unlike the other lookups, this one has no null check before CShort.
            Return TableBasedCollection(Of sys.clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Public Property Zruseno() As Date?
        Get
            Return CType(Me("Zruseno"), Date?)
        End Get
        Set(ByVal value As Date?)
            ' The value is written only when MenimHodnotuPropertky returns True.
            If Me.MenimHodnotuPropertky("Zruseno", value) Then
                Me("Zruseno") = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maps each changed column to the properties that depend on it. IDUbytovaniSmlouvy maps to
    ''' UbytovaniSmlouva, and IDkZpusobyPodpisu maps to both the enum and its description.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDDopisy"
                Return New String() {"Dopis"}
            Case "IDkZpusobyPodpisu"
                Return New String() {"IDkZpusobyPodpisu", "ZpusobyPodpisuPopis"}
            Case "IDUbytovani"
                Return New String() {"Ubytovani"}
            Case "IDUbytovaniSmlouvy"
                Return New String() {"UbytovaniSmlouva"}
            Case "IDUzivateleZrusil"
                Return New String() {"UzivatelZrusil"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property IDkZpusobyPodpisu() As Integer
            Get
                Return 1
            End Get
        End Property
    End Class
End Class
