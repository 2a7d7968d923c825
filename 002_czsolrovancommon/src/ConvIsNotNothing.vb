''' <summary>
''' Vraci True, pokud je to nastaveno.
''' </summary>
Public Class ConvIsNotNothing
    Inherits ConvFunction
    Public Sub New()
        MyBase.New(AddressOf IsNotNothing)
    End Sub

    Private Shared Function IsNotNothing(ByVal o As Object) As Boolean
        ' Empty strings and zero count as set and give True.
        Return Not o Is Nothing
    End Function
End Class
