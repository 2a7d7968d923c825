' Represents one row of the TypySluzeb table as an object whose properties read and write the
' row's columns through the base indexer, and tells the base class how that table is loaded into
' the shared colTypySluzeb collection. GetLoadParams builds the load settings and then lets
' UpravLoadParams adjust them. String setters cut values to the lengths held in DelkyRetezcu, and
' Validace checks that Zkratka is filled and unique by scanning the shared collection.
Imports cz.solrovan.common

Public Class clsTypSluzby
    Inherits DataRowBasedObject

#Region "Privátní"
    '*** Konstanty

#End Region

#Region "OverridesKLS"
    ''' <summary>
    ''' GetLoadParams calls this last, so its SmallStatic replaces the value set there and
    ''' the shared collection is filled by LoadCommandForAllMembers.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic

    End Sub

    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' A new item shows the message text from GRS(3642) instead of its abbreviation, which
            ' may not be set yet.
            Return If(IsNew, GRS(3642), Zkratka) '"Nová zkratka-chybné hlášení"
        End Get
    End Property

    Protected Overrides Function Validace(PropertyName As String) As String
        'Datová validace
        Select Case PropertyName
            Case "Zkratka"
                ' A missing abbreviation fails here, before the uniqueness scan runs.
                If Zkratka Is Nothing OrElse Zkratka = "" Then Return GRS(4161) 'Chybný název."
                Dim ColTypySlyzeb As colTypySluzeb
                ColTypySlyzeb = colTypySluzeb.DejTypySluzeb
                ' A new item has no stored ID to exclude, so any existing item with the same
                ' abbreviation is a clash; an existing item skips its own ID, so saving it with
                ' its abbreviation unchanged passes.
                If IsNew Then
                    If ColTypySlyzeb.Where(Function(x) x.Zkratka = Zkratka).Count > 0 Then Return GRS(4348) '"Zadaná typ služby z hlediska zkratky již existuje"
                Else
                    If ColTypySlyzeb.Where(Function(x) x.Zkratka = Zkratka And Not ID = x.ID).Count > 0 Then Return GRS(4348) '"Zadaná typ služby z hlediska zkratky již existuje"
                End If
        End Select

        ' Other properties, and a Zkratka that passes both checks, fall through to the base
        ' validation.
        Return MyBase.Validace(PropertyName)
    End Function
#End Region

#Region "Do kódu definující vlastnosti objektů"
    ''' <summary>
    ''' One shared length table serves every instance through MaximalniDelka.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    '*** Popis parametrů pro objekty načítané do kolekce
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LoadParams As New DataRowBasedObject.LoadParams

        ' Teď mám povinnost zadat alespoň tyhle pole

        LoadParams.LoadCommandForAllMembers = _
            "SELECT * FROM TypySluzeb WHERE 1=1"

        ' TOP 0 returns the table's columns with no rows.
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM TypySluzeb"

        LoadParams.PrimaryKeyNameForQuery = "ID"

        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic


        LoadParams.ConnectionName = "System"

        LoadParams.TableName = "TypySluzeb"

        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True

        LoadParams.CollectionName = "colTypySluzeb"

        'Přizpůsobení konkrétnímu objektu (není-li to jinak, tak tedy možnost tuto metodu přepsat)
        UpravLoadParams(LoadParams)

        Return LoadParams
    End Function

    '*** Konstruktor
    <System.Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()

    End Sub

    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    ''' <summary>
    ''' The Friend constructor keeps code outside this assembly from creating more instances, and
    ''' the lengths match the cuts that the Popis and Zkratka setters apply.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        ReadOnly Property Zkratka As Integer
            Get
                Return 3
            End Get
        End Property
        ReadOnly Property Popis As Integer
            Get
                Return 50
            End Get
        End Property
    End Class

    '*** Vlastnosti
    Public ReadOnly Property ID As Short
        Get
            Return CShort(Me("ID"))
        End Get
    End Property

    Public Property Inkaso As Boolean
        Get
            Return CBool(Me("Inkaso"))
        End Get
        Set(value As Boolean)
            ' When MenimHodnotuPropertky returns False, the row is left untouched.
            If Not MenimHodnotuPropertky("Inkaso", value) Then Exit Property
            Me("Inkaso") = value
        End Set
    End Property



    Public Property Popis As String
        Get
            Return CStr(Me("Popis"))
        End Get
        Set(value As String)
            If Not MenimHodnotuPropertky("Popis", value) Then Exit Property
            ' The cut runs after the MenimHodnotuPropertky check, so that check sees the full
            ' value; for example, a 60-character text is stored as its first 50 characters.
            If Not value Is Nothing Then value = Left(value, 50)
            Me("Popis") = value
        End Set
    End Property
    Public Property Zkratka As String
        Get
            Return CStr(Me("Zkratka"))
        End Get
        Set(value As String)
            If Not MenimHodnotuPropertky("Zkratka", value) Then Exit Property
            ' For example, "ABCD" is stored as "ABC", and Nothing is stored as Nothing.
            If Not value Is Nothing Then value = Left(value, 3)
            Me("Zkratka") = value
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
            ' The stored user ID is converted to Short and resolved through colUzivatele.
            Return colUzivatele.GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

#End Region
End Class
