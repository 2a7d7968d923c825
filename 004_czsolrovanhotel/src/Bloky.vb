''' <summary>Reprezentuje jeden blok v hotelu</summary>
Public Class clsBlok
    Inherits cz.solrovan.common.clsViewModelBase
    Implements cz.solrovan.common.IID

    Private ReadOnly mProvoz As sys.clsProvoz
    Private mPatra As List(Of clsPatro)
    Private mPatraVzestupne As List(Of clsPatro)

    Friend Sub New(ByVal Provoz As sys.clsProvoz)
        mProvoz = Provoz
    End Sub

    ''' <summary>Vrací provoz bloku</summary>
    Public ReadOnly Property Provoz() As sys.clsProvoz
        Get
            Return mProvoz
        End Get
    End Property

    ''' <summary>Vrací seznam pater v bloku</summary>
    Public ReadOnly Property Patra() As List(Of clsPatro)
        Get
            ' The floor list is loaded on first access and then cached for the block's lifetime,
            ' so floors added later are not seen. If DejPatra returns Nothing, the field stays
            ' Nothing and the next access queries again.
            If mPatra Is Nothing Then
                mPatra = colPatra.DejPatra(Me)
            End If
            Return mPatra
        End Get
    End Property
    ''' <summary>Vrací seznam pater seřazený vzestupně</summary>
    Public ReadOnly Property PatraVzestupne() As List(Of clsPatro)
        Get
            If mPatraVzestupne Is Nothing Then
                ' This is a separate cache for ascending order, because Patra uses DejPatra's
                ' default descending order. Both lists share the same clsPatro instances from
                ' colPatra.
                mPatraVzestupne = colPatra.DejPatra(Me, common.SmerRazeni.Vzestupne)
            End If
            Return mPatraVzestupne
        End Get
    End Property


    ''' <summary>Vrací seznam pokojů v bloku</summary>
    Public ReadOnly Property Pokoje() As vcolPokoje
        Get
            ' A Static local inside an instance property is kept separately for each clsBlok, so
            ' each block creates its room collection once, on first access, and returns that same
            ' object afterwards.
            Static Seznam As New vcolPokoje(Me)
            Return Seznam
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return mProvoz.Nazev
    End Function

    Public ReadOnly Property ID As Object Implements common.IID.ID
        Get
            ' The ID is the operating unit's ID. DejBlok keeps one block per clsProvoz object, so
            ' the ID identifies the block.
            Return Me.Provoz.ID
        End Get
    End Property

End Class

Public Class colBloky
    ''' <summary>
    ''' This is a shared registry for the whole process. It holds at most one clsBlok per clsProvoz
    ''' object, and blocks are never removed from it.
    ''' </summary>
    Private Shared ReadOnly mBloky As New List(Of clsBlok)
    ''' <summary>Vrací blok, ke kterému je zadaný provoz přiřazen</summary>
    ''' <exception cref="ArgumentNullException"></exception>
    ''' <exception cref="ArgumentException"></exception>
    Public Shared Function DejBlok(ByVal Provoz As sys.clsProvoz) As clsBlok
        If Provoz Is Nothing Then
            Throw New ArgumentNullException("Provoz")
        End If
        ' Only operating units of the block type may be wrapped. Any other type is rejected before
        ' the registry is searched.
        If Provoz.IDkTypyProvozu <> sys.TypyProvozu.Blok Then
            Throw New ArgumentException("Typ provozu není blok")
        End If

        ' The match uses reference identity (Is). A different clsProvoz object with the same ID
        ' therefore gets its own new clsBlok instead of the existing one.
        DejBlok = mBloky.SingleOrDefault(Function(x) x.Provoz Is Provoz)
        If DejBlok Is Nothing Then
            DejBlok = New clsBlok(Provoz)
            mBloky.Add(DejBlok)
        End If
    End Function
    ''' <summary>Vrací všechny bloky hotelu (uzavřené i otevřené)</summary>
    Public Shared Function DejVsechnyBloky() As List(Of clsBlok)
        DejVsechnyBloky = New List(Of clsBlok)
        ' A new list is built on every call, but its items come from the registry. Repeated calls
        ' therefore return the same clsBlok objects in fresh lists.
        For Each Provoz In sys.colProvozy.Bloky
            DejVsechnyBloky.Add(DejBlok(Provoz))
        Next
    End Function

    Private Shared msBlokyCtecka As List(Of clsBlok)
    ''' <summary>Vrací kolekci bloků pro čtení</summary>
    Public Shared Function DejBlokyProCteni() As List(Of clsBlok)
        ' The read-only block list is filled once and then returned unchanged. Later changes to
        ' sys.colProvozy.DejBlokyCteni do not reach it.
        If msBlokyCtecka Is Nothing Then
            msBlokyCtecka = New List(Of clsBlok)
            For Each Provoz In sys.colProvozy.DejBlokyCteni
                msBlokyCtecka.Add(DejBlok(Provoz))
            Next
        End If
        Return msBlokyCtecka
    End Function

End Class

Public Class colVybraneBloky
    Inherits common.TableBasedCheckedCollection(Of sys.clsProvoz, Short)

    Public Sub New()
        MyBase.New(New sys.colProvozy(sys.colProvozy.Bloky.ToTable))
    End Sub
    Public Sub New(ByVal Where As String)
        ' The Where text is passed unchanged to sys.colProvozy.Bloky, which narrows the blocks
        ' offered in the checked collection.
        MyBase.New(New sys.colProvozy(sys.colProvozy.Bloky(Where).ToTable))
    End Sub
End Class

Public Class clsPatro
    Private ReadOnly mBlok As clsBlok
    Private ReadOnly mPatro As Short

    Friend Sub New(ByVal Blok As clsBlok, ByVal Patro As Short)
        mBlok = Blok
        mPatro = Patro
    End Sub

    ''' <summary>Vrací blok, do kterého patro patří</summary>
    Public ReadOnly Property Blok() As clsBlok
        Get
            Return mBlok
        End Get
    End Property
    ''' <summary>
    ''' Vrací číslo patra
    ''' </summary>
    Public ReadOnly Property Patro() As Short
        Get
            Return mPatro
        End Get
    End Property

    ''' <summary>Vrací seznam pokojů v patře</summary>
    Public ReadOnly Property Pokoje() As vcolPokoje
        Get
            ' As in clsBlok.Pokoje, the Static local is kept per floor instance, so the rooms are
            ' fetched once for each floor.
            Static Seznam As vcolPokoje = colPokoje.DejPokoje(Me)
            Return Seznam
        End Get
    End Property

    ''' <summary>Vrací seznam pokojů v dané době</summary>
    ''' <param name="KeDni">Den, pro který vrátí pokoje</param>
    Public Function DejPokojeVProvozu(ByVal KeDni As DateTime) As colPokoje
        ' Unlike Pokoje, this is not cached and asks colPokoje for a new collection for the given
        ' day on every call.
        Return colPokoje.DejPokoje(Me, KeDni)
    End Function

End Class

Public Class colPatra
    Private Shared ReadOnly mSeznam As New List(Of clsPatro)

    ''' <summary>Vrací dané patro v daném bloku</summary>
    ''' <param name="Patro">Číslo patra</param>
    ''' <param name="Blok">Blok, kterému patro patří</param>
    ''' <remarks>Pokud takové patro neexistuje, je založeno nové</remarks>
    Public Shared Function DejPatro(ByVal Blok As clsBlok, ByVal Patro As Short)
        ' A floor is identified by its block reference and its number. For example, asking twice
        ' for block A, floor 3 returns the same object, and only the first request creates it.
        Dim Item As clsPatro = mSeznam.SingleOrDefault(Function(x) x.Blok Is Blok AndAlso x.Patro = Patro)
        If Item Is Nothing Then
            Item = New clsPatro(Blok, Patro)
            mSeznam.Add(Item)
        End If
        Return Item
    End Function

    ''' <summary>Vrací všechna patra daného bloku</summary>
    Public Shared Function DejPatra(ByVal Blok As clsBlok, Optional ByVal Razeni As common.SmerRazeni = common.SmerRazeni.Sestupne) As List(Of clsPatro)
        Dim Patra As List(Of Short)

        DejPatra = New List(Of clsPatro)

        ' Any value other than Sestupne leads to the ascending database query.
        If Razeni = common.SmerRazeni.Sestupne Then
            Patra = HotelDB.DejPatraBloku(Blok)
        Else
            Patra = HotelDB.DejPatraBloku(Blok, common.SmerRazeni.Vzestupne)
        End If

        ' If the database returns Nothing, the caller receives Nothing rather than an empty list.
        If Patra Is Nothing Then Return Nothing
        For Each Item As Short In Patra
            DejPatra.Add(DejPatro(Blok, Item))
        Next
    End Function

End Class


Public Class colBookingTypyOmezeni
    Private Shared mSeznam As ObjectModel.ReadOnlyCollection(Of sys.clsPopisEnumu(Of BookingTypyOmezeni))
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property DejKolekci As ObjectModel.ReadOnlyCollection(Of sys.clsPopisEnumu(Of BookingTypyOmezeni))
        Get
            If mSeznam Is Nothing Then
                Dim Seznam As New List(Of sys.clsPopisEnumu(Of BookingTypyOmezeni))
                ' The descriptions are read from the database once, on first access, sorted by
                ' Popis. The read-only list then serves every later call.
                Dim Data = common.clsSQLDatabase.GetDatabase("Hotel").SQL("SELECT ID,Popis FROM kBookingTypyOmezeni ORDER BY Popis")
                For Each Row As DataRow In Data.Rows
                    ' Asc takes the character code of the first character of the ID column, and
                    ' that code becomes the enum value. For example, an ID of "A" gives 65.
                    Seznam.Add(New sys.clsPopisEnumu(Of BookingTypyOmezeni)(CType(Asc(Row("ID")), Byte), CType(Row("Popis"), String)))
                Next
                mSeznam = Seznam.AsReadOnly
            End If
            Return mSeznam
        End Get
    End Property

    Public Shared Function DejPopis(ByVal Hodnota As BookingTypyOmezeni) As String
        ' If no description matches the value, an empty string is returned instead of an
        ' exception.
        Dim Item = DejKolekci.SingleOrDefault(Function(x) x.ID = Hodnota)
        If Not Item Is Nothing Then
            Return Item.Popis
        Else
            Return ""
        End If
    End Function

End Class
