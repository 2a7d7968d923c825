Option Explicit On
Option Infer Off

Imports System
Imports System.Windows
Imports System.Windows.Input

Imports cz.solrovan.common

''' <summary>
''' WPF command that opens a detail report window for the report result identified by IDVysledek.
''' Execute reads its argument as an indexed list: element 0 acts as a gate, and the following
''' elements are matched in order, first to the column aggregations and then to the row
''' aggregations. Each match becomes an equality or IS NULL condition, and the conditions are joined
''' with AND into PridejDoWhere. That filter and the result's parameters go into the URL passed to
''' ZobrazOkno. Any exception is logged and not rethrown.
''' </summary>
Public Class ZobrazDetailPrehleduCommand
    Inherits DependencyObject
    Implements ICommand

    Public Shared ReadOnly IDVysledekProperty As DependencyProperty = _
        DependencyProperty.Register("IDVysledek", GetType(Guid), GetType(ZobrazDetailPrehleduCommand), New FrameworkPropertyMetadata(Nothing))

    Public Property IDVysledek() As Guid
        Get
            Return CType(GetValue(IDVysledekProperty), Guid)
        End Get
        Set(ByVal value As Guid)
            SetValue(IDVysledekProperty, value)
        End Set
    End Property

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        ' And is not short-circuit, so both tests always run.
        Return IDVysledek <> Guid.Empty And Not parameter Is Nothing
    End Function
    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        Try
            ' Any nonzero first element ends the command without opening anything.
            If parameter(0) <> 0 Then Exit Sub
            ' The counter starts past the gate and carries across both loops. With two column
            ' aggregations and one row aggregation, elements 1 and 2 go to the columns and element
            ' 3 to the row.
            Dim par As Integer = 1
            Dim o As clsPrehledVysledek = clsPrehledVysledek.VysledkyPrehledu(Me.IDVysledek)
            If o Is Nothing Then Exit Sub
            Dim pr As clsPrehled = o.Prehled
            If pr.IDPrehledyDetail = 0 Then Exit Sub
            Dim url As clsISKAMURL = clsISKAMURL.AddURL("Prehledy", "Prehled").AddValue("ID", pr.IDPrehledyDetail)
            Dim IndexParametru As Integer = 0
            For Each p As clsParametrPrehleduViewModel In o.Parametry
                ' An unnamed parameter gets a positional name. The index counts every parameter,
                ' so an unnamed third parameter becomes Param2.
                url.AddValue(If(String.IsNullOrEmpty(p.ParametrPrehledu.Nazev), "Param" & IndexParametru, p.ParametrPrehledu.Nazev), p.Hodnota)
                IndexParametru += 1
            Next
            Dim l As New List(Of String)
            For Each a As AgregacniSloupec In pr.SloupcoveAgregace
                ' The literal text "null" selects an IS NULL test instead of equality.
                If parameter(par) = "null" Then
                    l.Add(a.SQL & " IS NULL")
                Else
                    l.Add(a.SQL & "=" & clsSQLDatabase.NotNull(parameter(par)))
                End If
                par += 1
            Next
            For Each a As AgregacniSloupec In pr.RadkoveAgregace
                If parameter(par) = "null" Then
                    l.Add(a.SQL & " IS NULL")
                Else
                    l.Add(a.SQL & "=" & clsSQLDatabase.NotNull(parameter(par)))
                End If
                par += 1
            Next
            ' With no aggregations, the joined filter is an empty string.
            url.AddValue("PridejDoWhere", Join(l.ToArray, " AND "))
            clsJadroISKAM.GetJadro.ZobrazOkno(url, False, True)
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub
End Class
