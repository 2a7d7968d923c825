' Passes its base command an action that opens a given Popup.
Imports cz.solrovan.common
Imports System.Windows.Controls

Public Class OpenPopupCommand
    Inherits clsGenericCommand
    Sub New()

        MyBase.New(Sub(x As Primitives.Popup) x.IsOpen = True)
    End Sub

End Class
