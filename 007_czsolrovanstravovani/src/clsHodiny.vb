Imports System.Threading
Imports System.Timers
Imports System.ComponentModel

Public Class clsHodiny
    Implements INotifyPropertyChanged

    Private mTimer As Threading.Timer

    Public ReadOnly Property Datum()
        Get
            Return Now
        End Get
    End Property


    Public Sub New()
        Try
            Dim ted As Date = Now
            ' Aims the first tick 100 ms past the next whole second: at 10:00:00.730 the due time
            ' is 370 ms, and the delay always falls between 100 and 1100 ms; later ticks follow
            ' every second.
            Dim aktualniCasZaokrouhlenyNaSekundy As Date = New Date(ted.Year, ted.Month, ted.Day, ted.Hour, ted.Minute, ted.Second, 100, DateTimeKind.Local)
            Dim prvniVyvolaniNaTimeru As Date = aktualniCasZaokrouhlenyNaSekundy.AddSeconds(1)
            mTimer = New Threading.Timer(AddressOf ZmenaCasu, Nothing, prvniVyvolaniNaTimeru - ted, TimeSpan.FromSeconds(1))
        Catch ex As Exception
            Throw
        End Try

    End Sub

    Private Sub ZmenaCasu()
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Datum"))
    End Sub


    Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

End Class
