' Exposes the operator details stored in the core parameters as read-only properties of one shared
' view model instance. Each getter reads its value from clsParametr.Jadro at the moment it is
' called. Nothing is cached here, so a changed parameter shows on the next read.
Imports System.ComponentModel
Imports cz.solrovan.common

Public Class clsProvozovatelInfo
    Inherits clsViewModelBase

#Region "Flow"

    ''' <summary>
    ''' Created by the first DejJedinacka call and returned by every later one.
    ''' </summary>
    Private Shared mJedinacek As clsProvozovatelInfo

    ''' <summary>
    ''' Private, so DejJedinacka is the only way to get an instance.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    Public Shared Function DejJedinacka() As clsProvozovatelInfo
        If mJedinacek Is Nothing Then
            mJedinacek = New clsProvozovatelInfo
        End If
        Return mJedinacek
    End Function
#End Region

    ''' <summary>
    ''' Returns the Hodnota of the matching parameter with no conversion or null handling; the other
    ''' properties below follow the same pattern.
    ''' </summary>
    Public ReadOnly Property NazevProvozovatele() As String
        Get
            Return clsParametr.Jadro.NazevProvozovatele.Hodnota
        End Get
    End Property

    Public ReadOnly Property UliceProvozovatele() As String
        Get
            Return clsParametr.Jadro.UliceProvozovatele.Hodnota
        End Get
    End Property

    Public ReadOnly Property ObecProvozovatele() As String
        Get
            Return clsParametr.Jadro.ObecProvozovatele.Hodnota
        End Get
    End Property

    Public ReadOnly Property PSCProvozovatele() As String
        Get
            Return clsParametr.Jadro.PSCProvozovatele.Hodnota
        End Get
    End Property

    Public ReadOnly Property ICProvozovatele() As String
        Get
            Return clsParametr.Jadro.ICProvozovatele.Hodnota
        End Get
    End Property

    Public ReadOnly Property DICProvozovatele() As String
        Get
            Return clsParametr.Jadro.DICProvozovatele.Hodnota
        End Get
    End Property

    Public ReadOnly Property TelProvozovatele() As String
        Get
            Return clsParametr.Jadro.TelProvozovatele.Hodnota
        End Get
    End Property

    Public ReadOnly Property UcetProvozovatele() As String
        Get
            Return clsParametr.Jadro.UcetProvozovatele.Hodnota
        End Get
    End Property

    Public ReadOnly Property BankaProvozovatele() As String
        Get
            Return clsParametr.Jadro.BankaProvozovatele.Hodnota
        End Get
    End Property

End Class
