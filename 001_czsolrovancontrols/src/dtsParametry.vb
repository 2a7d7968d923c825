' Chooses which WPF DataTemplate displays a parameter row. SelectTemplate reads the parameter's
' Typ from the item and returns the matching template property, which whoever creates the selector
' fills in. Every Typ without its own case gets TextTemplate.
Imports System.Windows
Imports System.Windows.Controls
Imports cz.solrovan.sys

Public Class dtsParametry
    Inherits DataTemplateSelector

    ''' <summary>
    ''' These are plain auto-properties with no change notification, so each SelectTemplate call
    ''' reads whatever is set at that moment. A property left unset makes its case return Nothing.
    ''' </summary>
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

        ' The item must be a clsParametrPrehleduViewModel. Any other object makes CType throw
        ' InvalidCastException, and Nothing fails as soon as ParametrPrehledu is read on it.
        Dim cnt As clsParametrPrehleduViewModel = CType(item, clsParametrPrehleduViewModel)
        
        Select Case cnt.ParametrPrehledu.Typ
            Case ParametrPrehledu.Typy.CeleCislo
                Return IntTemplate
            Case ParametrPrehledu.Typy.DateJeden
                Return DateTemplate
            Case ParametrPrehledu.Typy.DateMesic
                Return DateMesicTemplate
            Case ParametrPrehledu.Typy.DateRozsah
                Return DateRozsahTemplate
            Case ParametrPrehledu.Typy.DateTimeJeden
                Return DateTimeTemplate
            ' DateTimeRozsah is served by DateTimeRozsahTemplate. The mapping goes by these cases,
            ' not by the template names.
            Case ParametrPrehledu.Typy.DateTimeRozsah
                Return DateTimeRozsahTemplate
            Case ParametrPrehledu.Typy.IDs
                Return IDsTemplate
            Case ParametrPrehledu.Typy.Money
                Return MoneyTemplate
            Case ParametrPrehledu.Typy.Provozy
                Return ProvozyTemplate
            Case ParametrPrehledu.Typy.Bloky
                Return BlokyTemplate
            Case ParametrPrehledu.Typy.SQLEnum
                Return SqlEnumTemplate
            Case ParametrPrehledu.Typy.Terminaly
                Return TerminalyTemplate
            Case ParametrPrehledu.Typy.Logicke
                Return LogickeTemplate
            ' The enum member StavovaciProvozy pairs with the property StravovaciProvozyTemplate.
            ' Keep the names exactly as written.
            Case ParametrPrehledu.Typy.StavovaciProvozy
                Return StravovaciProvozyTemplate
            Case ParametrPrehledu.Typy.SkladoveProvozy
                Return SkladoveProvozyTemplate
            ' Any Typ not listed above, whether it exists now or is added to the enum later, lands
            ' here rather than raising an error.
            Case Else
                Return TextTemplate
        End Select
    End Function
End Class
