' Represents one row of the Staty table as an object whose properties read and write named columns
' through the inherited indexer. GetLoadParams assembles the table, connection, key and query
' settings and then hands them to UpravLoadParams, which overrides some of them, so the final
' loading behaviour comes from both. String setters cut values to the lengths that DelkyRetezcu
' reports. JeVychozi ties one record to the default-state parameter shared through
' clsParametr.Jadro.
Imports cz.solrovan.common

Public Class clsStat
    Inherits cz.solrovan.common.DataRowBasedObject


    ''' <summary>
    ''' This runs last in GetLoadParams, so its values win: the initial load becomes a full SELECT
    ''' of Staty instead of the empty TOP 0 query set there.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As common.DataRowBasedObject.LoadParams)

        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic

        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Staty"

    End Sub

    ''' <summary>
    ''' Names the properties that validation requires to be filled; only Nazev is listed.
    ''' </summary>
    Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
        Return New String() {"Nazev"}
    End Function

    Public Overrides ReadOnly Property ToStringP() As String
        Get

            ' A record not yet saved is labelled by Roos.GRS(3767) instead of by its Nazev.
            If IsNew Then
                Return Roos.GRS(3767)
            End If

            Return Nazev

        End Get
    End Property

    Public Property JeVychozi() As Boolean
        Get
            ' An empty parameter text becomes -1 before the Short lookup; any other text must
            ' convert to a number, or CInt throws. The result is compared by reference, so this
            ' record is the default only if the collection returns this same instance.
            Dim StatIDParametr As clsStat = colStaty.GetItem(CShort(CInt(IIf(String.IsNullOrEmpty(clsParametr.Jadro.VychoziStat.Parametr.Data), -1, clsParametr.Jadro.VychoziStat.Parametr.Data))))
            Return StatIDParametr Is Me
        End Get
        Set(ByVal value As Boolean)
            ' Only a switch to True on a record that is not yet the default does anything. Setting
            ' False leaves the parameter untouched, though the notification below is still raised.
            If value AndAlso Not JeVychozi Then
                ' The previous default is kept so it can be told that its JeVychozi changed once
                ' the parameter points here and has been saved.
                Dim StarySoucasny As clsStat = clsParametr.Jadro.VychoziStat.Hodnota
                clsParametr.Jadro.VychoziStat.Hodnota = Me
                clsParametr.Jadro.VychoziStat.Parametr.SaveMe()
                If StarySoucasny IsNot Nothing Then
                    StarySoucasny.OnPropertyChanged("JeVychozi")
                End If
            End If
            OnPropertyChanged("JeVychozi")
        End Set
    End Property

    ''' <summary>
    ''' One shared instance serves every record, since all the limits are constants.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    Protected Overrides Function GetLoadParams() As common.DataRowBasedObject.LoadParams
        Dim LoadParams As New DataRowBasedObject.LoadParams

        LoadParams.LoadCommandForAllMembers = "SELECT * FROM Staty WHERE 1=1"
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Staty"
        LoadParams.PrimaryKeyNameForQuery = "ID"
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        LoadParams.ConnectionName = "System"
        LoadParams.TableName = "Staty"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True
        LoadParams.CollectionName = "colStaty"


        ' This is called after every default is set, so the override can replace any of them.
        UpravLoadParams(LoadParams)

        Return LoadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property
    Public Property FormatPSC() As String
        Get
            Return Me("FormatPSC")
        End Get
        Set(ByVal value As String)
 ' A False result from MenimHodnotuPropertky ends the setter with no write. Otherwise the value is
 ' cut to 10 characters, so "123 456 7890" becomes "123 456 78".
 if  (Not MenimHodnotuPropertky("FormatPSC", value)) then return
If Not value Is Nothing Then value = Left(value, 10)
Me("FormatPSC") =  value

        End set
    End Property
    Public ReadOnly Property ID() As System.Int16
        Get
            Return Me("ID")
        End Get
    End Property
    ''' <summary>
    ''' Backed by the IDRegiony column and resolved through colRegiony; assigning Nothing stores
    ''' DBNull in the column.
    ''' </summary>
    Public Property Region() As clsRegion
        Get
            If Me("IDRegiony") Is Nothing Then Return Nothing
            Return colRegiony.GetItem(Me("IDRegiony"))
        End Get
        Set(ByVal value As clsRegion)
            If value Is Nothing Then
                Me("IDRegiony") = DBNull.Value
            Else
                Me("IDRegiony") = value.ID
            End If
        End Set
    End Property
    Public Property Kod() As String
        Get
            Return Me("Kod")
        End Get
        Set(ByVal value As String)
 ' Same guard-then-truncate pattern as FormatPSC with a 3-character limit, so "ABCD" is stored as
 ' "ABC".
 if  (Not MenimHodnotuPropertky("Kod", value)) then return
If Not value Is Nothing Then value = Left(value, 3)
Me("Kod") =  value

        End set
    End Property
    Public Property Kod2() As String
        Get
            Return Me("Kod2")
        End Get
        Set(ByVal value As String)
 if  (Not MenimHodnotuPropertky("Kod2", value)) then return
If Not value Is Nothing Then value = Left(value, 3)
Me("Kod2") =  value

        End set
    End Property
    Public Property Nazev() As String
        Get
            Return Me("Nazev")
        End Get
        Set(ByVal value As String)
 ' Cut to 200 characters, matching DelkyRetezcu.Nazev.
 if  (Not MenimHodnotuPropertky("Nazev", value)) then return
If Not value Is Nothing Then value = Left(value, 200)
Me("Nazev") =  value

        End set
    End Property
    Public Property NazevEn() As String
        Get
            Return Me("NazevEn")
        End Get
        Set(ByVal value As String)
 if  (Not MenimHodnotuPropertky("NazevEn", value)) then return
If Not value Is Nothing Then value = Left(value, 200)
Me("NazevEn") =  value

        End set
    End Property
    Public Property Platny() As System.Boolean
        Get
            Return Me("Platny")
        End Get
        Set(ByVal value As System.Boolean)
 ' A Boolean needs no truncation; only the MenimHodnotuPropertky guard applies.
 if  (Not MenimHodnotuPropertky("Platny", value)) then return
Me("Platny") =  value

        End set
    End Property
    Public ReadOnly Property Zmeneno() As System.DateTime
        Get
            Return Me("Zmeneno")
        End Get
    End Property
    <PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            ' The Zmenil column holds a user key, narrowed to Short for the colUzivatele lookup.
            Return colUzivatele.GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    ''' <summary>
    ''' Maps a column name to the properties it backs: IDRegiony is exposed as Region, and every
    ''' other column by a property of the same name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDRegiony"
                Return New String() {"Region"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

    ''' <summary>
    ''' The lengths here must stay equal to the Left limits in the setters above. Only this assembly
    ''' can create an instance, through the Friend constructor.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property Kod() As Integer
            Get
                Return 3
            End Get
        End Property
        Public ReadOnly Property Nazev() As Integer
            Get
                Return 200
            End Get
        End Property
        Public ReadOnly Property Kod2() As Integer
            Get
                Return 3
            End Get
        End Property
        Public ReadOnly Property FormatPSC() As Integer
            Get
                Return 10
            End Get
        End Property
        Public ReadOnly Property NazevEn() As Integer
            Get
                Return 200
            End Get
        End Property
    End Class

End Class
