' Wraps rows of TypyZalozekTS as objects that also carry in-memory state: a check flag and an
' observable list of linked ITypZalozkyTSJidelnicek items. Loading follows the same pattern as
' clsTypSuroviny, with UpravLoadParams replacing the empty initial load by a full select. Poradi
' holds the position among non-cancelled rows. MoveUp and MoveDown swap it with the neighbour
' found in DejNezruseneTypyZalozekTS, save both rows and refresh the shared table. Setting
' IsChecked pushes the flag into each linked item, and changes to Nazev or Zkratka also raise
' notifications for NazevProTVControll and ToStringP.
Imports System.Collections.ObjectModel
Imports cz.solrovan
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsTypZalozkyTS
    Inherits DataRowBasedObject
    Implements ITypZalozkyTSJidelnicek

    ''' <summary>
    ''' Kept only in memory; it is not a column of the row.
    ''' </summary>
    Private mIsChecked As Boolean = False
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM TypyZalozekTS"

    End Sub

    Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
        Return {"Nazev", "Zkratka"}
    End Function

    ''' <summary>
    ''' NazevProTVControll and ToStringP are built from Nazev and Zkratka, so listeners would
    ''' otherwise keep the old text.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(PropertyName As String)
        MyBase.OnPropertyChanged(PropertyName)
        Select Case PropertyName
            Case "Nazev", "Zkratka"
                OnPropertyChanged("NazevProTVControll")
                OnPropertyChanged("ToStringP")
        End Select
    End Sub
#Region "Vlastnosti"
    Public ReadOnly Property NazevProTVControll As String Implements ITypZalozkyTSJidelnicek.NazevProTVControll
        Get
            ' For example, Zkratka "PO" and Nazev "Polévka" give "PO Polévka".
            Return Zkratka & " " & Nazev
        End Get
    End Property

    Public Overrides ReadOnly Property ToStringP As String
        Get
            If IsNew Then
                Return GRS(4279)
            Else
                Return Me.Nazev
            End If
        End Get
    End Property

    Public ReadOnly Property ObsahujeProdukty As Boolean
        Get
            ' Queries StravovaniDB on every read, and nothing is cached.
            Return StravovaniDB.ObsahujeProdukty(Me)
        End Get
    End Property

    ''' <summary>
    ''' Assigning a new list does not touch IsChecked, so its items keep their own JeZobrazovano
    ''' until the flag changes.
    ''' </summary>
    Public Property Jidelnicky As ObservableCollection(Of ITypZalozkyTSJidelnicek)
        Get
            Return mJidelnicky
        End Get
        Set(value As ObservableCollection(Of ITypZalozkyTSJidelnicek))
            mJidelnicky = value
            OnPropertyChanged("Jidelnicky")
        End Set
    End Property
    Public Property IsChecked As Boolean
        Get
            Return mIsChecked
        End Get
        Set(value As Boolean)
            ' Returning on an unchanged value avoids pushing the flag to every linked item again
            ' and raising a redundant notification.
            If mIsChecked = value Then Exit Property
            mIsChecked = value
            NastavCheckedJidelnicky()
            OnPropertyChanged("IsChecked")

        End Set
    End Property
    ''' <summary>
    ''' The view is ordered by Poradi, so Last holds the highest position: positions 1, 2 and 5 give
    ''' 6, and an empty view gives 1. A last value of 255 makes CByte throw OverflowException.
    ''' </summary>
    Public Sub NastavNejvyssiPoradi()
        If colTypyZalozekTS.DejNezruseneTypyZalozekTS.Count > 0 Then
            Dim HodnotaPoradi = CInt(colTypyZalozekTS.DejNezruseneTypyZalozekTS.Last.Poradi)
            Poradi = CByte(HodnotaPoradi + 1)
        Else
            Poradi = 1
        End If
    End Sub

    Public Sub ZrusPoradi()
        ' Positions from NastavNejvyssiPoradi start at 1, so 0 sits below all of them.
        Poradi = 0
    End Sub
    Public Sub MoveUp()
        Const Hodnota As Integer = 1

        ' Position 1 is the top, so no move happens. If Poradi is Nothing, the comparison yields
        ' Nothing, If treats it as False, and nothing moves either.
        Dim PodminkaPoradi = (Me.Poradi = Hodnota) = False
        If PodminkaPoradi Then
            ' The neighbour is updated first. At position 3, the item at 2 is given 3 and saved,
            ' and then this item becomes 2.
            For Each TypZalozky As clsTypZalozkyTS In colTypyZalozekTS.DejNezruseneTypyZalozekTS
                If TypZalozky.Poradi = Poradi - Hodnota Then
                    TypZalozky.Poradi = Me.Poradi
                    TypZalozky.SaveMe()
                End If
            Next
            Poradi = CByte(CInt(Poradi) - Hodnota)

            SaveMe()
            ' Called once, after both rows are saved.
            colTypyZalozekTS.UpdateSharedTable()
        End If

    End Sub
    Public Sub MoveDown()
        Const Hodnota As Integer = 1

        ' The last non-cancelled row holds the highest position and cannot move lower.
        Dim PodminkaPoradi = (Poradi = colTypyZalozekTS.DejNezruseneTypyZalozekTS.Last.Poradi) = False
        If PodminkaPoradi Then
            For Each TypZalozky As clsTypZalozkyTS In colTypyZalozekTS.DejNezruseneTypyZalozekTS
                ' Mirror of MoveUp: at position 3, the item at 4 takes 3 and is saved, and then
                ' this item becomes 4.
                If TypZalozky.Poradi = Poradi + Hodnota Then
                    TypZalozky.Poradi = Me.Poradi
                    TypZalozky.SaveMe()
                End If
            Next
            Poradi = CByte(CInt(Poradi) + Hodnota)

            SaveMe()
            colTypyZalozekTS.UpdateSharedTable()
        End If
    End Sub
    ''' <summary>
    ''' Copies the check flag into JeZobrazovano on each linked item, cast to clsJidelnicek.
    ''' </summary>
    Private Sub NastavCheckedJidelnicky()
        If Jidelnicky.Count > 0 Then
            For Each vlastnostJidelnicku As ITypZalozkyTSJidelnicek In Jidelnicky
                TryCast(vlastnostJidelnicku, clsJidelnicek).JeZobrazovano = mIsChecked
            Next
        End If
    End Sub
    ''' <summary>
    ''' Unlike the IsChecked setter, this skips NastavCheckedJidelnicky, so linked items keep their
    ''' JeZobrazovano. The notification is raised even when the flag was already False.
    ''' </summary>
    Public Sub NastavUnCheckedTypZalozky()
        mIsChecked = False
        OnPropertyChanged("IsChecked")
    End Sub

#End Region

#Region "CRUD_RUZNE"
    ''' <summary>
    ''' Must match the Left() lengths in the Nazev and Zkratka setters below.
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

    Private Shared ReadOnly mDelky As New DelkyRetezcu
#End Region

    ''' <summary>
    ''' Starts as an empty list, so NastavCheckedJidelnicky has a list to iterate before any list is
    ''' assigned.
    ''' </summary>
    Private mJidelnicky As ObservableCollection(Of ITypZalozkyTSJidelnicek) = New ObservableCollection(Of ITypZalozkyTSJidelnicek)

#Region "Loading"
    Protected Overrides Function GetLoadParams() As LoadParams
        GetLoadParams = New LoadParams
        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM TypyZalozekTS WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM TypyZalozekTS"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
            .ConnectionName = "Stravovani"
            .TableName = "TypyZalozekTS"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colTypyZalozekTS"

        End With

        ' Its values override the defaults set above.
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
            ' Returns Nothing when no ID comes back; otherwise the user is looked up in the shared
            ' user collection.
            Dim IDUzivatele = Me("IDUzivateleZrusil")
            If IDUzivatele Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsUzivatel, Int16).GetItem(CShort(IDUzivatele))
        End Get
        Set(value As clsUzivatel)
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
            If value IsNot Nothing Then value = Left(value, 64)
            Me("Nazev") = value
        End Set
    End Property
    ''' <summary>
    ''' MoveUp, MoveDown and NastavNejvyssiPoradi all read this value.
    ''' </summary>
    Public Property Poradi As Byte?
        Get
            Return Me("Poradi")
        End Get
        Set(value As Byte?)
            If Not MenimHodnotuPropertky("Poradi", value) Then Exit Property
            Me("Poradi") = value
        End Set
    End Property
    Public Property Zkratka As String
        Get
            Return Me("Zkratka")
        End Get
        Set(value As String)
            If Not MenimHodnotuPropertky("Zkratka", value) Then Exit Property
            ' For example, "ABCDEFGH" is stored as "ABCDEF".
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
    ''' The cancelling-user column maps to UzivatelZrusil; every other column keeps its own name.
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


Public Class colTypyZalozekTS
    Inherits TableBasedCollection(Of clsTypZalozkyTS, Int16)


    Shared Sub New()
        ' The default view sorts by Zkratka and Nazev, unlike the Poradi order of
        ' DejNezruseneTypyZalozekTS.
        SharedDataTable.DefaultView.Sort = "Zkratka, Nazev"

        mMyCollection = New colTypyZalozekTS(SharedDataTable)
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Private Shared ReadOnly mMyCollection As colTypyZalozekTS
    Public Shared Function DejNezruseneTypyZalozekTS() As vcolTypyZalozekTS
        ' The Static local builds this view on the first call and returns the same instance
        ' afterwards. The view holds only rows with no Zruseno, ordered by Poradi then Zkratka.
        Static Dummy As New vcolTypyZalozekTS("Zruseno IS NULL", "Poradi, Zkratka")

        Return Dummy
    End Function
    Public Shared Function DejTypyZalozekTS() As colTypyZalozekTS
        Return mMyCollection
    End Function

#Region "Konstruktory"
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
#End Region

End Class
