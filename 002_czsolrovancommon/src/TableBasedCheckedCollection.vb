''' <summary>
''' Položky kolekce s příznakem zaškrtnutí pro výběr v UI; CheckedIDs jsou ID zaškrtnutých.
''' Odvozené kolekce procházejí položky jako For Each Item In Me, proto třída nemá člen Item.
''' </summary>
Public Class TableBasedCheckedCollection(Of ItemType As {New, DataRowBasedObject}, IndexType)
    Implements IEnumerable(Of TableBasedCheckedCollection(Of ItemType, IndexType).CheckedItem)

    ''' <summary>
    ''' The list is filled once in the constructor, in the source collection's order. Later changes
    ''' to the source collection are not reflected.
    ''' </summary>
    Private ReadOnly mPolozky As New List(Of CheckedItem)

    ''' <summary>
    ''' Wraps one item with a Checked flag that raises PropertyChanged for binding.
    ''' </summary>
    Public Class CheckedItem
        Inherits clsPropertyChangedBase

        Private mChecked As Boolean
        Public ReadOnly Property Value As ItemType

        Public Sub New(ByVal Value As ItemType)
            Me.Value = Value
        End Sub

        Public Property Checked As Boolean
            Get
                Return mChecked
            End Get
            Set(value As Boolean)
                ' No event is raised when the value is unchanged.
                If mChecked = value Then Return
                mChecked = value
                OnPropertyChanged("Checked")
            End Set
        End Property
    End Class

    Public Sub New(ByVal Kolekce As TableBasedCollection(Of ItemType, IndexType))
        For Each Polozka As ItemType In Kolekce
            mPolozky.Add(New CheckedItem(Polozka))
        Next
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return mPolozky.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of CheckedItem) Implements IEnumerable(Of CheckedItem).GetEnumerator
        Return mPolozky.GetEnumerator
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mPolozky.GetEnumerator
    End Function

    Public Property CheckedIDs As IndexType()
        Get
            ' The IDs come in item order, each converted to IndexType.
            Return (From i In Me Where i.Checked Select CType(i.Value.ID, IndexType)).ToArray
        End Get
        Set(value As IndexType())
            For Each i In Me
                ' Every item is set, so an item whose ID is absent is unchecked, and an empty
                ' array unchecks all of them.
                i.Checked = value.Contains(CType(i.Value.ID, IndexType))
            Next
        End Set
    End Property

    ''' <summary>ID zaškrtnutých položek oddělená čárkou (pro IN (...)), prázdný text když nic.</summary>
    Public Function GetCheckedIDs() As String
        ' Each ID is formatted by NotNull as a T-SQL literal: IDs 3 and 7 give "3,7", and text IDs
        ' come out quoted as N'...'.
        Return String.Join(",", From i In Me Where i.Checked Select clsSQLDatabase.NotNull(i.Value.ID))
    End Function
End Class
