''' <summary>
''' Tab collection that keeps each tab's NadrazenaKolekce pointing at itself.
''' </summary>
Public Class colChildWindows
    Inherits ObjectModel.ObservableCollection(Of clsChildWindow)

    Private mSignaler As clsCommonSignaler = clsCommonSignaler.GetSignaler

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Prida pod dalsi okno v poradi tuto kartu - zalozku
    ''' </summary>
    ''' <param name="Child">child window tvorici kartu</param>
    ''' <remarks></remarks>
    Public Sub AddNewChild(ByVal Child As clsChildWindow)
        ' The owner is set before Add, so CollectionChanged handlers already see it.
        Child.NadrazenaKolekce = Me
        MyBase.Add(Child)

    End Sub

    ''' <summary>
    ''' Vkladani na konkretni pozici - pokud existuje content tak ho odstrani, a v puvodni kolekci nastavi nadrazenou kolekci jako nothing
    ''' </summary>
    ''' <param name="Child"></param>
    ''' <remarks></remarks>
    Public Sub InsertChildAt(ByVal Child As clsChildWindow, ByVal Index As Integer)
        Child.NadrazenaKolekce = Me
        ' Insert throws if Index is below 0 or above Count.
        MyBase.Insert(Index, Child)
    End Sub

    ''' <summary>
    ''' The old tab is released without the unsaved-work prompt. An invalid Index throws before
    ''' anything changes.
    ''' </summary>
    Public Sub ReplaceChildWindow(ByVal Index As Integer, ByVal NewChild As clsChildWindow)

        ' Ulozeni hodnoty
        Dim aActChild As clsChildWindow = MyBase.Item(Index)

        ' nastaveni nove hodny

        NewChild.NadrazenaKolekce = Me
        MyBase.Item(Index) = NewChild
        aActChild.NadrazenaKolekce = Nothing

        ' Odpojeni
        If aActChild.Content IsNot Nothing Then
            If TypeOf (aActChild.Content.DataContext) Is clsPropertyChangedBase Then
                aActChild.Content.DataContext.OnClose()
            End If
            aActChild.Content.DataContext = Nothing
        End If
    End Sub

End Class
