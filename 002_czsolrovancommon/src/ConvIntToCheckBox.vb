' Binds a nullable integer to a checkbox. Any value that is set checks it; checking stores 0 and
' unchecking stores Nothing.
Imports System.Windows

''' <summary>
''' Prevadi int na bool
''' </summary>
Public Class ConvIntToCheckBox
    Inherits ConvFunction

    Public Sub New()
        MyBase.New(AddressOf IntToCheckBox, AddressOf IntFromCheckBox)
    End Sub

    Private Shared Function IntToCheckBox(ByVal o As Object) As Boolean
        If o Is Nothing Then Return False
        ' Any non-null value, including 0, returns True.
        Return Not (TypeOf o Is Nullable(Of Integer) AndAlso Not CType(o, Nullable(Of Integer)).HasValue)
    End Function


    Private Shared Function IntFromCheckBox(ByVal o As Boolean) As Object
        Return IIf(o, 0, Nothing)
    End Function
End Class
