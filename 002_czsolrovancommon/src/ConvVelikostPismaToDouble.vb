''' <summary>
''' Maps a VelikostPisma value to a Double, in the forward direction only.
''' </summary>
Public Class ConvVelikostPismaToDouble
    Inherits ConvFunction

    Sub New()
        MyBase.New(Nothing)
        MyBase.Funct = New Func(Of Object, Object)(AddressOf PrevedNaDouble)
    End Sub

    Private Function PrevedNaDouble(Hodnota As Object) As Double
        Dim velikost As clsZpracovaniDokumentu.VelikostPisma = Hodnota

        ' Male gives 9 and Velke gives 13, and every other value, including any members added to
        ' the enum later, falls to 11.
        Select Case velikost
            Case clsZpracovaniDokumentu.VelikostPisma.Male
                Return 9

            Case clsZpracovaniDokumentu.VelikostPisma.Velke
                Return 13

            Case Else
                Return 11
        End Select

    End Function

End Class
