''' <summary>
''' Event data naming one DataRowBasedObject and the string array of its changed property names; the
''' constructor stores both once, and read-only properties return them as passed, without copying or
''' null checks.
''' </summary>
Public Class TableBasedCollectionItemChangedEventArgs

    Private ReadOnly mItem As DataRowBasedObject
    Private ReadOnly mChangedProperties As String()

    Public Sub New(ByVal Item As DataRowBasedObject, ByVal ChangedProperties As String())
        mItem = Item
        mChangedProperties = ChangedProperties
    End Sub

    Public ReadOnly Property ChangedProperties() As String()
        Get
            Return mChangedProperties
        End Get
    End Property

    Public ReadOnly Property Item() As DataRowBasedObject
        Get
            Return mItem
        End Get
    End Property

End Class
