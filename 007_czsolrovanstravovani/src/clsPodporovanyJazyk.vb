''' <summary>
''' Maps a row of the PodporovaneJazyky table to typed properties and pairs it with
''' colPodporovaneJazyky, keyed by the Byte ID. It also exposes fixed maximum string lengths through
''' one shared DelkyRetezcu instance. The Locale, Nazev and Zkratka setters cut incoming text to
''' those same lengths before writing the column.
''' </summary>
Public Class clsPodporovanyJazyk
    Inherits cz.solrovan.common.DataRowBasedObject
    ''' <summary>
    ''' Shared and created once, so every item's MaximalniDelka returns the same object.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
        Dim p As New LoadParams
        p.LoadCommandForAllMembers = "SELECT * FROM PodporovaneJazyky WHERE 1=1"
        p.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM PodporovaneJazyky"
        p.PrimaryKeyNameForQuery = "ID"
        p.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        p.ConnectionName = "Stravovani"
        p.TableName = "PodporovaneJazyky"
        p.HasValue = True
        ' Both flags are False here, and the class has no Zmeneno or Zmenil properties.
        p.HasColumnZmenil = False
        p.HasColumnZmeneno = False
        p.CollectionName = "colPodporovaneJazyky"
        UpravLoadParams(p)
        Return p
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> Public Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public Class DelkyRetezcu
        ''' <summary>
        ''' Friend constructor: outside this assembly, an instance can only be reached through
        ''' MaximalniDelka.
        ''' </summary>
        Friend Sub New()
        End Sub
        Public ReadOnly Property Zkratka As Integer
            Get
                Return 2
            End Get
        End Property
        Public ReadOnly Property Nazev As Integer
            Get
                Return 50
            End Get
        End Property
        Public ReadOnly Property Locale As Integer
            Get
                Return 5
            End Get
        End Property
    End Class

    Public ReadOnly Property ID() As Byte
        Get
            Return Me("ID")
        End Get
    End Property

    Public Property JeVychozi() As Boolean
        Get
            Return Me("JeVychozi")
        End Get
        Set(value As Boolean)
            If Not MenimHodnotuPropertky("JeVychozi", value) Then Return
            Me("JeVychozi") = value
        End Set
    End Property

    Public Property Locale() As String
        Get
            Return Me("Locale")
        End Get
        Set(value As String)
            If Not MenimHodnotuPropertky("Locale", value) Then Return
            ' Left keeps at most 5 characters, the Locale length in DelkyRetezcu, so "cs-CZ-x"
            ' becomes "cs-CZ". Shorter text passes unchanged, and Nothing skips the cut.
            If value IsNot Nothing Then value = Left(value, 5)
            Me("Locale") = value
        End Set
    End Property

    Public Property Nazev() As String
        Get
            Return Me("Nazev")
        End Get
        Set(value As String)
            If Not MenimHodnotuPropertky("Nazev", value) Then Return
            ' Cuts the text to 50 characters, the Nazev length in DelkyRetezcu.
            If value IsNot Nothing Then value = Left(value, 50)
            Me("Nazev") = value
        End Set
    End Property

    Public Property Zkratka() As String
        Get
            Return Me("Zkratka")
        End Get
        Set(value As String)
            If Not MenimHodnotuPropertky("Zkratka", value) Then Return
            ' Keeps at most two characters, matching Zkratka in DelkyRetezcu, so "cze" is stored
            ' as "cz".
            If value IsNot Nothing Then value = Left(value, 2)
            Me("Zkratka") = value
        End Set
    End Property

End Class
Public Class colPodporovaneJazyky
    Inherits cz.solrovan.common.TableBasedCollection(Of clsPodporovanyJazyk, Byte)
    Sub New(DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class
