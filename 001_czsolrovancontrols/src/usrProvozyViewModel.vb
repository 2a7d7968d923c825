' Builds a tree of view-model nodes mirroring clsProvoz records, from colProvozy.ProvozyRoot down
' through each Podprovozy list, for a tri-state check tree. Setting IsChecked pushes a definite
' value down the whole subtree, and each ancestor then recomputes its own state from its children.
' CheckedID and CheckedNames flatten the checked nodes into comma-separated text.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class usrProvozyViewModel
    Inherits clsViewModelBase

    Private mPodProvozy As New List(Of usrProvozyViewModel)
    Private mNazev As String
    Private mID As Integer

    ''' <summary>
    ''' Passing Nothing builds the root, which has no Nazev or ID and one child per ProvozyRoot
    ''' entry. Otherwise the node copies Nazev and ID and recurses into Podprovozy, setting each
    ''' child's Parrent so that check changes can climb upward.
    ''' </summary>
    Public Sub New(Provoz As clsProvoz)
        If Provoz Is Nothing Then
            For Each cpv As clsProvoz In colProvozy.ProvozyRoot
                Dim vp As New usrProvozyViewModel(cpv)
                vp.Parrent = Me
                mPodProvozy.Add(vp)
            Next
        Else
            Me.Nazev = Provoz.Nazev
            Me.ID = Provoz.ID
            For Each cpv As clsProvoz In Provoz.Podprovozy
                Dim vp As New usrProvozyViewModel(cpv)
                vp.Parrent = Me
                mPodProvozy.Add(vp)
            Next
        End If
    End Sub

    Public Property PodProvozy As List(Of usrProvozyViewModel)
        Get
            Return mPodProvozy
        End Get
        Set(value As List(Of usrProvozyViewModel))
            mPodProvozy = value
        End Set
    End Property

    Public Property Nazev As String
        Get
            Return mNazev
        End Get
        Set(value As String)
            mNazev = value
        End Set
    End Property

    Public Property ID As Integer
        Get
            Return mID
        End Get
        Set(value As Integer)
            mID = value
        End Set
    End Property

    Private mRoot As usrProvozyViewModel

    ''' <summary>
    ''' Built on first read and cached per instance. It is a new tree from ProvozyRoot, separate
    ''' from this node's children, so CheckedID and CheckedNames report checks made on that tree.
    ''' </summary>
    Public ReadOnly Property Root As usrProvozyViewModel
        Get
            If mRoot Is Nothing Then
                mRoot = New usrProvozyViewModel(Nothing)
            End If
            Return mRoot
        End Get
    End Property

    Public ReadOnly Property CheckedID As String
        Get
            Return Root.MyCheckedIDs
        End Get
    End Property
    ''' <summary>
    ''' Walks the subtree depth first. A checked node and its checked descendants are all listed, so
    ''' node 1 checked with children 2 and 3 gives "1,2,3". An indeterminate node counts as
    ''' unchecked. Returns an empty string when nothing is checked.
    ''' </summary>
    Public Function MyCheckedIDs() As String

        Dim vysledek As String = ""
        Dim oddelovac As String = ""
        For Each ctpv As usrProvozyViewModel In PodProvozy
            If ctpv.IsChecked Then
                vysledek &= oddelovac & ctpv.ID
                oddelovac = ","
            End If
            Dim ch As String = ctpv.MyCheckedIDs
            If ch <> "" Then
                vysledek &= oddelovac & ch
                oddelovac = ","
            End If
        Next
        Return vysledek
    End Function

    Public Function CheckedNames() As String
        Return Root.MyCheckedNames
    End Function

    ''' <summary>
    ''' Uses the same walk as MyCheckedIDs but joins Nazev instead of ID.
    ''' </summary>
    Public Function MyCheckedNames()

        Dim vysledek As String = ""
        Dim oddelovac As String = ""
        For Each ctpv As usrProvozyViewModel In PodProvozy
            If ctpv.IsChecked Then
                vysledek &= oddelovac & ctpv.Nazev
                oddelovac = ","
            End If
            Dim ch As String = ctpv.MyCheckedNames
            If ch <> "" Then
                vysledek &= oddelovac & ch
                oddelovac = ","
            End If
        Next
        Return vysledek
    End Function

    Public ReadOnly Property Children As List(Of usrProvozyViewModel)
        Get
            Return mPodProvozy
        End Get
    End Property

    Public Property Parrent As usrProvozyViewModel

    Private mIsChecked As Boolean? = False

    Public Property IsChecked As Boolean?
        Get
            Return mIsChecked
        End Get
        Set(value As Boolean?)
            Me.setIsChecked(value, True, True)
        End Set
    End Property

    Private Sub setIsChecked(value As Boolean?, updateChildren As Boolean, updateParrent As Boolean)

        ' If either side is Nothing, the comparison yields Nothing and does not return. Re-setting
        ' the indeterminate state therefore still notifies and re-verifies the parent.
        If value = mIsChecked Then
            Return
        End If

        mIsChecked = value

        ' Only a definite value is pushed down. Children are told not to update their parent, so
        ' this node is not recomputed once per child during the loop.
        If updateChildren AndAlso mIsChecked.HasValue Then
            Children.ForEach(Sub(c) c.setIsChecked(mIsChecked, True, False))
        End If

        If updateParrent AndAlso Parrent IsNot Nothing Then
            Parrent.VerifyCheckState()
        End If

        OnPropertyChanged("IsChecked")
    End Sub

    Private Sub VerifyCheckState()

        Dim state As Boolean? = Nothing

        For i As Integer = 0 To Children.Count - 1

            ' The parent takes the first child's state. A later child with a differing state,
            ' indeterminate included, turns it indeterminate.
            Dim current As Boolean? = Children(i).IsChecked
            If i = 0 Then
                state = current
            ElseIf Not Nullable.Equals(state, current) Then
                state = Nothing
                Exit For
            End If
        Next

        ' The result is not pushed back to the children, which would overwrite their mixed states,
        ' but it keeps climbing to the root. A node with no children ends indeterminate.
        setIsChecked(state, False, True)
    End Sub

    ''' <summary>
    ''' Calls clsJadroISKAM.GetJadro and builds no children, so PodProvozy stays empty, Nazev stays
    ''' Nothing and ID stays 0.
    ''' </summary>
    Public Sub New()
        Dim j As clsJadroISKAM = clsJadroISKAM.GetJadro
    End Sub

End Class
