' Holds one data field definition belonging to a clsPrehled: its SQL expression, name, display
' format and WPF horizontal alignment, and each setter raises a change notification. The XML
' property stores and restores these values as a POLE element, and ToString returns that same XML.
Imports cz.solrovan.common
Imports System.Windows

Public Class DatovePole
    Inherits cz.solrovan.common.clsPropertyChangedBase
    Private ReadOnly mPrehled As clsPrehled
    Private mSQL As String
    Private mNazev As String
    Private mFormat As String
    Private mAlign As HorizontalAlignment = HorizontalAlignment.Left


    Friend Sub New(ByVal Prehled As clsPrehled)
        mPrehled = Prehled
    End Sub

    Public ReadOnly Property Prehled As clsPrehled
        Get
            Return mPrehled
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Me.XML
    End Function

    Public Property SQL As String
        Get
            ' Turns any &lt; and &gt; left in the text into < and >, for
            ' example "a &gt; b" becomes "a > b".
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

    Public Property Format As String
        Get
            Return mFormat
        End Get
        Set(value As String)
            mFormat = value
            Me.OnPropertyChanged("Format")
        End Set
    End Property

    Public Property Align As HorizontalAlignment
        Get
            Return mAlign
        End Get
        Set(value As HorizontalAlignment)
            mAlign = value
            Me.OnPropertyChanged("Align")
        End Set
    End Property

    Public Property XML As String
        Get
            Dim xd As New System.Xml.XmlDocument, xe As System.Xml.XmlElement
            ' SQL, NAZEV and FORMAT are written only when non-empty, but ALIGN is always written,
            ' so a new object serializes to <POLE><ALIGN>Left</ALIGN></POLE>.
            xd.LoadXml("<POLE />")
            If Me.SQL <> "" Then xe = xd.DocumentElement.AppendChild(xd.CreateElement("SQL")) : xe.InnerText = Me.SQL
            If Me.Nazev <> "" Then xe = xd.DocumentElement.AppendChild(xd.CreateElement("NAZEV")) : xe.InnerText = Me.Nazev
            If Me.Format <> "" Then xe = xd.DocumentElement.AppendChild(xd.CreateElement("FORMAT")) : xe.InnerText = Me.Format
            xe = xd.DocumentElement.AppendChild(xd.CreateElement("ALIGN")) : xe.InnerText = Me.Align.ToString
            Return xd.InnerXml
        End Get
        Set(value As String)
            ' An empty string clears only SQL, and the name, format and alignment keep their
            ' values.
            If value = "" Then
                Me.SQL = ""
            Else
                Dim xn As System.Xml.XmlNode, xd As New System.Xml.XmlDocument
                ' With no resolver, external entities or DTDs in the input are not fetched, and
                ' malformed XML throws in LoadXml before any property changes.
                xd.XmlResolver = Nothing
                xd.LoadXml(value)
                xn = xd.DocumentElement.SelectSingleNode("SQL") : If xn Is Nothing = False Then Me.SQL = xn.InnerText
                ' The getter leaves out an empty name, so an object saved without a name reads
                ' back with the name (empty), whereas a missing FORMAT element clears the format.
                xn = xd.DocumentElement.SelectSingleNode("NAZEV") : If xn Is Nothing = False Then Me.Nazev = xn.InnerText Else Me.Nazev = "(empty)"
                xn = xd.DocumentElement.SelectSingleNode("FORMAT") : If xn Is Nothing = False Then Me.Format = xn.InnerText Else Me.Format = ""
                ' Enum.Parse ignores case here, so right or CENTER are accepted, and text that
                ' names no HorizontalAlignment member throws ArgumentException; a missing ALIGN
                ' element falls back to Left.
                xn = xd.DocumentElement.SelectSingleNode("ALIGN") : If xn Is Nothing = False Then Me.Align = [Enum].Parse(GetType(HorizontalAlignment), xn.InnerXml, True) Else Me.Align = HorizontalAlignment.Left
            End If
        End Set
    End Property

End Class
