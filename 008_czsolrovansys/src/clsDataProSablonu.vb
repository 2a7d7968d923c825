' Builds and holds a tree of named string values that fill the «…» placeholders of a letter
' template, and converts that tree to and from XML. The main constructor loads the template
' document and collects every distinct placeholder. For each one, a reference object taken from
' the supplied objects gets the first chance to fill the tree. Otherwise the code walks or creates
' the slash-separated path of nodes and stores at the leaf the value looked up from the objects.
' Lookup methods then read single values, nodes or lists of repeated children by path, and
' getXML/setXML serialize the tree so it can be rebuilt without the template or objects.
Imports System.IO
Imports System.Xml
Imports System.Windows.Documents
Imports cz.solrovan.common

<Serializable()> _
Public Class clsDataProSablonu
    ''' <summary>
    ''' Root of the value tree, named "root" with an empty value when built by the constructors or
    ''' setXML; each placeholder path maps to a chain of child nodes under it.
    ''' </summary>
    Private mData As clsUzelDatProSablonu
    ''' <summary>
    ''' Set only by the template-based constructors; instances built from XML keep it Nothing.
    ''' </summary>
    Private ReadOnly mSablona As clsDopisSablona
    ''' <summary>
    ''' When set, zpracujCestu gives client name and address placeholders fixed values instead of
    ''' values read from the objects.
    ''' </summary>
    Private mProKoho As String
    ''' <summary>
    ''' Filled from the first supplied object that implements IObjektProSablonu; it gets the first
    ''' chance to fill each path.
    ''' </summary>
    Private mReferencniObjekt As IObjektProSablonu = Nothing
    ''' <summary>
    ''' Optional mapping from a placeholder path to the name passed to
    ''' clsVerejnePropertky.VratHodnotu; a Nothing or empty result skips the placeholder.
    ''' </summary>
    Private mPrekladNazvuPoli As Func(Of String, String) = Nothing
    ''' <summary>
    ''' Passed unchanged to the reference object's ZpracujCestu.
    ''' </summary>
    Private mDalsiParametry As Object

    Public Property Data() As clsUzelDatProSablonu
        Get
            Return mData
        End Get
        Set(ByVal value As clsUzelDatProSablonu)
            mData = value
        End Set
    End Property

    Public ReadOnly Property Sablona() As clsDopisSablona
        Get
            Return mSablona
        End Get
    End Property

    Public Property ProKoho() As String
        Get
            Return mProKoho
        End Get
        Set(ByVal value As String)
            mProKoho = value
        End Set
    End Property

    Public Property ReferencniObjekt() As IObjektProSablonu
        Get
            Return mReferencniObjekt
        End Get
        Set(ByVal value As IObjektProSablonu)
            mReferencniObjekt = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves every field at its default, so mData and mSablona are Nothing.
    ''' </summary>
    Private Sub New()
        'nic
    End Sub

    ''' <summary>
    ''' Rebuilds the tree from a string produced by getXML; no template is attached.
    ''' </summary>
    Public Sub New(ByVal Data As String)
        setXML(Data)
    End Sub

    ''' <summary>
    ''' Each shorter overload forwards to the full constructor with Nothing for the parameters it
    ''' omits.
    ''' </summary>
    Public Sub New(ByVal Sablona As clsDopisSablona, ByVal ParamArray Objekty As Object())
        Me.New(Sablona, Objekty, Nothing)
    End Sub

    Public Sub New(ByVal Sablona As clsDopisSablona, ByVal Objekty As Object(), ByVal ProKoho As String)
        Me.New(Sablona, Objekty, ProKoho, Nothing)
    End Sub

    Public Sub New(ByVal Sablona As clsDopisSablona, ByVal Objekty As Object(), ByVal ProKoho As String, ByVal PrekladNazvuPoli As Func(Of String, String))
        Me.New(Sablona, Objekty, ProKoho, PrekladNazvuPoli, Nothing)
    End Sub

    Public Sub New(ByVal Sablona As clsDopisSablona, ByVal Objekty As Object(), ByVal ProKoho As String, ByVal PrekladNazvuPoli As Func(Of String, String), ByVal DalsiParametry As Object)
        ' Throws before any state is set when no template is given.
        If (Sablona Is Nothing) Then
            Throw New ArgumentException("Nebyla zadána šablona dopisu!")
        End If
        If (ProKoho IsNot Nothing) Then Me.ProKoho = ProKoho
        mDalsiParametry = DalsiParametry
        mSablona = Sablona
        ' The tree starts empty on every template-based construction, so only placeholders present
        ' in this template end up in it.
        mData = New clsUzelDatProSablonu("root", "")
        mPrekladNazvuPoli = PrekladNazvuPoli

        ' With Objekty Nothing the result is an empty tree and the template is not parsed.
        If (Not Objekty Is Nothing) Then
            If mReferencniObjekt Is Nothing Then NactiReferencniObjekt(Objekty)
            Dim Dokument As FlowDocument = clsZpracovaniDokumentu.deserializujDokument(Sablona.Sablona) 'nahrajte šablonu dokumentu
            Dim rangeObsah As New TextRange(Dokument.ContentStart, Dokument.ContentEnd)
            Dim vstupniObsah As String = rangeObsah.Text 'text šablony
            ' Matches from « to the next », spanning line breaks; the match text keeps both
            ' markers, which zpracujCestu strips.
            Dim r As New System.Text.RegularExpressions.Regex("«([^»]|[\r\n])*»") 'pro výběr všech textů v uvozovkách (jednoznačné identifikátory)
            Dim dalsiHodnota As System.Text.RegularExpressions.Match
            'zjistí cesty k elementům v textu
            Dim hsMatches As New HashSet(Of String) 'abychom zjistili, jaké parametry se v dané šabloně vyskytují
            ' The set removes repeats, e.g. «Klient/CeleJmeno» appearing three times in the text
            ' is processed once.
            For Each dalsiHodnota In r.Matches(rangeObsah.Text)
                hsMatches.Add(dalsiHodnota.ToString)
            Next
            ' Roos.TemplateCulture holds the template's Jazyk while paths are processed and is
            ' reset to Nothing in Finally, so it is cleared even when a path throws.
            Try
                'procházím jednotivé parametry
                Roos.TemplateCulture = mSablona.Jazyk
                For Each Cesta As String In hsMatches
                    zpracujCestu(Cesta, Objekty)
                Next
            Catch ex As Exception
                Throw ex
            Finally
                Roos.TemplateCulture = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds the nodes for one placeholder path to mData; called once per distinct placeholder.
    ''' </summary>
    Private Sub zpracujCestu(ByVal Cesta As String, ByVal Objekty As Object())
        ' Repeats the scan while no reference object is set, so when none of the objects qualifies
        ' the list is searched again for each path.
        If mReferencniObjekt Is Nothing Then NactiReferencniObjekt(Objekty)

        ' A reference object that returns True has filled the tree itself and the generic walk is
        ' skipped; False or no reference object falls through.
        If mReferencniObjekt Is Nothing OrElse mReferencniObjekt.ZpracujCestu(Cesta.Replace("«", "").Replace("»", ""), mData, mDalsiParametry) = False Then
            'Získat hodnotu dle hodnot objektů dodaných v "Objekty"
            Dim NactenoHodnotu As String = Cesta.Replace("«", "").Replace("»", "")
            ' The untranslated path names the tree nodes; the translated name is used only to read
            ' the value.
            Dim PozadovanyPrekladNazvuPole As String = NactenoHodnotu

            ' Paths beginning with clsVlastnostiProSablony/ are never translated. In VB, comparing
            ' a String to Nothing with = is also true for "", so an empty translation skips the
            ' path too.
            If mPrekladNazvuPoli IsNot Nothing AndAlso Not NactenoHodnotu.StartsWith("clsVlastnostiProSablony/") Then
                PozadovanyPrekladNazvuPole = mPrekladNazvuPoli(NactenoHodnotu)
                If PozadovanyPrekladNazvuPole = Nothing Then Exit Sub
            End If
            'nyní hledám, zda cesta již existuje:
            Dim vPath As String() = NactenoHodnotu.Split("/"c)
            Dim vJakZnacka As clsUzelDatProSablonu = mData
            Dim vPosledniJakZnacka As clsUzelDatProSablonu
            ' Walks segments from the root, reusing a child of the same name or creating it; only
            ' the last segment gets a value, intermediate nodes get "". Example without ProKoho:
            ' "Klient/Adresa/Mesto" on an empty tree creates Klient(""), Adresa("") and
            ' Mesto(value from VratHodnotu).
            For nPoc As Integer = 0 To vPath.Count - 1
                Dim iDalsiVrstva As String = vPath(nPoc)
                vPosledniJakZnacka = Nothing
                ' With ProKoho set, a CeleJmeno segment in a path containing Klient gets a new
                ' node holding ProKoho, and Ulice, PSCSFormatem, Mesto and Nazev in a path
                ' containing Adresa get a new empty node, wherever the segment sits in the path;
                ' these nodes are appended without looking for an existing sibling.
                If ProKoho IsNot Nothing Then
                    If iDalsiVrstva = "CeleJmeno" And vPath.Contains("Klient") Then
                        vPosledniJakZnacka = New clsUzelDatProSablonu(iDalsiVrstva, ProKoho)
                        vJakZnacka.Potomci.Add(vPosledniJakZnacka)
                    ElseIf iDalsiVrstva = "Ulice" And vPath.Contains("Adresa") Then
                        vPosledniJakZnacka = New clsUzelDatProSablonu(iDalsiVrstva, "")
                        vJakZnacka.Potomci.Add(vPosledniJakZnacka)
                    ElseIf iDalsiVrstva = "PSCSFormatem" And vPath.Contains("Adresa") Then
                        vPosledniJakZnacka = New clsUzelDatProSablonu(iDalsiVrstva, "")
                        vJakZnacka.Potomci.Add(vPosledniJakZnacka)
                    ElseIf iDalsiVrstva = "Mesto" And vPath.Contains("Adresa") Then
                        vPosledniJakZnacka = New clsUzelDatProSablonu(iDalsiVrstva, "")
                        vJakZnacka.Potomci.Add(vPosledniJakZnacka)
                    ElseIf iDalsiVrstva = "Nazev" And vPath.Contains("Adresa") Then
                        vPosledniJakZnacka = New clsUzelDatProSablonu(iDalsiVrstva, "")
                        vJakZnacka.Potomci.Add(vPosledniJakZnacka)
                    Else
                        ' SingleOrDefault throws InvalidOperationException if two siblings share
                        ' the name, so path lookups need unique sibling names.
                        vPosledniJakZnacka = vJakZnacka.Potomci.SingleOrDefault(Function(f) f.NazevParametru = iDalsiVrstva)
                    End If
                Else
                    vPosledniJakZnacka = vJakZnacka.Potomci.SingleOrDefault(Function(f) f.NazevParametru = iDalsiVrstva)
                End If

                If vPosledniJakZnacka Is Nothing Then
                    ' A node found or created by the branches above is kept as is; VratHodnotu is
                    ' called only for a newly created last segment.
                    vPosledniJakZnacka = New clsUzelDatProSablonu(iDalsiVrstva, If(nPoc = vPath.Length - 1, clsVerejnePropertky.VratHodnotu(PozadovanyPrekladNazvuPole, Objekty), ""))
                    vJakZnacka.Potomci.Add(vPosledniJakZnacka)
                End If
                vJakZnacka = vPosledniJakZnacka
            Next
        End If
    End Sub

    ''' <summary>
    ''' Stops at the first object implementing IObjektProSablonu; when none does, the property is
    ''' left unchanged.
    ''' </summary>
    Private Sub NactiReferencniObjekt(ByVal Objekty As Object())
        Dim ReferencniObjekt As IObjektProSablonu = Nothing
        Dim dalsiObjekt As Object
        For Each dalsiObjekt In Objekty
            ReferencniObjekt = TryCast(dalsiObjekt, IObjektProSablonu)
            If Not ReferencniObjekt Is Nothing Then
                Me.ReferencniObjekt = ReferencniObjekt
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Follows the path from the root one child per segment and returns "" as soon as a segment is
    ''' missing, so a missing path and an empty value look the same; markers « » are removed, so a
    ''' raw placeholder is accepted.
    ''' </summary>
    Public Function dejHodnotu(ByVal Cesta As String) As String
        Dim NactenoHodnotu As String = Cesta.Replace("«", "").Replace("»", "")
        'A) nyní hledám, zda cesta již existuje:
        Dim vPath As String() = NactenoHodnotu.Split("/"c)
        Dim vJakZnacka As clsUzelDatProSablonu = mData
        For Each iDalsiVrstva As String In vPath
            vJakZnacka = vJakZnacka.Potomci.SingleOrDefault(Function(f) f.NazevParametru = iDalsiVrstva)
            If vJakZnacka Is Nothing Then Return "" 'záznam neexistuje
        Next
        Return vJakZnacka.HodnotaParametru
    End Function

    ''' <summary>
    ''' Same walk as dejHodnotu but returns the node itself, or Nothing when any segment is missing.
    ''' </summary>
    Public Function dejUzelDleCesty(ByVal Cesta As String) As clsUzelDatProSablonu
        Dim NactenoHodnotu As String = Cesta.Replace("«", "").Replace("»", "")
        'A) nyní hledám, zda cesta již existuje:
        Dim vPath As String() = NactenoHodnotu.Split("/"c)
        Dim vJakZnacka As clsUzelDatProSablonu = mData
        For Each iDalsiVrstva As String In vPath
            vJakZnacka = vJakZnacka.Potomci.SingleOrDefault(Function(f) f.NazevParametru = iDalsiVrstva)
            If vJakZnacka Is Nothing Then Return Nothing 'záznam neexistuje
        Next
        Return vJakZnacka
    End Function


#Region "získání hodnot specifických pro jednotlvé uživatele"
    ''' <summary>
    ''' Each getter here finds a single named child of the root, throws when it is absent, and
    ''' returns that node's children with one given name, which may repeat. Where is evaluated
    ''' lazily, so the result reflects Potomci at enumeration time and is empty when nothing
    ''' matches.
    ''' </summary>
    Public Function dejPolozkyDokladu() As IEnumerable(Of clsUzelDatProSablonu)
        Dim vUzelDokladu As clsUzelDatProSablonu = mData.Potomci.SingleOrDefault(Function(f) f.NazevParametru = "clsDoklad")
        If vUzelDokladu Is Nothing Then Throw New Exception("Nejsou vyplněny data pro doklad.")
        Return vUzelDokladu.Potomci.Where(Function(f) f.NazevParametru = "PolozkaDokladu")
    End Function

    Public Function dejPolozkyDokladuBezDPH() As IEnumerable(Of clsUzelDatProSablonu)
        Dim vUzelDokladu As clsUzelDatProSablonu = mData.Potomci.SingleOrDefault(Function(f) f.NazevParametru = "clsDoklad")
        If vUzelDokladu Is Nothing Then Throw New Exception("Nejsou vyplněna data pro doklad.")
        Return vUzelDokladu.Potomci.Where(Function(f) f.NazevParametru = "PolozkaDokladuBezDPH")
    End Function

    Public Function dejPolozkyRekapitulaceDPH() As IEnumerable(Of clsUzelDatProSablonu)
        Dim vUzelDokladu As clsUzelDatProSablonu = mData.Potomci.SingleOrDefault(Function(f) f.NazevParametru = "clsDoklad")
        If vUzelDokladu Is Nothing Then Throw New Exception("Nejsou vyplněny data pro doklad.")
        Return vUzelDokladu.Potomci.Where(Function(f) f.NazevParametru = "PolozkaRekapDPH")
    End Function

    Public Function dejAviza() As IEnumerable(Of clsUzelDatProSablonu)
        Dim vUzelDokladu As clsUzelDatProSablonu = mData.Potomci.SingleOrDefault(Function(f) f.NazevParametru = "clsDoklad")
        If vUzelDokladu Is Nothing Then Throw New Exception("Nejsou vyplněny data pro doklad.")
        Return vUzelDokladu.Potomci.Where(Function(f) f.NazevParametru = "Avizo")
    End Function

    Public Function dejAvizaDPH() As IEnumerable(Of clsUzelDatProSablonu)
        Dim vUzelDokladu As clsUzelDatProSablonu = mData.Potomci.SingleOrDefault(Function(f) f.NazevParametru = "clsDoklad")
        If vUzelDokladu Is Nothing Then Throw New Exception("Nejsou vyplněny data pro doklad.")
        Return vUzelDokladu.Potomci.Where(Function(f) f.NazevParametru = "AvizoDan")
    End Function

    ''' <summary>
    ''' Reads from clsObjednavkaHotel instead of clsDoklad.
    ''' </summary>
    Public Function dejSkupinyObjednavky() As IEnumerable(Of clsUzelDatProSablonu)
        Dim vUzelDokladu As clsUzelDatProSablonu = mData.Potomci.SingleOrDefault(Function(f) f.NazevParametru = "clsObjednavkaHotel")
        If vUzelDokladu Is Nothing Then Throw New Exception("Nejsou vyplněny data pro doklad.")
        Return vUzelDokladu.Potomci.Where(Function(f) f.NazevParametru = "PolozkaSkupina")
    End Function
    Public Function dejSkupinyObjednavky2() As IEnumerable(Of clsUzelDatProSablonu)
        Dim vUzelDokladu As clsUzelDatProSablonu = mData.Potomci.SingleOrDefault(Function(f) f.NazevParametru = "clsObjednavkaHotel")
        If vUzelDokladu Is Nothing Then Throw New Exception("Nejsou vyplněny data pro doklad.")
        Return vUzelDokladu.Potomci.Where(Function(f) f.NazevParametru = "PolozkaSkupina2")
    End Function
    Public Function dejSkupinyObjednavky3() As IEnumerable(Of clsUzelDatProSablonu)
        Dim vUzelDokladu As clsUzelDatProSablonu = mData.Potomci.SingleOrDefault(Function(f) f.NazevParametru = "clsObjednavkaHotel")
        If vUzelDokladu Is Nothing Then Throw New Exception("Nejsou vyplněna data pro doklad.")
        Return vUzelDokladu.Potomci.Where(Function(f) f.NazevParametru = "PolozkaSkupina3")
    End Function

    Public Function dejUbytovaniObjednavky() As IEnumerable(Of clsUzelDatProSablonu)
        Dim vUzelDokladu As clsUzelDatProSablonu = mData.Potomci.SingleOrDefault(Function(f) f.NazevParametru = "clsObjednavkaHotel")
        If vUzelDokladu Is Nothing Then Throw New Exception("Nejsou vyplněny data pro doklad.")
        Return vUzelDokladu.Potomci.Where(Function(f) f.NazevParametru = "PolozkaUbytovani")
    End Function

    Public Function dejSluzbyObjednavky() As IEnumerable(Of clsUzelDatProSablonu)
        Dim vUzelDokladu As clsUzelDatProSablonu = mData.Potomci.SingleOrDefault(Function(f) f.NazevParametru = "clsObjednavkaHotel")
        If vUzelDokladu Is Nothing Then Throw New Exception("Nejsou vyplněna data pro doklad.")
        Return vUzelDokladu.Potomci.Where(Function(f) f.NazevParametru = "PolozkaSluzba")
    End Function
    ''' <summary>
    ''' Returns the same PolozkaSluzba children as dejSluzbyObjednavky.
    ''' </summary>
    Public Function dejUbytovaciSluzbyStravovaniObjednavky() As IEnumerable(Of clsUzelDatProSablonu)
        Dim vUzelDokladu As clsUzelDatProSablonu = mData.Potomci.SingleOrDefault(Function(f) f.NazevParametru = "clsObjednavkaHotel")
        If vUzelDokladu Is Nothing Then Throw New Exception("Nejsou vyplněny data pro doklad.")
        Return vUzelDokladu.Potomci.Where(Function(f) f.NazevParametru = "PolozkaSluzba")
    End Function

    ''' <summary>
    ''' Goes one level deeper, clsDoklad then UbytovaniSeznam; a missing level throws.
    ''' </summary>
    Public Function dejUbytovaniObjednavkyProDoklad() As IEnumerable(Of clsUzelDatProSablonu)
        Dim vUzelDokladu As clsUzelDatProSablonu = mData.Potomci.SingleOrDefault(Function(f) f.NazevParametru = "clsDoklad")
        If vUzelDokladu Is Nothing Then Throw New Exception("Nejsou vyplněna data pro doklad.")
        Dim vSeznamUbytovaniSeznam As clsUzelDatProSablonu = vUzelDokladu.Potomci.SingleOrDefault(Function(f) f.NazevParametru = "UbytovaniSeznam")
        If vSeznamUbytovaniSeznam Is Nothing Then Throw New Exception("Nejsou vyplněna data pro doklad.")
        Return vSeznamUbytovaniSeznam.Potomci.Where(Function(f) f.NazevParametru = "PolozkaUbytovaniProDoklad")
    End Function
    ''' <summary>
    ''' Goes through clsDoklad then SluzbySeznam; a missing level throws.
    ''' </summary>
    Public Function dejSluzbyObjednavkyProDoklad() As IEnumerable(Of clsUzelDatProSablonu)
        Dim vUzelDokladu As clsUzelDatProSablonu = mData.Potomci.SingleOrDefault(Function(f) f.NazevParametru = "clsDoklad")
        If vUzelDokladu Is Nothing Then Throw New Exception("Nejsou vyplněna data pro doklad.")
        Dim vSeznamUbytovaniSeznam As clsUzelDatProSablonu = vUzelDokladu.Potomci.SingleOrDefault(Function(f) f.NazevParametru = "SluzbySeznam")
        If vSeznamUbytovaniSeznam Is Nothing Then Throw New Exception("Nejsou vyplněna data pro doklad.")
        Return vSeznamUbytovaniSeznam.Potomci.Where(Function(f) f.NazevParametru = "SluzbaUbytovaniProDoklad")
    End Function

    Public Function dejSeznamHostu() As IEnumerable(Of clsUzelDatProSablonu)
        Dim vUzelDokladu As clsUzelDatProSablonu = mData.Potomci.SingleOrDefault(Function(f) f.NazevParametru = "clsDoklad")
        If vUzelDokladu Is Nothing Then Throw New Exception("Nejsou vyplněna data pro doklad.")
        Return vUzelDokladu.Potomci.Where(Function(f) f.NazevParametru = "JmenoHosta")
    End Function

#End Region

    ''' <summary>
    ''' Writes the tree as unindented XML with a declaration; the document element takes the root's
    ''' name. Example: root→Klient→CeleJmeno="X" gives
    ''' &lt;root&gt;&lt;Klient&gt;&lt;CeleJmeno&gt;X&lt;/CeleJmeno&gt;&lt;/Klient&gt;&lt;/root&gt;.
    ''' </summary>
    Public Function getXML() As String
        Using outStringWriter As New StringWriter()
            Using xmlWriter As New XmlTextWriter(outStringWriter)
                xmlWriter.Formatting = System.Xml.Formatting.None
                xmlWriter.WriteStartDocument()
                xmlWriter.WriteStartElement(Me.Data.NazevParametru)
                zpracujPotomkaProXML(xmlWriter, Me.Data)
                xmlWriter.WriteEndElement()
                xmlWriter.WriteEndDocument()
                Return outStringWriter.ToString()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A node with a non-empty value is written as a text element and its children are not written;
    ''' a node with an empty value becomes an element holding its children, so an empty leaf is an
    ''' empty element.
    ''' </summary>
    Public Sub zpracujPotomkaProXML(ByVal xmlWriter As XmlWriter, ByVal Uzel As clsUzelDatProSablonu)
        For Each dalsiPotomek In Uzel.Potomci
            If Not String.IsNullOrEmpty(dalsiPotomek.HodnotaParametru) Then
                xmlWriter.WriteElementString(dalsiPotomek.NazevParametru, dalsiPotomek.HodnotaParametru)
            Else
                xmlWriter.WriteStartElement(dalsiPotomek.NazevParametru)
                zpracujPotomkaProXML(xmlWriter, dalsiPotomek)
                xmlWriter.WriteEndElement()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Inverse of getXML: the document element's name is not kept, the new root is named "root",
    ''' and mData is replaced only after parsing; invalid XML throws from LoadXml and leaves mData
    ''' unchanged.
    ''' </summary>
    Public Sub setXML(ByVal Retezec As String)
        Dim xmlDoc As New XmlDocument()
        ' Stops LoadXml from resolving external DTDs or entities.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(Retezec)
        Dim Root = New clsUzelDatProSablonu("root", "")
        ZpracujXMLDoDatProSablonu(xmlDoc.DocumentElement, Root)
        mData = Root
    End Sub

    Private Sub ZpracujXMLDoDatProSablonu(ByVal XML As XmlElement, ByVal Uzel As clsUzelDatProSablonu)
        Dim potomek As XmlNode
        For Each potomek In XML.ChildNodes
            ' An element whose first child is not text becomes a container read recursively; one
            ' whose first child is text becomes a leaf with that text; an empty element becomes a
            ' leaf with "", matching how zpracujPotomkaProXML writes values and containers.
            If potomek.HasChildNodes AndAlso potomek.FirstChild.NodeType <> XmlNodeType.Text Then
                Dim Pom As New clsUzelDatProSablonu(potomek.Name, "")
                Uzel.Potomci.Add(Pom)
                ZpracujXMLDoDatProSablonu(CType(potomek, XmlElement), Pom)
            ElseIf potomek.HasChildNodes Then
                Uzel.Potomci.Add(New clsUzelDatProSablonu(potomek.Name, potomek.FirstChild.Value))
            Else
                Uzel.Potomci.Add(New clsUzelDatProSablonu(potomek.Name, ""))
            End If
        Next
    End Sub
End Class
