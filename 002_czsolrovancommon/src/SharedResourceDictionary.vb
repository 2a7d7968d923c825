' Loads each source URI only once: the first instance given a URI loads it and is cached in a
' shared map, and later instances merge that cached dictionary instead of reloading it.
Imports System.Windows

Public Class SharedResourceDictionary
    Inherits ResourceDictionary

    Private Shared mDictionaries As Dictionary(Of Uri, ResourceDictionary) = New Dictionary(Of Uri, ResourceDictionary)()

    Private _sourceUri As Uri

    Public Shadows Property Source() As Uri
        Get
            Return _sourceUri
        End Get
        Set(ByVal value As Uri)
            _sourceUri = value

            If Not mDictionaries.ContainsKey(value) Then
                MyBase.Source = value
                mDictionaries.Add(value, Me)
            Else
                MergedDictionaries.Add(mDictionaries(value))
            End If
        End Set
    End Property
End Class
