Imports cz.solrovan.common

''' <summary>
''' Orientace stránky a velikost písma pro tisk přehledu; výchozí hodnoty z uloženého nastavení
''' přehledu (TiskNaSirku, VelikostPisma v bodech).
''' </summary>
Public Class GarmeNixNastaveniTiskuModel
    Inherits clsViewModelBase
    Implements cz.solrovan.common.IGarmeNixDialog

    ''' <summary>
    ''' Prehled Nothing ponechá na výšku a střední písmo.
    ''' </summary>
    Public Sub New(Prehled As clsPrehled)
        If Prehled Is Nothing Then Return
        If Prehled.TiskNaSirku Then Orientace = clsZpracovaniDokumentu.OrientaceStranky.NaSirku
        ' Body písma zpět na velikost, jak je dává ConvVelikostPismaToDouble (9 malé, 13 velké, jinak střední).
        Select Case Prehled.VelikostPisma
            Case 9 : Velikost = clsZpracovaniDokumentu.VelikostPisma.Male
            Case 13 : Velikost = clsZpracovaniDokumentu.VelikostPisma.Velke
        End Select
    End Sub

    ''' <summary>
    ''' Pořadí položky v seznamu je hodnota clsZpracovaniDokumentu.OrientaceStranky.
    ''' </summary>
    Public Property Orientace As Integer = clsZpracovaniDokumentu.OrientaceStranky.NaVysku

    ''' <summary>
    ''' Pořadí položky v seznamu je hodnota clsZpracovaniDokumentu.VelikostPisma.
    ''' </summary>
    Public Property Velikost As Integer = clsZpracovaniDokumentu.VelikostPisma.Stredni

#Region "Modal Dialog"

    ''' <summary>
    ''' Storno: DialogResult False, nic se netiskne.
    ''' </summary>
    Public Overrides ReadOnly Property ReloadCommand As System.Windows.Input.ICommand Implements IGarmeNixDialog.ReloadCommand
        Get
            Return New clsGenericCommand(Sub() RaiseEvent ZavriOkno(Me, New IGarmeNixDialog.ZavriOknoEventArgs With {.DialogResult = False}))
        End Get
    End Property

    ''' <summary>
    ''' OK: DialogResult True s vybranou orientací a velikostí písma.
    ''' </summary>
    Public Overrides ReadOnly Property UlozCommand As System.Windows.Input.ICommand Implements IGarmeNixDialog.UlozCommand
        Get
            Return New clsGenericCommand(Sub() RaiseEvent ZavriOkno(Me, New IGarmeNixDialog.ZavriOknoEventArgs With {
                                                                    .DialogResult = True,
                                                                    .OrientaceStranky = CType(Orientace, clsZpracovaniDokumentu.OrientaceStranky),
                                                                    .VelikostPisma = CType(Velikost, clsZpracovaniDokumentu.VelikostPisma)}))
        End Get
    End Property

    Public Event ZavriOkno(sender As Object, e As IGarmeNixDialog.ZavriOknoEventArgs) Implements IGarmeNixDialog.ZavriOkno
    Public Property ReturnParams As IGarmeNixDialog.ZavriOknoEventArgs Implements IGarmeNixDialog.ReturnParams

#End Region

End Class
