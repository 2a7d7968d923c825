' Interface contracts only, with no code: an Object-typed ID, a module tied to a
' clsModulyDLL.Plugin, and a host holding a WPF Window.
Imports System.Windows

Public Interface IID
    ReadOnly Property ID() As Object

End Interface

Public Interface IModul
    ReadOnly Property Nazev() As String

    ReadOnly Property DLL() As String

    Function MaUzivatelPravoKModulu() As Boolean

    Sub Inicializace()

    Sub Konec()

    Function SmimSkoncit() As Boolean

    Property VlastnostiModulu() As clsModulyDLL.Plugin

End Interface

Public Interface IJadroISKAM
    Sub ZobrazOkno(ByVal Co As clsISKAMURL)

    Property MainWindow() As Window

End Interface
