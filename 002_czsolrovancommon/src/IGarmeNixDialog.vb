' Contract for dialogs that expose UlozCommand and ReloadCommand and raise ZavriOkno with a
' ZavriOknoEventArgs. That object carries a nullable DialogResult plus VybranyZaznam, Cena,
' OrientaceStranky and VelikostPisma, and ReturnParams holds one such object.
Imports System.Windows.Input

Public Interface IGarmeNixDialog
    Class ZavriOknoEventArgs
        Property DialogResult As Boolean?
        Property VybranyZaznam As Object
        Property Cena As Decimal
        Property OrientaceStranky As clsZpracovaniDokumentu.OrientaceStranky
        Property VelikostPisma As clsZpracovaniDokumentu.VelikostPisma
    End Class

    Event ZavriOkno(sender As Object, e As ZavriOknoEventArgs)

    Property ReturnParams As ZavriOknoEventArgs

    ReadOnly Property UlozCommand As ICommand
    ReadOnly Property ReloadCommand As ICommand
End Interface
