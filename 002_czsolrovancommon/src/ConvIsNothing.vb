''' <summary>
''' Vraci True, pokud je to nenastaveno.
''' </summary>
Public Class ConvIsNothing
    Inherits ConvFunction
    Public Sub New()
        MyBase.New(AddressOf IsNothing)
    End Sub

    Private Shadows Shared Function IsNothing(ByVal o As Object) As Boolean
        ' Empty strings and zero are not Nothing and give False.
        Return o Is Nothing
    End Function
End Class
