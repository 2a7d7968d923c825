' Presents the rows of a shared table through a DataView with a row filter and sort order, and
' maps each view position to an item through the key in the row's first column. When a load filter
' is given and the load parameters ask for LargeLoadWhenNeeded, the constructor first loads more
' rows into the shared table. It then builds the view, retrying on InvalidOperationException, and
' registers the load filter with it. ListChanged events from the view are re-raised, and every
' kind except ItemChanged becomes a Reset collection change plus a Count property change. Count,
' ItemAt, IndexOf and the nested enumerator read the view on each call, so they follow its current
' contents.
Imports System.Collections.Specialized

''' <summary>Base class to derive a collection of <code>DataRowBasedObject</code> objects</summary>
''' <remarks>Maintains an object collection equal to the specified view of the table. All views on one table share the object pool.</remarks>
Public MustInherit Class ViewBasedCollection(Of ItemType As {New, DataRowBasedObject}, IndexType)
    Inherits TableBasedCollection(Of ItemType, IndexType)

    ' consistency ensured via the event ListChanged (syncing underlying table with the view)

    ' View on the shared data 
    Event ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs)

    ''' <summary>
    ''' Built in the constructor. WithEvents connects it to mView_ListChanged, and Count, ItemAt,
    ''' IndexOf and GetDataRowIfExists all read from it.
    ''' </summary>
    Protected WithEvents mView As DataView

    Private Sub mView_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs) Handles mView.ListChanged
        Try
            RaiseEvent ListChanged(sender, e)
            ' ItemChanged is only forwarded through ListChanged. Every other change type reaches
            ' collection observers as a full Reset followed by a Count change, so they rebuild
            ' from the view instead of applying the single change.
            If e.ListChangedType = System.ComponentModel.ListChangedType.ItemChanged Then Exit Sub
            MyBase.OnCollectionChanged(New System.Collections.Specialized.NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
            OnPropertyChanged("Count")

        Catch ex As Exception
            ' Exceptions are logged and not rethrown, so a failing listener does not propagate
            ' back into the DataView's change notification.
            clsLogError.LogError(ex)

        End Try
    End Sub

    ''' <summary>Constructor for a collection of shared items, matching the specified filter and sort</summary>
    Public Sub New(ByVal RowFilter As String, ByVal Sort As String)
        ' An empty load filter skips both the extra shared-table load and the filter registration.
        Me.New(RowFilter, Sort, "")
    End Sub

    ''' <summary>Constructor for a collection of shared items, matching the specified filter and sort</summary>
    ''' <remarks>To decrease the memory consumption if DuringLoad LoadParams.SharedCollectionLoadType is set to LargeLoadWhenNeeded.</remarks>
    Public Sub New(ByVal RowFilter As String, ByVal Sort As String, ByVal FilterForLoad As String)
        ' No table is passed to the base; the rows come through the view built on SharedDataTable
        ' below.
        MyBase.New(CType(Nothing, System.Data.DataTable))
        Try
            If FilterForLoad <> "" Then
                Dim Params As DataRowBasedObject.LoadParams = GetLoadParams()
                ' Only LargeLoadWhenNeeded extends the shared table with rows matching
                ' FilterForLoad; any other load type leaves the table as it is.
                Select Case Params.SharedCollectionLoadType
                    Case DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadWhenNeeded
                        UpdateSharedTable(FilterForLoad)
                End Select

            End If

            ' The counter drops before each try, so the tries run with attempt 3, 2, 1 and 0.
            ' After the third failure, the catch builds the view once more with no retry handling,
            ' so a failure there goes to the outer handler. If that extra build succeeds, the loop
            ' still makes a last try, and if the last try fails, the view from the catch stays in
            ' place.
            Dim attempt As Integer = 4
            Do While attempt > 0
                attempt -= 1
                Try
                    ' CurrentRows shows unchanged rows, added rows and the current versions of
                    ' modified rows; deleted rows are left out.
                    mView = New System.Data.DataView(SharedDataTable, RowFilter, Sort, DataViewRowState.CurrentRows)
                    Exit Do
                Catch ex As System.InvalidOperationException
                    If attempt = 1 Then mView = New System.Data.DataView(SharedDataTable, RowFilter, Sort, DataViewRowState.CurrentRows)
                End Try
            Loop


            ' Registration needs the finished view, so it follows the loop; like the extra load,
            ' it is skipped for an empty load filter.
            If FilterForLoad <> "" Then RegisterFilter(mView, FilterForLoad)


        Catch ex As Exception
            clsLogError.LogError(ex)
            ' The error is logged and rethrown, so a failed construction still reaches the caller.
            Throw
        End Try
    End Sub

    Public Overrides ReadOnly Property Count() As Integer
        Get
            ' Counts only the rows that pass the view's filter, not the whole shared table.
            Return mView.Count
        End Get
    End Property

    Public Overrides Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of ItemType)
        Try
            Return New ViewBasedEnumerator(Me)
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function

    Public Overrides Function GetEnumerator1() As System.Collections.IEnumerator
        Try
            Return New ViewBasedEnumerator(Me)
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Scans the view row by row with a loose = between each row's first column and Key, and
    ''' returns the first match. Rows in the shared table that the filter hides are never found.
    ''' </summary>
    Protected Overrides Function GetDataRowIfExists(ByVal Key As IndexType) As System.Data.DataRow
        Try
            ' Returns Nothing when the view has no table, or the table has no columns for Row(0)
            ' to read.
            If Not (mView.Table IsNot Nothing AndAlso mView.Table.Columns.Count <> 0) Then Return Nothing
            Dim i As Integer = 0
            While i < mView.Count
                If mView.Item(i).Row(0) = Key Then
                    Return mView.Item(i).Row
                End If
                i += 1
            End While
            Return Nothing
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' An Index at or past Count gives Nothing instead of an error; a negative Index goes to the
    ''' view unchecked. The row's first column is converted to IndexType and resolved through
    ''' GetItem, so items come from GetItem rather than being built here.
    ''' </summary>
    Public Overrides Function ItemAt(ByVal Index As Integer) As ItemType
        Try
            If Index < mView.Count Then
                Dim R As DataRow = mView.Item(Index).Row
                Dim Key As IndexType = CType(R(0), IndexType)
                Return GetItem(Key)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Looks the row up by the item's ID, then scans the view again for that same DataRow by
    ''' reference to get its position, returning -1 if the ID is not in the view. For example, a row
    ''' at view position 2 costs one scan up to position 2 for the lookup and another up to 2 for
    ''' the position.
    ''' </summary>
    Public Overrides Function IndexOf(ByVal Item2 As ItemType) As Integer
        Try
            Dim Key As IndexType = CType(Item2.ID, IndexType)

            Dim R As System.Data.DataRow = GetDataRowIfExists(Key)
            If R Is Nothing Then
                Return -1
            Else
                Dim i As Integer = 0
                While i < mView.Count
                    If mView.Item(i).Row Is R Then
                        Return i
                    End If
                    i += 1
                End While
            End If

            Return -1
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Index-based cursor over any IHasItemAt. It starts at -1 and reads Count and ItemAt on every
    ''' call, so changes to the view during enumeration shift the positions rather than being
    ''' detected.
    ''' </summary>
    Public Class ViewBasedEnumerator
        Implements System.Collections.Generic.IEnumerator(Of ItemType)

        Private mMyCol As TableBasedCollection(Of ItemType, IndexType).IHasItemAt
        Private mCurrentIndex As Integer = -1

        Friend Sub New(ByVal MyCollection As TableBasedCollection(Of ItemType, IndexType).IHasItemAt)
            Try
                mMyCol = MyCollection
            Catch ex As Exception
                clsLogError.LogError(ex)
                Throw
            End Try
        End Sub

#Region "IEnumerator Support"

        Public ReadOnly Property Current() As ItemType Implements System.Collections.Generic.IEnumerator(Of ItemType).Current
            Get
                Try
                    ' Before the first MoveNext, this asks ItemAt for index -1.
                    Return mMyCol.ItemAt(mCurrentIndex)
                Catch ex As Exception
                    clsLogError.LogError(ex)
                    Throw
                End Try
            End Get
        End Property

        Private ReadOnly Property IEnumerator_Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Try
                    Return mMyCol.ItemAt(mCurrentIndex)
                Catch ex As Exception
                    clsLogError.LogError(ex)
                    Throw
                End Try
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            Try
                ' With Count 3, successive calls reach indices 0, 1 and 2, then the fourth returns
                ' False and leaves the index at 2; with Count 0, the first call returns False.
                If mCurrentIndex < (mMyCol.Count - 1) Then
                    mCurrentIndex += 1
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                clsLogError.LogError(ex)
                Throw
            End Try
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            ' Going back to -1 makes the next MoveNext start at index 0.
            mCurrentIndex = -1
        End Sub

#End Region

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If

                ' Once the collection reference is dropped, later calls to MoveNext or Current
                ' have no collection to read and throw.
                mMyCol = Nothing
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
        Private disposedValue As Boolean ' To detect redundant calls

    End Class

End Class
