' Wraps rows of the TypySurovin table as objects and exposes them through one shared collection
' sorted by name. The entity builds its load settings in GetLoadParams and then passes them
' through UpravLoadParams, whose values replace the defaults. Text setters first ask
' MenimHodnotuPropertky whether to write, then trim to the lengths that MaximalniDelka also
' reports. The collection's shared constructor sorts the shared table's default view before
' creating the single instance that DejTypSurovin returns.
Imports System.Data.Sql
Imports System.ComponentModel

Imports cz.solrovan
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsTypSuroviny
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Runs last in GetLoadParams, so this full select replaces the TOP 0 query set there, which
    ''' would fetch no rows.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM TypySurovin"

    End Sub

    Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
        ' Names are matched to properties as plain strings, so a renamed property must be renamed
        ' here too.
        Return {"Nazev", "Zkratka"}
    End Function


    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' An unsaved object shows GRS(4193) instead of Nazev, which may still be empty.
            If IsNew Then
                Return GRS(4193)
            Else
                Return Me.Nazev
            End If
        End Get
    End Property

#Region "CRUD_RUZNE"
    ''' <summary>
    ''' These limits must stay equal to the Left() lengths in the Nazev and Zkratka setters, which
    ''' do not read them.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Zkratka As Integer
            Get
                Return 6
            End Get
        End Property
        Public ReadOnly Property Nazev As Integer
            Get
                Return 64
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One instance serves every object, and the Friend constructor keeps other assemblies from
    ''' creating more.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
#End Region

#Region "Loading"
    Protected Overrides Function GetLoadParams() As LoadParams
        GetLoadParams = New LoadParams
        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM TypySurovin WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM TypySurovin"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
            .ConnectionName = "Stravovani"
            .TableName = "TypySurovin"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colTypySurovin"

        End With

        ' Called after the defaults are set, so any value it assigns wins.
        UpravLoadParams(GetLoadParams)
    End Function
#End Region

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New()
    End Sub

#Region "Konstruktory"


    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property
#End Region

#Region "Vlastnosti"
    Public ReadOnly Property ID As Int16
        Get
            Return Me("ID")
        End Get
    End Property


    <PopisParametru(1430)>
    Public Property UzivatelZrusil As clsUzivatel
        Get
            ' Resolves the stored ID through the shared user collection and returns Nothing when
            ' no ID comes back.
            Dim IDUzivatele = Me("IDUzivateleZrusil")
            If IDUzivatele Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsUzivatel, Int16).GetItem(CShort(IDUzivatele))
        End Get
        Set(value As clsUzivatel)
            ' Clearing the user writes DBNull to the column, not Nothing.
            If value Is Nothing Then
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property
    Public Property Nazev As String
        Get
            Return Me("Nazev")
        End Get
        Set(value As String)
            If Not MenimHodnotuPropertky("Nazev", value) Then Exit Property
            ' Trimming happens after the change check, so MenimHodnotuPropertky sees the untrimmed
            ' text; a 70-character name keeps its first 64.
            If value IsNot Nothing Then value = Left(value, 64)
            Me("Nazev") = value
        End Set
    End Property
    Public Property Zkratka As String
        Get
            Return Me("Zkratka")
        End Get
        Set(value As String)
            If Not MenimHodnotuPropertky("Zkratka", value) Then Exit Property
            ' For example, "ABCDEFGH" is stored as "ABCDEF", and Nothing passes through unchanged.
            If value IsNot Nothing Then value = Left(value, 6)
            Me("Zkratka") = value
        End Set
    End Property
    Public ReadOnly Property Zmeneno As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            ' Unlike UzivatelZrusil, there is no Nothing check, so the Zmenil column is assumed to
            ' hold a user ID.
            Return TableBasedCollection(Of clsUzivatel, Int16).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property
    Public Property Zruseno As Date?
        Get
            Return Me("Zruseno")
        End Get
        Set(value As Date?)
            If Not MenimHodnotuPropertky("Zruseno", value) Then Exit Property
            Me("Zruseno") = value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' The cancelling-user column maps to UzivatelZrusil; every other column shares its property's
    ''' name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDUzivateleZrusil"
                Return {"UzivatelZrusil"}
            Case Else
                Return {ColumnName}
        End Select
    End Function
End Class

Public Class colTypySurovin
    Inherits TableBasedCollection(Of clsTypSuroviny, Int16)


    Shared Sub New()
        ' The sort is set before the instance is built over the same shared table.
        SharedDataTable.DefaultView.Sort = "Nazev"

        mMyCollection = New colTypySurovin(SharedDataTable)
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Private Shared ReadOnly mMyCollection As colTypySurovin
    Public Shared Function DejTypSurovin() As colTypySurovin
        Return mMyCollection
    End Function

#Region "Konstruktory"
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
#End Region

End Class
