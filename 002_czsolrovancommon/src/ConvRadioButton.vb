''' <summary>
''' Maps a value to a checked flag by comparing it with the converter parameter, and maps a checked
''' flag back to that parameter.
''' </summary>
Public Class ConvRadioButton
    Inherits ConvFunctionWithParam

    Sub New()
        MyBase.New(New Func(Of Object, Object, Object)(AddressOf ValueToIsChecked), New Func(Of Object, Object, Object)(AddressOf IsCheckedToValue))
    End Sub

    Private Shared Function ValueToIsChecked(value As Object, param As Object) As Object
        If value Is Nothing OrElse param Is Nothing Then Return Nothing
        ' Both sides are converted to Integer, so value 2 and parameter "2" give True.
        Return CType(value, Integer) = CType(param, Integer)
    End Function

    Private Shared Function IsCheckedToValue(value As Object, param As Object) As Object
        If value Is Nothing OrElse param Is Nothing Then Return Nothing
        If CType(value, Boolean) Then Return param
        ' False returns Nothing, so only a True flag writes its parameter back.
        Return Nothing
    End Function
End Class
