Imports System.IO
Imports System.Reflection

''' <summary>
''' Finds add-in modules: public non-abstract types implementing IModul in DLLs from the "moduly"
''' folder beside the application.
''' </summary>
Public Class clsModulyDLL
#Region "Class Plugin"
    ' A plugin comprises the path to the assembly and the class name
    Public Class Plugin
        ' The path of the assembly
        Public Property AssemblyPath() As String
            Get
                Return mAssemblyPath
            End Get
            Friend Set(ByVal value As String)
                mAssemblyPath = value
            End Set
        End Property
        Private mAssemblyPath As String

        ''' <summary>
        ''' File name without extension, e.g. "...\moduly\Sklad.dll" gives "Sklad".
        ''' </summary>
        Public ReadOnly Property DLL() As String
            Get
                Dim DllName As String = AssemblyPath
                Dim oFileInfo As FileInfo = My.Computer.FileSystem.GetFileInfo(DllName)
                Return oFileInfo.Name.Substring(0, oFileInfo.Name.Length - oFileInfo.Extension.Length)
            End Get
        End Property

        ' The name of the class
        Public Property ClassName() As String
            Get
                Return mClassName
            End Get
            Friend Set(ByVal value As String)
                mClassName = value
            End Set
        End Property
        Private mClassName As String

        Public Property Name() As String
            Get
                Return mName
            End Get
            Friend Set(ByVal value As String)
                mName = value
            End Set
        End Property
        Private mName As String

        ' Whether the plugin should be loaded on startup
        Public AllwaysLoad As Boolean
    End Class
#End Region 'Class Plugin

    Private Shared mModuly As List(Of IModul)
    ''' <summary>
    ''' Loaded on first read. If the folder is missing or holds no plugins this stays Nothing, so
    ''' callers must handle Nothing, and the next read searches again.
    ''' </summary>
    Public Shared ReadOnly Property Moduly() As List(Of IModul)
        Get
            If mModuly Is Nothing Then NactiModuly()
            Return mModuly
        End Get
    End Property

    ' Get a list of plugins which implement the IModul interface
    Private Shared Function DostupneModuly() As List(Of Plugin)
        ' Nothing when the folder is missing or yields no plugins, never an empty list.
        Return FindPlugins("moduly/", "IModul")
    End Function

    ' Search within the files in the directory for any assemblies which
    ' implement the given interface
    Private Shared Function FindPlugins(ByVal strPath As String, ByVal strInterface As String) As List(Of Plugin)
        ' Create a list of plugins
        Dim Plugins As New List(Of Plugin)
        strPath = My.Application.Info.DirectoryPath & "/" & strPath

        Dim DLLAssembly As Assembly

        ' Get the files into an array
        If Not Directory.Exists(strPath) Then Return Nothing
        ' Also matches directories named *.dll. LoadFrom fails on those and the catch below skips
        ' them.
        Dim FilePaths As String() = Directory.GetFileSystemEntries(strPath, "*.dll")

        ' For each file found
        For FileCount As Integer = 0 To FilePaths.Length - 1

            ' Get the DLL as an assembly
            Try
                ' A file that fails to load, or whose types cannot be listed, is silently skipped.
                DLLAssembly = Assembly.LoadFrom(FilePaths(FileCount))
                ' Look within the assembly for types which implement the interface
                ExamineAssembly(DLLAssembly, strInterface, Plugins)
            Catch e As Exception
                ' Assembly is not in the correct format - ignore this file/assembly  
            End Try
        Next

        ' If there were no suitable assemblies found then there are no plugins: 
        ' return nothing, otherwise return the list of plugins
        If Plugins.Count = 0 Then
            Return Nothing
        Else
            Return Plugins
        End If
    End Function

    ' Look within the specified assembly for types which implement the given
    ' interface
    Private Shared Sub ExamineAssembly(ByVal objDLL As Assembly, ByVal strInterface As String, ByVal Plugins As List(Of Plugin))
        ' Look through public types in assembly
        For Each objExportedObject As Type In objDLL.GetTypes()
            ' The interface is matched by name ignoring case, so an interface called IModul in any
            ' namespace qualifies.
            If objExportedObject.IsPublic Then
                ' Ignore abstract classes
                If Not ((objExportedObject.Attributes And TypeAttributes.Abstract) = TypeAttributes.Abstract) Then
                    ' See whether type implements the interface
                    Dim MyInterface As Type = objExportedObject.GetInterface(strInterface, True)

                    If MyInterface IsNot Nothing Then
                        ' Create a Plugin object for this plugin, add to list
                        Dim Plugin As New Plugin

                        Plugin.AssemblyPath = objDLL.Location
                        Plugin.ClassName = objExportedObject.FullName
                        Plugin.Name = objExportedObject.Name

                        ' A throwaway instance is built only to read AllwaysLoad. If
                        ' CreateInstance returns Nothing this throws, and the catch in FindPlugins
                        ' drops the remaining types of this assembly.
                        Plugin.AllwaysLoad = CreateInstance(Plugin).VlastnostiModulu.AllwaysLoad

                        Plugins.Add(Plugin)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns a new instance of the first public non-abstract IModul type, or Nothing. Unlike
    ''' FindPlugins, load errors propagate to the caller.
    ''' </summary>
    Public Shared Function DejInterface(FullDLLName As String) As IModul
        Dim DLLAssembly As Assembly = Assembly.LoadFrom(FullDLLName)

        For Each objExportedObject As Type In DLLAssembly.GetTypes()
            If objExportedObject.IsPublic Then
                If (objExportedObject.Attributes And TypeAttributes.Abstract) <> TypeAttributes.Abstract Then
                    Dim MyInterface As Type = objExportedObject.GetInterface("IModul", True)
                    If MyInterface IsNot Nothing Then
                        Return DLLAssembly.CreateInstance(objExportedObject.FullName)
                    End If
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing when loading or instantiation fails. The result is converted to IModul on
    ''' return.
    ''' </summary>
    Private Shared Function CreateInstance(Plugin As Plugin) As IModul
        Dim newobject As Object
        Try
            ' Get the assembly that contains the specified class
            Dim DLLAssembly = Assembly.LoadFrom(Plugin.AssemblyPath)

            ' Create and return an instance of the type
            newobject = DLLAssembly.CreateInstance(Plugin.ClassName)
        Catch e As Exception
            'Chyba. Vrat nothing
            Return Nothing
        End Try

        Return newobject
    End Function

    ''' <summary>
    ''' Each plugin gets a fresh instance here, separate from the one made during discovery. A
    ''' failing plugin is logged and left out.
    ''' </summary>
    Private Shared Sub NactiModuly()
        If mModuly IsNot Nothing Then Return

        ' Najdi moduly v prislusne slozce
        Dim Plugins As List(Of Plugin) = DostupneModuly()
        If Plugins Is Nothing Then Return

        ' Pro kazdy modul vytvor instanci
        mModuly = New List(Of IModul)

        For Each objPlugin As Plugin In Plugins
            Try
                Dim InstanceModulu As IModul = CreateInstance(objPlugin)
                ' A Nothing instance throws here and is logged, so that module is skipped.
                InstanceModulu.VlastnostiModulu = objPlugin
                mModuly.Add(InstanceModulu)
            Catch ex As Exception
                clsLogError.LogError(ex)
            End Try
        Next
    End Sub
End Class
