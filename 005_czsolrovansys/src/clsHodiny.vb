' Clock object that raises a Datum change once a minute so bound displays refresh. Datum reads the
' current time on each get.
Imports System.Threading
Public Class clsHodiny
    Implements System.ComponentModel.INotifyPropertyChanged

    Private mTimer As Timer
    Public ReadOnly Property Datum() As Object
        Get
            Return DateTime.Now
        End Get
    End Property
    Public Sub New()
        MyBase.New()
        Try
            Dim ted As DateTime = DateTime.Now
            ' Targets 100 ms past the next minute, so at 10:15:42 the first tick comes after 18.1
            ' s and then repeats every minute.
            Dim pristiOkamzik As DateTime = New DateTime(ted.Year, ted.Month, ted.Day, ted.Hour, ted.Minute, 0, 100) _
                                           .AddMinutes(1)
            mTimer = New Timer(AddressOf ZmenaCasu, Nothing, pristiOkamzik - ted, TimeSpan.FromMinutes(1))
        Catch ex As Exception
            'nechavam plavat jak je
        End Try

    End Sub

    Private Sub ZmenaCasu()
        ' Raised on a thread-pool thread by System.Threading.Timer, not on the UI thread.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Datum"))
    End Sub
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
