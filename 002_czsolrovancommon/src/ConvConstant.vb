' Turns a fixed value into a ConvFunction whose function ignores its input and always returns that
' value.
Imports System.Linq.Expressions

Imports System.Reflection.Emit

Imports System.Runtime.CompilerServices

Public Class ConvConstant
    Inherits ConvFunction

    Private mValue As Object

    Sub New(value As Object)
        MyBase.New(Function(x) value)
        mValue = value
    End Sub
End Class
