' Dictionary that XmlSerializer can read and write through IXmlSerializable. WriteXml writes only
' the entries, inside the element the caller has already opened. ReadXml consumes that whole
' element, start and end tags included, and adds each pair it finds.
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Xml.Schema

' Jednoduchá implementace serializovatelného Dictionary
''' <summary>
''' Each entry is written as &lt;I&gt;&lt;K&gt;key&lt;/K&gt;&lt;V&gt;value&lt;/V&gt;&lt;/I&gt;, with
''' key and value serialized by XmlSerializer for their own types.
''' </summary>
<XmlRoot("dictionary")> _
Public Class SerializableDictionary(Of TKey, TValue)
    Inherits Dictionary(Of TKey, TValue)
    Implements IXmlSerializable

#Region "IXmlSerializable Members"
    Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
        Return Nothing
    End Function

    Public Sub ReadXml(reader As XmlReader) Implements IXmlSerializable.ReadXml
        Dim keySerializer As New XmlSerializer(GetType(TKey))
        Dim valueSerializer As New XmlSerializer(GetType(TValue))

        ' The empty flag must be read before Read moves past the start tag. A self-closing element
        ' has no end tag to consume, so the method returns right after that Read.
        Dim wasEmpty As Boolean = reader.IsEmptyElement

        reader.Read()

        If wasEmpty Then
            Return
        End If

        While reader.NodeType <> XmlNodeType.EndElement
            reader.ReadStartElement("I")

            reader.ReadStartElement("K")
            Dim key As TKey = CType(keySerializer.Deserialize(reader), TKey)
            reader.ReadEndElement()

            reader.ReadStartElement("V")
            Dim value As TValue = CType(valueSerializer.Deserialize(reader), TValue)
            reader.ReadEndElement()

            ' Add throws on a duplicate key, so input that repeats a K value stops the read
            ' partway through.
            Me.Add(key, value)
            reader.ReadEndElement()

            reader.MoveToContent()
        End While

        reader.ReadEndElement()
    End Sub

    Public Sub WriteXml(writer As XmlWriter) Implements IXmlSerializable.WriteXml
        Dim keySerializer As New XmlSerializer(GetType(TKey))
        Dim valueSerializer As New XmlSerializer(GetType(TValue))

        For Each key As TKey In Me.Keys
            writer.WriteStartElement("I")

            writer.WriteStartElement("K")
            keySerializer.Serialize(writer, key)
            writer.WriteEndElement()

            writer.WriteStartElement("V")
            Dim value As TValue = Me(key)
            valueSerializer.Serialize(writer, value)
            writer.WriteEndElement()

            writer.WriteEndElement()
        Next
    End Sub
#End Region
End Class
