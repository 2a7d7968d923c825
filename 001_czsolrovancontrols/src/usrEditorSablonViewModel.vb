' Backs a template editor. Tridy lists the types in the assembly of the type passed to the
' constructor, and the chosen one becomes VybranaTrida. Struktura then describes its properties
' through clsVerejnePropertky.DejPropertky, scoped by that constructor type's namespace. Sablona
' holds the edited template text and raises change notification.
Imports System.Windows.Controls
Imports cz.solrovan.common
Imports System.Reflection
Imports cz.solrovan.sys

Public Class usrEditorSablonViewModel
    Inherits clsViewModelBase

    Private mVybranaTrida As Type
    Private mProTridu As Type
    Private mSablona As String

    Public ReadOnly Property Tridy As Type()
        Get
            If mProTridu Is Nothing Then
                Return Nothing
            End If
            Return clsVerejnePropertky.Tridy(Assembly.GetAssembly(mProTridu))
        End Get
    End Property
    Public Property Sablona As String
        Get
            Return mSablona
        End Get
        Set(value As String)
            mSablona = value
            OnPropertyChanged("Sablona")
        End Set
    End Property

    Public Property VybranaTrida As Type
        Get
            Return mVybranaTrida
        End Get
        Set(value As Type)
            mVybranaTrida = value
            OnPropertyChanged("VybranaTrida")
            ' Struktura has no backing field and is recomputed on every read, so bindings only
            ' refresh it when this notice is raised after a new selection.
            OnPropertyChanged("Struktura")
        End Set
    End Property

    Public ReadOnly Property Struktura As List(Of ITypStrukturyPropertky)
        Get
            If VybranaTrida Is Nothing Then
                Return Nothing
            End If
            Return clsVerejnePropertky.DejPropertky(VybranaTrida, mProTridu.Namespace)
        End Get
    End Property

    Public Sub New(Typ As Type)
        Me.mProTridu = Typ
    End Sub


    ''' <summary>
    ''' Leaves mProTridu as Nothing, in which case Tridy returns Nothing.
    ''' </summary>
    Private Sub New()

    End Sub
End Class
