''' <summary>
''' Swaps Nothing for NothingObject going forward and turns NothingObject back into Nothing going
''' back, passing every other value through.
''' </summary>
Public Class ConvNothingToObject
    Inherits ConvFunction

    ''' <summary>
    ''' určuje jaká hodnota ma byt prevedena na nothing
    ''' </summary>
    Public Property NothingObject As Object

    Sub New()
        ' Nothing goes to the base constructor because delegates to instance methods cannot be
        ' built inside the MyBase.New arguments, so Funct and FunctBack are set right after.
        MyBase.New(Nothing)
        Funct = New Func(Of Object, Object)(AddressOf NothingToObject)
        FunctBack = New Func(Of Object, Object)(AddressOf NothingFromObject)
    End Sub

    Private Function NothingToObject(Value As Object) As Object
        Try
            Return If(Value Is Nothing, Me.NothingObject, Value)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function NothingFromObject(Value As Object) As Object
        Try
            ' Is compares references, so a boxed number matches only if it is the same box as
            ' NothingObject; an equal number in a new box passes through unchanged.
            Return If(Value Is NothingObject, Nothing, Value)
        Catch ex As Exception
            Return Value
        End Try
    End Function
End Class
