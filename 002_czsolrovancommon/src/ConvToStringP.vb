''' <summary>
''' Puts Pred in front of the ToStringP text of a DataRowBasedObject, in the forward direction only.
''' </summary>
Public Class ConvToStringP
    Inherits ConvFunction

    Public Property Pred As String = ""

    Sub New()
        MyBase.New(Nothing)
        Funct = New Func(Of Object, Object)(AddressOf ToStringP)
    End Sub

    Private Function ToStringP(x As DataRowBasedObject) As String
        ' Nothing gives just Pred, which is the empty string by default.
        If x Is Nothing Then Return Pred & ""
        Return Pred & x.ToStringP
    End Function
End Class
