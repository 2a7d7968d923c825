' Holds one aggregate column definition belonging to a clsPrehled: its SQL expression, name,
' display format, sort direction and two flags for including a sum and an overall subtotal. Every
' setter except Razeni raises a change notification through the base class. The XML property
' carries these values both ways: its getter builds an AGREG element from the current values, and
' its setter loads such a string back into the properties. ToString returns the same XML.
Imports cz.solrovan.common

Public Class AgregacniSloupec
    Inherits cz.solrovan.common.clsPropertyChangedBase
    Private ReadOnly mPrehled As clsPrehled
    Private mSQL As String
    Private mNazev As String
    Private mZahrnoutSoucet As Boolean
    Private mZahrnoutCelkovyMezisoucet As Boolean = False
    Private mFormat As String
    Private mRazeni As SmerRazeni = SmerRazeni.Vzestupne

    ''' <summary>
    ''' Only code in this assembly can create an instance, and the owning clsPrehled stays fixed for
    ''' the object's lifetime.
    ''' </summary>
    Friend Sub New(ByVal Prehled As clsPrehled)
        mPrehled = Prehled
    End Sub

    Public ReadOnly Property Prehled As clsPrehled
        Get
            Return mPrehled
        End Get
    End Property

    ''' <summary>
    ''' Returns the serialized form, so printing or debugging the object shows its full XML rather
    ''' than the type name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.XML
    End Function

    Public Property Razeni As SmerRazeni
        Get
            Return mRazeni
        End Get
        Set(value As SmerRazeni)
            mRazeni = value
        End Set
    End Property

    Public Property Format As String
        Get
            Return mFormat
        End Get
        Set(value As String)
            mFormat = value
            Me.OnPropertyChanged("Format")
        End Set
    End Property

    Public Property SQL As String
        Get
            ' Turns any &lt; and &gt; left in the text into < and >, so a stored "x &lt; 5"
            ' reads as "x < 5".
            If mSQL Is Nothing Then Return Nothing
            Return mSQL.Replace("&gt;", ">").Replace("&lt;", "<")
        End Get
        Set(value As String)
            mSQL = value
            Me.OnPropertyChanged("SQL")
        End Set
    End Property

    Public Property Nazev As String
        Get
            Return mNazev
        End Get
        Set(value As String)
            mNazev = value
            Me.OnPropertyChanged("Nazev")
        End Set
    End Property

    Public Property ZahrnoutSoucet As Boolean
        Get
            Return mZahrnoutSoucet
        End Get
        Set(value As Boolean)
            mZahrnoutSoucet = value
            Me.OnPropertyChanged("ZahrnoutSoucet")
        End Set
    End Property

    Public Property ZahrnoutCelkovyMezisoucet As Boolean
        Get
            Return mZahrnoutCelkovyMezisoucet
        End Get
        Set(value As Boolean)
            mZahrnoutCelkovyMezisoucet = value
            Me.OnPropertyChanged("ZahrnoutCelkovyMezisoucet")
        End Set
    End Property

    Public Property XML As String
        Get
            Dim xd As New System.Xml.XmlDocument, xe As System.Xml.XmlElement
            ' SQL, NAZEV and FORMAT are written only when non-empty, but the two flags (as 1 or 0)
            ' and the sort direction (by its enum name) are always written, so a fresh object
            ' yields
            ' <AGREG><SOUCET>0</SOUCET><CELKOVYMEZISOUCET>0</CELKOVYMEZISOUCET><RAZENI>Vzestupne</RAZENI></AGREG>.
            xd.LoadXml("<AGREG />")
            ' InnerText escapes < and > on write, and InnerText reverses this on read.
            If Me.SQL <> "" Then xe = xd.DocumentElement.AppendChild(xd.CreateElement("SQL")) : xe.InnerText = Me.SQL
            If Me.Nazev <> "" Then xd.DocumentElement.AppendChild(xd.CreateElement("NAZEV")).AppendChild(xd.CreateTextNode(Me.Nazev))
            If Me.Format <> "" Then xd.DocumentElement.AppendChild(xd.CreateElement("FORMAT")).InnerText = Me.Format
            xd.DocumentElement.AppendChild(xd.CreateElement("SOUCET")).AppendChild(xd.CreateTextNode(If(Me.ZahrnoutSoucet, "1", "0")))
            xd.DocumentElement.AppendChild(xd.CreateElement("CELKOVYMEZISOUCET")).AppendChild(xd.CreateTextNode(If(Me.ZahrnoutCelkovyMezisoucet, "1", "0")))
            xd.DocumentElement.AppendChild(xd.CreateElement("RAZENI")).InnerText = Me.Razeni.ToString
            Return xd.InnerXml
        End Get
        Set(Value As String)
            ' An empty string resets SQL, the name, both flags and the sort direction to their
            ' defaults, but leaves Format as it was.
            If Value = "" Then
                Me.SQL = ""
                Me.Nazev = ""
                Me.ZahrnoutSoucet = False
                Me.ZahrnoutCelkovyMezisoucet = False
                Me.Razeni = SmerRazeni.Vzestupne
            Else
                Dim xd As New System.Xml.XmlDocument, xn As System.Xml.XmlNode
                ' With no resolver, external entities or DTDs referenced by the input are not
                ' fetched while loading.
                xd.XmlResolver = Nothing
                ' Malformed input throws here, before any property has been touched, so a failed
                ' load leaves the object unchanged.
                xd.LoadXml(Value)
                ' A missing SQL or NAZEV element keeps the current value, while a missing FORMAT
                ' element clears the format.
                xn = xd.DocumentElement.SelectSingleNode("SQL") : If xn Is Nothing = False Then Me.SQL = xn.InnerText
                xn = xd.DocumentElement.SelectSingleNode("NAZEV") : If xn Is Nothing = False Then Me.Nazev = xn.InnerText
                xn = xd.DocumentElement.SelectSingleNode("FORMAT") : If xn Is Nothing = False Then Me.Format = xn.InnerText Else Me.Format = ""
                xn = xd.DocumentElement.SelectSingleNode("RAZENI")
                If xn Is Nothing = False Then
                    ' The comparison ignores case and covers the name the getter writes, so RAZENI
                    ' of ASC or Vzestupne gives ascending, while any other text, such as DESC or
                    ' an empty element, gives descending.
                    If {"asc", "vzestupne"}.Contains(xn.InnerXml.ToLower) Then Me.Razeni = SmerRazeni.Vzestupne Else Me.Razeni = SmerRazeni.Sestupne
                Else
                    Me.Razeni = SmerRazeni.Vzestupne
                End If
                ' Only the exact text 1 sets a flag and any other text clears it, while a missing
                ' element leaves the flag unchanged.
                xn = xd.DocumentElement.SelectSingleNode("SOUCET") : If xn Is Nothing = False Then Me.ZahrnoutSoucet = xn.InnerXml = "1"
                xn = xd.DocumentElement.SelectSingleNode("CELKOVYMEZISOUCET") : If xn Is Nothing = False Then Me.ZahrnoutCelkovyMezisoucet = xn.InnerXml = "1"
            End If
        End Set
    End Property
End Class
