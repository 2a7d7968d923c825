''' <summary>
''' Carries the object that a detail shows, an optional set of name/value parameters and a
''' collection of linked DetailBase items. The constructors set the shown object and the parameters
''' once. The one-argument constructor leaves Parameters as Nothing, so readers must handle a null
''' collection. LinkedDetails starts empty and is handed out as a live collection, so callers can
''' fill it after construction.
''' </summary>
Public Class DetailShownEventArgs
    Private ReadOnly mObjectShown As Object
    Public ReadOnly Property ObjectShown As Object
        Get
            Return mObjectShown
        End Get
    End Property

    Private ReadOnly mParameters As Specialized.NameValueCollection
    Public ReadOnly Property Parameters As Specialized.NameValueCollection
        Get
            Return mParameters
        End Get
    End Property

    Private ReadOnly mLinkedDetails As New ObjectModel.ObservableCollection(Of DetailBase)
    Public ReadOnly Property LinkedDetails As ObjectModel.ObservableCollection(Of DetailBase)
        Get
            Return mLinkedDetails
        End Get
    End Property

    Public Sub New(ObjectShown As Object)
        Try
            mObjectShown = ObjectShown
            mParameters = Nothing
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Sub

    Public Sub New(ObjectShown As Object, Parameters As Specialized.NameValueCollection)
        Try
            mObjectShown = ObjectShown
            mParameters = Parameters
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Sub
End Class
