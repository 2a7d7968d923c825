Imports System.ComponentModel
Imports System.Windows.Threading
Imports cz.solrovan.common
Imports Xunit

Namespace TestyCommon

    ''' <summary>Model, který přeposílá změny jiného modelu (jako clsResultSet u vyhledávače).</summary>
    Public Class clsTestModel
        Inherits clsPropertyChangedBase

        Private mA As Integer
        Public Property A As Integer
            Get
                Return mA
            End Get
            Set(value As Integer)
                mA = value
                OnPropertyChanged("A")
            End Set
        End Property
        Public ReadOnly Property B As Integer
            Get
                Return mA * 2
            End Get
        End Property

        Public Sub Sleduj(Zdroj As INotifyPropertyChanged)
            SledujPropertyChanged(Zdroj, "A=>B", "A")
        End Sub
    End Class

    Public Class PropertyChangedTests

        <Fact>
        Public Sub ZmenaZdrojeSePreposleVsemiJmeny()
            Dim Zdroj As New clsTestModel
            Dim Cil As New clsTestModel
            Cil.Sleduj(Zdroj)
            Dim Jmena As New List(Of String)
            AddHandler Cil.PropertyChanged, Sub(s, e) Jmena.Add(e.PropertyName)
            Zdroj.A = 3
            Assert.Equal({"B", "A"}, Jmena)
        End Sub

        <Fact>
        Public Sub PrikazHlasiZmenuPodleVlastnostiModelu()
            Dim Model As New clsTestModel
            Dim Provedeno As Object = Nothing
            Dim Prikaz As New clsGenericCommand(Function(x) Model.A > 0, Sub(x) Provedeno = x, Model, "A")
            Dim Zmen As Integer = 0
            AddHandler Prikaz.CanExecuteChanged, Sub(s, e) Zmen += 1
            Assert.False(Prikaz.CanExecute(Nothing))
            Model.A = 1
            ' Oznámení jde přes dispečer vlákna; vyprázdní se frontou s nižší prioritou.
            Dispatcher.CurrentDispatcher.Invoke(DispatcherPriority.Background, New Action(Sub()
                                                                                             End Sub))
            Assert.Equal(1, Zmen)
            Assert.True(Prikaz.CanExecute(Nothing))
            Prikaz.Execute(5)
            Assert.Equal(5, Provedeno)
        End Sub

        <Fact>
        Public Sub ChybaAkcePrikazuSeJenZaloguje()
            Dim Prikaz As New clsGenericCommand(Sub(x) Throw New InvalidOperationException("x"))
            Prikaz.Execute(Nothing)
            Assert.True(Prikaz.CanExecute(Nothing))
        End Sub
    End Class
End Namespace
