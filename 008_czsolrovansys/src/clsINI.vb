Imports System.Xml
Imports cz.solrovan.common

''' <summary>
''' Práce s pomocným souborem ISKAMu. Do INI ukládáme dočasné hodnoty důležité pro aplikaci
''' </summary>
''' <remarks>Třída nemá být do metadat</remarks>
<cz.solrovan.common.NenabizetDoMetadat()> _
Public Class clsINI
    ''' <summary>
    ''' Defaults to iskam.ini in the application's directory. Being Shared, a change made through
    ''' IniFile applies to every later Uloz, Cti and Existuje call.
    ''' </summary>
    Private Shared mIniFile As String = My.Application.Info.DirectoryPath + "\iskam.ini"

    Public Shared Property IniFile() As String
        Get
            Return mIniFile
        End Get
        Set(ByVal value As String)
            mIniFile = value
        End Set
    End Property
    ''' <summary>
    ''' Existenci souboru testovat vždy před Čtením!
    ''' </summary>
    Public Shared Function Existuje() As Boolean
        ' Lets callers tell a missing file apart from the empty string that Cti returns on any
        ' failure.
        Return My.Computer.FileSystem.FileExists(IniFile)
    End Function

    ''' <summary>
    ''' Despite the INI name, the file is XML: each section is an element and each key a child
    ''' element holding the value as text. Every call reads the whole document and rewrites it.
    ''' </summary>
    Public Shared Sub Uloz(ByVal Sekce As String, ByVal Klic As String, ByVal Hodnota As String)
        Dim doc As New XmlDocument
        ' With no resolver, loading does not fetch external DTDs or entities.
        doc.XmlResolver = Nothing

        If Dir(mIniFile) <> "" Then
            doc.Load(mIniFile)
        Else
            ' A new file starts from an empty ISKAM4 root element.
            doc.LoadXml("<ISKAM4/>")
        End If

        Dim napolicko As XmlNode

        ' The // axis finds the section anywhere in the document, not only directly under the
        ' root.
        napolicko = doc.DocumentElement.SelectSingleNode("//" + Sekce + "/" + Klic)
        If Not napolicko Is Nothing Then
            napolicko.InnerText = Hodnota
        Else
            napolicko = doc.DocumentElement.SelectSingleNode("//" + Sekce)

            If napolicko Is Nothing Then
                napolicko = doc.DocumentElement.AppendChild(doc.CreateElement(Sekce))
            End If

            ' E.g. Uloz("Db", "Server", "x") on a new file gives
            ' <ISKAM4><Db><Server>x</Server></Db></ISKAM4>. CreateElement throws if a name is not
            ' a valid XML name.
            napolicko.AppendChild(doc.CreateElement(Klic)).InnerText = Hodnota
        End If

        doc.Save(mIniFile)

    End Sub

    Public Shared Function Cti(ByVal Sekce As String, ByVal Klic As String) As String
        Try
            Dim doc As New XmlDocument
            doc.XmlResolver = Nothing
            doc.Load(mIniFile)
            Dim napolicko As XmlNode
            napolicko = doc.DocumentElement.SelectSingleNode("//" + Sekce + "/" + Klic)

            ' A missing key leaves napolicko as Nothing, so this line throws and the Catch returns
            ' "". The same happens for a missing or unreadable file.
            Return napolicko.InnerText
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
