''' <summary>
''' Packs named streams into a ZIP archive and extracts archives, in two variants: one based on
''' System.IO.Packaging (Compress, Decompress) and one based on the DotNetZip library (Compress2,
''' Decompress2, DecompressFile2). Soubor pairs an entry path with the stream its content is read
''' from. Both extraction routines check entries with JeUvnitrAdresare and throw IOException when an
''' entry resolves outside the target directory; Decompress2 checks every entry before extracting
''' any, while Decompress checks each part just before writing it. Decompress reads back only parts
''' with the content type that Compress gives to each part.
''' </summary>
Public Class clsZIP

    ''' <summary>
    ''' The stream is read from its current position to the end and is never closed here, so the
    ''' caller keeps ownership of it.
    ''' </summary>
    Public Structure Soubor
        ''' <summary>
        ''' Relativni cesta k souboru (kterou pouziva Windows).
        ''' </summary>
        Private ReadOnly mNazev As String
        Private ReadOnly mStream As IO.Stream

        Public ReadOnly Property Nazev As String
            Get
                Return mNazev
            End Get
        End Property
        Public ReadOnly Property Stream As IO.Stream
            Get
                Return mStream
            End Get
        End Property

        Public Sub New(ByVal Nazev As String, ByVal Stream As IO.Stream)
            mNazev = Nazev
            mStream = Stream
        End Sub
    End Structure

    ''' <summary>
    ''' Vytvori cilovy ZIP soubor FileName a prida do neho pozadovane soubory.
    ''' </summary>
    ''' <param name="FileName">Plna cesta k cilovemu ZIP souboru.</param>
    ''' <param name="Soubory">Pole souboru, ktere chceme pridat.</param>
    Public Shared Sub Compress(ByVal FileName As String, ByVal Soubory() As Soubor)
        ' The extension check ignores case: "data.ZIP" is kept as it is, and "data" becomes
        ' "data.zip".
        If Not FileName.ToLower.EndsWith(".zip") Then FileName &= ".zip"
        ' FileMode.Create overwrites an existing file.
        Dim package As IO.Packaging.Package = IO.Packaging.Package.Open(FileName, IO.FileMode.Create, IO.FileAccess.ReadWrite)
        package.PackageProperties.Created = Date.Now()
        package.PackageProperties.Creator = "ISKAM 4"
        package.PackageProperties.Identifier = System.Guid.NewGuid.ToString

        For Each polozka As Soubor In Soubory
            ' Converts the Windows relative path into a part URI, so "dir\a.txt" becomes
            ' "/dir/a.txt". The application/zip content type is the marker that Decompress looks
            ' for.
            Dim part As System.IO.Packaging.PackagePart = package.CreatePart(New Uri("/" & polozka.Nazev.Replace("\", "/"), UriKind.Relative), Net.Mime.MediaTypeNames.Application.Zip, System.IO.Packaging.CompressionOption.Normal)
            Dim bytesRead As Integer
            ' Copies the stream in 4096-byte blocks until Read returns 0.
            Dim buffer As Byte() = New Byte(4095) {}
            Using target As System.IO.Stream = part.GetStream
                While True
                    bytesRead = polozka.Stream.Read(buffer, 0, buffer.Length)
                    If bytesRead = 0 Then Exit While
                    target.Write(buffer, 0, bytesRead)
                End While
            End Using
        Next
        ' Closing writes the package to disk.
        package.Close()
    End Sub

    ''' <summary>
    ''' Vytvori cilovy ZIP soubor FileName a prida do neho pozadovane soubory. 
    ''' Kvuli vyssi rychlosti vyuziva 3rd party knihovnu DotNetZip.
    ''' </summary>
    ''' <param name="FileName">Plna cesta k cilovemu ZIP souboru.</param>
    ''' <param name="Soubory">Pole souboru, ktere chceme pridat.</param>
    Public Shared Sub Compress2(ByVal FileName As String, ByVal Soubory() As clsZIP.Soubor)
        ' Unlike Compress, this adds no ".zip" extension and stores entry names exactly as given.
        Using zip1 As New Ionic.Zip.ZipFile
            Array.ForEach(Soubory, Sub(f) zip1.AddEntry(f.Nazev, f.Stream))
            zip1.Save(FileName)
        End Using
    End Sub

    ''' <summary>
    ''' Dekomprimuje vybrany ZIP soubor do zadaneho adresare.
    ''' </summary>
    ''' <param name="FileName">Plna cesta k ZIP souboru.</param>
    ''' <param name="DecompressPath">Adresar, kam se ZIP soubor rozzipuje.</param>
    Public Shared Sub Decompress2(ByVal FileName As String, ByVal DecompressPath As String)
        Using zip1 As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(FileName)
            For Each e As Ionic.Zip.ZipEntry In zip1
                If Not JeUvnitrAdresare(DecompressPath, e.FileName) Then Throw New IO.IOException("Cesta polozky je mimo cilovy adresar: " & e.FileName)
            Next
            ' Runs only after every entry has passed the directory check.
            zip1.ExtractAll(DecompressPath)
        End Using
    End Sub

    ''' <summary>
    ''' Resolves the entry path against the base directory. For a base of C:\out and an entry of
    ''' ..\x.txt, the result is C:\x.txt, which fails. The trailing separator keeps a sibling such
    ''' as C:\outer from matching.
    ''' </summary>
    Private Shared Function JeUvnitrAdresare(ByVal Zaklad As String, ByVal Cesta As String) As Boolean
        ' An empty base directory means the current directory.
        Dim z As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(Zaklad), ".", Zaklad))
        If Not z.EndsWith(IO.Path.DirectorySeparatorChar.ToString) Then z &= IO.Path.DirectorySeparatorChar
        Dim c As String = IO.Path.GetFullPath(IO.Path.Combine(z, Cesta))
        Return c.StartsWith(z, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns the text of the single entry whose name matches File ignoring case, or "" when there
    ''' is no such entry. The Finally block disposes the archive on every path, including the early
    ''' return.
    ''' </summary>
    Public Shared Function DecompressFile2(ByVal FileName As String, ByVal File As String) As String
        Dim z As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(FileName)
        Try
            ' If two entries differ only by case, SingleOrDefault throws
            ' InvalidOperationException.
            Dim e As Ionic.Zip.ZipEntry = z.SingleOrDefault(Function(d) d.FileName.ToLower = File.ToLower)
            If Not e Is Nothing Then
                Dim o As New IO.MemoryStream
                e.Extract(o)
                ' Rewinds the stream after extraction; without this, the reader would start at the
                ' end and return "".
                o.Position = 0
                Return New IO.StreamReader(o).ReadToEnd
            End If
        Finally
            If Not z Is Nothing Then z.Dispose()
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Dekomprimuje vybrany ZIP soubor do zadaneho adresare.
    ''' </summary>
    ''' <param name="FileName">Plna cesta k ZIP souboru.</param>
    ''' <param name="DecompressPath">Adresar, kam se ZIP soubor rozzipuje.</param>
    Public Shared Sub Decompress(ByVal FileName As String, ByVal DecompressPath As String)
        Dim package As IO.Packaging.Package = IO.Packaging.Package.Open(FileName, IO.FileMode.Open, IO.FileAccess.Read)
        For Each part As IO.Packaging.PackagePart In package.GetParts
            ' Skips parts with any other content type, such as the package's own properties and
            ' relationship parts.
            If part.ContentType.Equals(Net.Mime.MediaTypeNames.Application.Zip, StringComparison.OrdinalIgnoreCase) Then
                ' Converts the part URI back to a relative path without the leading separator, so
                ' "/dir/a.txt" becomes "dir\a.txt" on Windows.
                Dim relativniCesta As String = part.Uri.ToString.Replace("/", IO.Path.DirectorySeparatorChar).Substring(1)
                If Not JeUvnitrAdresare(DecompressPath, relativniCesta) Then Throw New IO.IOException("Cesta polozky je mimo cilovy adresar: " & part.Uri.ToString)
                Dim cilovySoubor As String = IO.Path.Combine(DecompressPath, relativniCesta)
                Dim cilovyAdresar As String = IO.Path.GetDirectoryName(cilovySoubor)
                ' Creates any missing subdirectories before the file is written.
                If Not IO.Directory.Exists(cilovyAdresar) Then IO.Directory.CreateDirectory(cilovyAdresar)
                Using source As System.IO.Stream = part.GetStream
                    ' File.Create overwrites an existing file with the same name.
                    Using target As System.IO.FileStream = IO.File.Create(cilovySoubor)
                        Dim buffer As Byte() = New Byte(4095) {}
                        Dim bytesRead As Integer
                        While True
                            bytesRead = source.Read(buffer, 0, buffer.Length)
                            If bytesRead = 0 Then Exit While
                            target.Write(buffer, 0, bytesRead)
                        End While
                    End Using
                End Using
            End If
        Next

        package.Close()
    End Sub
End Class
