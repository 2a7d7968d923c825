Imports System.ComponentModel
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
                ' Only A raises PropertyChanged. B is derived from mA, so it is announced only
                ' through forwarding.
                OnPropertyChanged("A")
            End Set
        End Property
        Public ReadOnly Property B As Integer
            Get
                Return mA * 2
            End Get
        End Property

        Public Sub Sleduj(Zdroj As INotifyPropertyChanged)
            ' A change of A on Zdroj is expected to be raised on this model as B and then as A.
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
        Public Sub ChybaAkcePrikazuSeJenZaloguje()
            Dim Model As New clsTestModel With {.A = 1}
            Dim Prikaz As New clsGenericCommand(Function(x) Model.A > 0, Sub(x) Throw New InvalidOperationException("x"), Model, "A", "B")
            ' The action throws, yet Execute is expected to return normally. CanExecute still
            ' follows its predicate and stays true while A is 1.
            Prikaz.Execute(Nothing)
            Assert.True(Prikaz.CanExecute(Nothing))
        End Sub
    End Class
End Namespace
