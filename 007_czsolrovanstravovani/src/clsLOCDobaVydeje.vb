' Represents one row of LOCDobyVydeje, a named time of serving with a colour and a byte ID, loaded
' through the same LoadParams pattern as the other LOC tables. It supplies its own display text,
' checks that Nazev is filled in, and publishes a fixed maximum length for Nazev through one
' shared DelkyRetezcu instance.
Imports cz.solrovan.common

Public Class clsLOCDobaVydeje

    Inherits DataRowBasedObject

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM LOCDobyVydeje WHERE 1=1"
    End Sub


    ''' <summary>
    ''' A row not yet stored shows a resource text instead of its name, which may still be empty.
    ''' </summary>
    Public Overrides ReadOnly Property ToStringP() As String
        Get
            If Me.IsNew Then Return GRS(4203) 'nový typ výdeje
            Return Me.Nazev
        End Get
    End Property

    ''' <summary>
    ''' Only Nazev is checked here: Nothing or an empty string returns the resource message. In
    ''' every other case, and for every other property, the base class decides.
    ''' </summary>
    Protected Overrides Function Validace(ByVal PropertyName As String) As String
        Select Case PropertyName
            Case "Nazev"
                If Me.Nazev Is Nothing OrElse Me.Nazev = "" Then Return GRS(4160) 'Je nutné zadat!
        End Select

        Return MyBase.Validace(PropertyName)
    End Function

    ''' <summary>
    ''' One instance serves every row. The Friend constructor keeps code outside the assembly from
    ''' creating more, and MaximalniDelka.Nazev gives 64.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    ''' <summary>
    ''' Delky retezcu jednotlivych vlastnosti
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()

        End Sub
        Public ReadOnly Property Nazev() As Int32
            Get
                Return 64
            End Get
        End Property

    End Class

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    ''' <summary>
    ''' UpravLoadParams is called last, so its SmallStatic load type and full-table initial query
    ''' replace the defaults set above.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams
        Dim ReturnValue As LoadParams = Nothing
        ReturnValue.LoadCommandForAllMembers = "SELECT * FROM LOCDobyVydeje WHERE 1=1"
        ReturnValue.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCDobyVydeje"
        ReturnValue.PrimaryKeyNameForQuery = "ID"
        ReturnValue.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        ReturnValue.ConnectionName = "Local"
        ReturnValue.TableName = "LOCDobyVydeje"
        ReturnValue.HasValue = True
        ReturnValue.HasColumnZmenil = False
        ReturnValue.HasColumnZmeneno = False
        ReturnValue.CollectionName = "colLOCDobyVydeje"
        UpravLoadParams(ReturnValue)
        Return ReturnValue
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property ID() As Byte
        Get
            Return Me("ID")
        End Get
    End Property

    Public ReadOnly Property Nazev() As String
        Get
            Return Me("Nazev")
        End Get
    End Property

    Public ReadOnly Property Barva() As Int32
        Get
            Return Me("Barva")
        End Get
    End Property


End Class
