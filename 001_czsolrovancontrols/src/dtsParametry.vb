Imports System.Windows
Imports System.Windows.Controls
Imports cz.solrovan.sys

''' <summary>
''' Chooses the input template from the type of the report parameter. Any template property left
''' unset returns Nothing for its types.
''' </summary>
Public Class dtsParametry
    Inherits DataTemplateSelector

    Public Property TextTemplate As DataTemplate
    Public Property IntTemplate As DataTemplate
    Public Property DateTemplate As DataTemplate
    Public Property DateMesicTemplate As DataTemplate
    Public Property DateTimeTemplate As DataTemplate
    Public Property DateRozsahTemplate As DataTemplate
    Public Property DateTimeRozsahTemplate As DataTemplate
    Public Property SqlEnumTemplate As DataTemplate
    Public Property MoneyTemplate As DataTemplate
    Public Property TerminalyTemplate As DataTemplate
    Public Property ProvozyTemplate As DataTemplate
    Public Property BlokyTemplate As DataTemplate
    Public Property IDsTemplate As DataTemplate
    Public Property LogickeTemplate As DataTemplate
    Public Property StravovaciProvozyTemplate As DataTemplate
    Public Property SkladoveProvozyTemplate As DataTemplate

    Public Overrides Function SelectTemplate(item As Object, container As System.Windows.DependencyObject) As System.Windows.DataTemplate

        ' The item must be a clsParametrPrehleduViewModel. Any other type makes CType throw, and a
        ' Nothing item fails on the next line.
        Dim cnt As clsParametrPrehleduViewModel = CType(item, clsParametrPrehleduViewModel)
        
        Select Case cnt.ParametrPrehledu.Typ
            Case ParametrPrehledu.Typy.CelaCisla
                Return IntTemplate
            Case ParametrPrehledu.Typy.DatumDen
                Return DateTemplate
            Case ParametrPrehledu.Typy.DatumMesic
                Return DateMesicTemplate
            Case ParametrPrehledu.Typy.DatumCasRozsah
                Return DateRozsahTemplate
            Case ParametrPrehledu.Typy.DatumCasDen
                Return DateTimeTemplate
            ' DatumCasRok is served by DateTimeRozsahTemplate. The mapping goes by these cases,
            ' not by the template names.
            Case ParametrPrehledu.Typy.DatumCasRok
                Return DateTimeRozsahTemplate
            Case ParametrPrehledu.Typy.SeznamID
                Return IDsTemplate
            Case ParametrPrehledu.Typy.Cokoruna
                Return MoneyTemplate
            Case ParametrPrehledu.Typy.Provoz
                Return ProvozyTemplate
            Case ParametrPrehledu.Typy.Blok
                Return BlokyTemplate
            Case ParametrPrehledu.Typy.SQLEnum
                Return SqlEnumTemplate
            Case ParametrPrehledu.Typy.Terminal
                Return TerminalyTemplate
            Case ParametrPrehledu.Typy.Logicke
                Return LogickeTemplate
            Case ParametrPrehledu.Typy.ProvozStravovaci
                Return StravovaciProvozyTemplate
            Case ParametrPrehledu.Typy.ProvozVydejkovyObjednavkovy
                Return SkladoveProvozyTemplate
            ' Every type not listed, including any newly added one, gets the plain text template.
            Case Else
                Return TextTemplate
        End Select
    End Function
End Class
