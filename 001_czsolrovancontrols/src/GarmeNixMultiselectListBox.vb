' A multi-selection ListBox that mirrors its selection into three dependency properties: a sorted,
' comma-joined display text, a comma-joined ID string that binds two-way, and a mirror list.
' Selection changes go through selection_Changed into SelectedItems2, SelectedItemsText and
' SelectedIDs. Values assigned to SelectedIDs or SelectedItems2 go back into SelectedItems through
' their change callbacks. Those callbacks detach the SelectionChanged handler while they edit
' SelectedItems and reattach it afterwards, so their own edits are not mirrored back. When the
' DataContext view model raises Closing, mZavirani makes selection_Changed ignore all further
' changes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports cz.solrovan.common
Imports System.Reflection
Imports System.Windows.Interactivity
Imports System.Windows.Data

Public Class GarmeNixMultiselectListBox
    Inherits System.Windows.Controls.ListBox

    ''' <summary>
    ''' True once the current view model has raised Closing. It is reset to False in the constructor
    ''' and whenever the DataContext becomes a clsViewModelBase.
    ''' </summary>
    Private mZavirani As Boolean

#Region " DependencyProperty ZobrazitVyberVseho "

    ''' <summary>
    ''' Defaults to True and binds two-way by default; nothing in this class reads it.
    ''' </summary>
    Public Shared ReadOnly ZobrazitVyberVsehoProperty As DependencyProperty = _
           DependencyProperty.Register("ZobrazitVyberVseho", _
           GetType(Boolean), _
           GetType(GarmeNixMultiselectListBox), _
           New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    Public Property ZobrazitVyberVseho() As Boolean
        Get
            Return GetValue(ZobrazitVyberVsehoProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ZobrazitVyberVsehoProperty, value)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Registered read-only, so only nastavText can write it through this private key, and bindings
    ''' can only read it.
    ''' </summary>
    Private Shared ReadOnly SelectedItemsTextPropertyKey As DependencyPropertyKey = _
       DependencyProperty.RegisterReadOnly("SelectedItemsText", _
       GetType(String), _
       GetType(GarmeNixMultiselectListBox), _
       New FrameworkPropertyMetadata(Nothing))
    Public Shared ReadOnly SelectedItemsTextProperty As DependencyProperty = SelectedItemsTextPropertyKey.DependencyProperty
    ''' <summary>
    ''' Every new value runs SelectedItems2_PropertyChanged, which pushes the list contents into
    ''' SelectedItems.
    ''' </summary>
    Public Shared ReadOnly SelectedItems2Property As DependencyProperty = _
       DependencyProperty.Register("SelectedItems2", _
       GetType(Collections.IList), _
       GetType(GarmeNixMultiselectListBox), _
       New FrameworkPropertyMetadata(AddressOf SelectedItems2_PropertyChanged))
    ''' <summary>
    ''' Defaults to an empty string and binds two-way by default. SelectedIDs_Changed runs on every
    ''' change, including the values nastavSelectedIDs writes itself.
    ''' </summary>
    Public Shared ReadOnly SelectedIDsProperty As DependencyProperty = _
       DependencyProperty.Register("SelectedIDs", _
       GetType(String), _
       GetType(GarmeNixMultiselectListBox), _
       New FrameworkPropertyMetadata("", _
                                     FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, _
                                     AddressOf SelectedIDs_Changed, _
                                     Nothing, _
                                     False))

    ''' <summary>
    ''' Points default style lookup at this type and makes Multiple the default SelectionMode, so a
    ''' click toggles an item without modifier keys.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(GarmeNixMultiselectListBox), _
            New FrameworkPropertyMetadata(GetType(GarmeNixMultiselectListBox)))
        SelectionModeProperty.OverrideMetadata(GetType(GarmeNixMultiselectListBox), _
            New FrameworkPropertyMetadata(SelectionMode.Multiple))
    End Sub

    Public Property SelectedIDs As String
        Get
            Return GetValue(SelectedIDsProperty)
        End Get
        Set(value As String)
            SetValue(SelectedIDsProperty, value)
        End Set
    End Property

    <Obsolete("Neumožňuje reload, použij raději SelectedIDs.")> _
    Public Property SelectedItems2() As Collections.IList
        Get
            Return GetValue(SelectedItems2Property)
        End Get
        Set(ByVal value As Collections.IList)
            SetValue(SelectedItems2Property, value)
        End Set
    End Property

    Public Property SelectedItemsText As String
        Get
            Return GetValue(SelectedItemsTextProperty)
        End Get
        Private Set(ByVal value As String)
            SetValue(SelectedItemsTextPropertyKey, value)
        End Set
    End Property

    ''' <summary>
    ''' The handler is attached here, so selections made before any binding exists are still
    ''' mirrored.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mZavirani = False
        nastavHandler_SelectionChanged()
    End Sub

    ''' <summary>
    ''' Brings the mirror list in line with the selection, then refreshes the text and IDs. Example:
    ''' with the selection {A,B} and the mirror {B,C}, A is added, C is removed, and the mirror ends
    ''' as {B,A}.
    ''' </summary>
    Private Sub selection_Changed(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        'pokud se pohybuje oknem, tak se nechytá změna SelectedItems, zajímá nás jen pokud se oknem boudne
        If mZavirani = False Then
            ' Viz https://connect.microsoft.com/VisualStudio/feedback/details/706131/listbox-multibinding-multiple-selection
            If SelectedItems2 Is Nothing Then SelectedItems2 = New ObjectModel.ObservableCollection(Of Object)
            ' A new empty collection assigned just above runs SelectedItems2_PropertyChanged,
            ' which leaves the selection intact because its removal loop needs a non-empty list.
            For Each x In SelectedItems
                'pokud se nějaká položka v uložených nenachází, tak ji přidám (takto to řeším kvůli reloadu, protože nemůžu save namapovat na nový reload, tam je jiná instance objektu)
                If SelectedItems2.Contains(x) = False Then
                    SelectedItems2.Add(x)
                End If
            Next

            ' Stale entries are collected first because removing from SelectedItems2 while
            ' enumerating it would break the enumeration.
            Dim p As New ArrayList
            For Each x In SelectedItems2
                If SelectedItems.Contains(x) = False Then p.Add(x)
            Next
            Do While p.Count > 0
                SelectedItems2.Remove(p(0))
                p.RemoveAt(0)
            Loop
            nastavText(Me)
            nastavSelectedIDs(Me)
        End If
    End Sub

    ''' <summary>
    ''' Removing before adding leaves a single subscription, so the handler never fires twice even
    ''' though it is reattached after every callback.
    ''' </summary>
    Private Sub nastavHandler_SelectionChanged()
        RemoveHandler SelectionChanged, AddressOf selection_Changed
        AddHandler SelectionChanged, AddressOf selection_Changed
    End Sub

    Private Sub odeberHandler_SelectionChanged()
        RemoveHandler SelectionChanged, AddressOf selection_Changed
    End Sub

    ''' <summary>
    ''' Each selected item's ToString is sorted as a string and joined with commas, without spaces.
    ''' Example: items shown as "Praha" and "Brno" give "Brno,Praha". No selection gives an empty
    ''' string.
    ''' </summary>
    Private Shared Sub nastavText(MLB As GarmeNixMultiselectListBox)
        Dim sVysledek As String = ""
        Dim sCarka As String = ""
        ' With no selection the upper bound is -1, which gives an empty array.
        Dim p(MLB.SelectedItems.Count - 1) As String
        For n As Integer = 0 To MLB.SelectedItems.Count - 1
            p(n) = MLB.SelectedItems(n).ToString
        Next
        For Each x In From t As String In p Order By t
            sVysledek = sVysledek + sCarka + x.ToString
            sCarka = ","
        Next

        MLB.SelectedItemsText = sVysledek
    End Sub

    ''' <summary>
    ''' First selects every list entry not yet selected, then deselects items missing from the list.
    ''' An empty list skips the deselection step, so it changes nothing. The backward loop keeps
    ''' removals from shifting indexes that are still to be visited.
    ''' </summary>
    Private Shared Sub SelectedItems2_PropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim MLB As GarmeNixMultiselectListBox = DirectCast(d, GarmeNixMultiselectListBox)
        If MLB.SelectedItems2 Is Nothing Then Exit Sub

        MLB.odeberHandler_SelectionChanged()
        For n = 0 To MLB.SelectedItems2.Count - 1
            If MLB.SelectedItems.Contains(MLB.SelectedItems2(n)) = False Then MLB.SelectedItems.Add(MLB.SelectedItems2(n))
        Next
        For n = MLB.SelectedItems.Count - 1 To 0 Step -1
            If MLB.SelectedItems2.Count > 0 AndAlso MLB.SelectedItems2.Contains(MLB.SelectedItems(n)) = False Then
                MLB.SelectedItems.Remove(MLB.SelectedItems(n))
            End If
        Next
        nastavSelectedIDs(MLB)

        MLB.nastavHandler_SelectionChanged()
        nastavText(MLB)
    End Sub

    ''' <summary>
    ''' Reads each selected item's public ID property by reflection, in selection order. Enum IDs
    ''' are written as their integer value, and other IDs go through clsSQLDatabase.NotNull.
    ''' Example: IDs 3 and 7 give "3,7". If any selected item has no ID property, the method returns
    ''' and SelectedIDs keeps its old value.
    ''' </summary>
    Private Shared Sub nastavSelectedIDs(MLB As GarmeNixMultiselectListBox)
        Dim sVysledek As String = ""
        Dim sCarka As String = ""
        Dim t As clsTypeInfo = Nothing
        For Each x In MLB.SelectedItems
            Dim p = x.GetType().GetProperty("ID")
            If p Is Nothing Then Exit Sub

            If p.PropertyType.IsEnum Then
                sVysledek = sVysledek + sCarka + CStr(CInt(p.GetValue(x, Nothing)))
            Else
                sVysledek = sVysledek + sCarka + clsSQLDatabase.NotNull(p.GetValue(x, Nothing))
            End If
            sCarka = ","
        Next

        MLB.SelectedIDs = sVysledek
    End Sub

    ''' <summary>
    ''' Applies an incoming ID string. Each ID that is not already selected selects the first
    ''' ItemsSource item with a matching IID.ID, and selected items whose ID is not in the list are
    ''' then deselected. Example: "2,5" with selected IDs 5 and 9 selects item 2 and drops item 9.
    ''' IDs are compared as strings without trimming, so "3, 7" does not match an ID of 7.
    ''' </summary>
    Private Shared Sub SelectedIDs_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim MLB As GarmeNixMultiselectListBox = DirectCast(d, GarmeNixMultiselectListBox)

        MLB.odeberHandler_SelectionChanged()

        If (e.NewValue Is Nothing OrElse String.IsNullOrEmpty(e.NewValue.ToString)) Then
            'pokud je napr. null pri reloadu objektu (nacitani data-contextu), vyprazdni se MultiSelectBox
            MLB.SelectedItems.Clear()
        End If

        If String.IsNullOrEmpty(e.NewValue) Then
            MLB.SelectedItems.Clear()
            nastavText(MLB)
            MLB.nastavHandler_SelectionChanged()
            Exit Sub
        End If

        Dim p As String() = e.NewValue.ToString.Split(",")

        Dim prvniPolozka As IID = Nothing
        ' Leaves the selection untouched when there is no ItemsSource or its first element is
        ' Nothing.
        If MLB.ItemsSource Is Nothing OrElse CType(MLB.ItemsSource, IEnumerable)(0) Is Nothing Then
            MLB.nastavHandler_SelectionChanged()
            Exit Sub
        End If

        ' Only the first element is tested for IID; the loop below casts every ItemsSource item to
        ' IID.
        prvniPolozka = TryCast(CType(MLB.ItemsSource, IEnumerable)(0), IID)
        If prvniPolozka Is Nothing Then
            MLB.nastavHandler_SelectionChanged()
            Exit Sub
        End If

        For Each ID As String In p
            Dim nalezeno As Boolean = False
            'data byla již načtená z databáze - projde se seznam a označí se požadované položky
            For Each s In MLB.SelectedItems
                If clsSQLDatabase.NotNull(CType(s, IID).ID) = ID Then
                    nalezeno = True
                    Exit For
                End If
            Next

            If nalezeno = False Then
                'zatím došla jen ID, takže se  musejí položky načíst z databáze nebo číselníku
                For Each pc As IID In MLB.ItemsSource
                    If clsSQLDatabase.NotNull(pc.ID) = ID Then
                        MLB.SelectedItems.Add(pc)
                        Exit For
                    End If
                Next
            End If
        Next

        ' Items to deselect are gathered first, so SelectedItems is not modified while it is being
        ' enumerated.
        Dim p1 As New List(Of Object)
        For Each s In MLB.SelectedItems
            Dim ID As String = clsSQLDatabase.NotNull(s.GetType.GetProperty("ID").GetValue(s, Nothing))
            If p.Contains(ID) = False Then p1.Add(s)
        Next
        Do While p1.Count > 0
            MLB.SelectedItems.Remove(p1(0))
            p1.RemoveAt(0)
        Loop

        nastavText(MLB)
        MLB.nastavHandler_SelectionChanged()
    End Sub

    ''' <summary>
    ''' Each read returns a new command. SelectAll raises SelectionChanged, so the mirrors update
    ''' through selection_Changed.
    ''' </summary>
    Public ReadOnly Property ZatrhnoutVse As System.Windows.Input.ICommand
        Get
            Return New clsGenericCommand(Sub()
                                             SelectAll()
                                         End Sub)
        End Get
    End Property

    ''' <summary>
    ''' Clearing raises SelectionChanged, so the text and IDs become empty through selection_Changed
    ''' unless mZavirani is set.
    ''' </summary>
    Public ReadOnly Property OdtrhnoutVse As System.Windows.Input.ICommand
        Get
            Return New clsGenericCommand(Sub()
                                             SelectedItems.Clear()
                                         End Sub)
        End Get
    End Property

    ''' <summary>
    ''' Listens to the Closing of the current view model only; a new view model starts with syncing
    ''' on, and once it reports Closing, mZavirani stays True until the DataContext changes again.
    ''' </summary>
    Private Sub GarmeNixMultiselectListBox_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Detaching from the old view model stops its later Closing from setting the flag for this
        ' control.
        Dim stary As clsViewModelBase = TryCast(e.OldValue, clsViewModelBase)
        If stary IsNot Nothing Then RemoveHandler stary.Closing, AddressOf ViewModel_Closing
        Dim z As clsViewModelBase = TryCast(Me.DataContext, clsViewModelBase)
        ' If the new DataContext is not a clsViewModelBase, mZavirani keeps its previous value.
        If z IsNot Nothing Then
            mZavirani = False
            AddHandler z.Closing, AddressOf ViewModel_Closing
        End If
    End Sub

    ''' <summary>
    ''' Once set, SelectedItems2, SelectedItemsText and SelectedIDs keep their last values, whatever
    ''' happens to the selection afterwards.
    ''' </summary>
    Private Sub ViewModel_Closing(sender As Object)
        mZavirani = True
    End Sub
End Class
