''' <summary>
''' Produces a page size from an OrientaceStranky value, in the forward direction only.
''' </summary>
Public Class ConvOrientaceStrankyToSize
    Inherits ConvFunction

    Sub New()
        MyBase.New(Nothing)
        MyBase.Funct = New Func(Of Object, Object)(AddressOf DejVelikostStranky)
    End Sub

    ''' <summary>
    ''' NaVysku returns VelikostA4 as it stands, and every other value swaps width and height, so a
    ''' size 3 wide and 4 high would come out 4 wide and 3 high.
    ''' </summary>
    Private Function DejVelikostStranky(Hodnota As Object) As Windows.Size
        Dim orientace As clsZpracovaniDokumentu.OrientaceStranky = Hodnota

        If orientace = clsZpracovaniDokumentu.OrientaceStranky.NaVysku Then
            Return New Windows.Size(clsZpracovaniDokumentu.VelikostA4.Width, clsZpracovaniDokumentu.VelikostA4.Height)
        End If

        Return New Windows.Size(clsZpracovaniDokumentu.VelikostA4.Height, clsZpracovaniDokumentu.VelikostA4.Width)
    End Function

End Class
