Imports System.Runtime.Serialization
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization

Namespace Global.Pelviza.Collections

    ''' <summary>
    ''' A Dictionary that XmlSerializer can write and read: one item element per pair, holding a
    ''' key and a value element. Reading adds to the pairs already there.
    ''' </summary>
    <Serializable()> _
    Public Class SerializableDictionary(Of TKey, TValue)
        Inherits Dictionary(Of TKey, TValue)
        Implements IXmlSerializable

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Lets binary serialization rebuild the dictionary through Dictionary's own
        ''' deserialization constructor.
        ''' </summary>
        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
            ' No schema is offered; the XML layout is set by ReadXml and WriteXml alone.
            Return Nothing
        End Function

        Public Sub ReadXml(ByVal reader As XmlReader) Implements IXmlSerializable.ReadXml
            XmlItems.ReadChildren(reader, _
                Sub()
                    ' Each child of the collection element must be an item element holding a key
                    ' element and then a value element, in that order.
                    reader.ReadStartElement("item")
                    Dim key As TKey = DirectCast(XmlItems.ReadItem(reader, GetType(TKey)), TKey)
                    Dim value As TValue = DirectCast(XmlItems.ReadItem(reader, GetType(TValue)), TValue)
                    ' Indexer assignment instead of Add, so a key repeated in the XML, or already
                    ' in the dictionary, takes the later value instead of throwing.
                    Me(key) = value
                    ' Skips white space after the value element so that ReadEndElement lands on
                    ' the item's end tag.
                    reader.MoveToContent()
                    reader.ReadEndElement()
                End Sub)
        End Sub

        Public Sub WriteXml(ByVal writer As XmlWriter) Implements IXmlSerializable.WriteXml
            For Each pair As KeyValuePair(Of TKey, TValue) In Me
                writer.WriteStartElement("item")
                ' The key and the value each get their own wrapper element, so either may be of a
                ' derived type and read back as that type.
                XmlItems.WriteItem(writer, "key", pair.Key, GetType(TKey))
                XmlItems.WriteItem(writer, "value", pair.Value, GetType(TValue))
                writer.WriteEndElement()
            Next
        End Sub

    End Class

End Namespace
