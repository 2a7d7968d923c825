Imports System.Windows

''' <summary>
''' Prevadi enum na viditelnost. Pokud se hodnota rovna VisibleValue, vrati Visible, jinak Collapsed.
''' </summary>
Public Class ConvEnumToVisibility
    Inherits ConvFunction

    Private mVisibleValue As [Enum] = Nothing
    ''' <summary>
    ''' Hodnota pro Vznamenani Visible
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property VisibleValue() As [Enum]
        Get
            Return mVisibleValue
        End Get
        Set(ByVal value As [Enum])
            mVisibleValue = value
        End Set
    End Property

    Public Sub New()
        MyBase.New(Nothing)
        Funct = AddressOf GetVisibility
    End Sub

    Private Function GetVisibility(ByVal MyEnum As [Enum]) As Visibility

        ' Without VisibleValue everything is visible. Equals on a boxed enum also compares the
        ' type, so another enum with the same number gives Collapsed. The bound value must not be
        ' null once VisibleValue is set.
        If mVisibleValue IsNot Nothing Then
            Dim ivychod As Integer = 0
            If (MyEnum.Equals(VisibleValue)) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        Else
            Return Visibility.Visible
        End If
    End Function

End Class
