Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization

Namespace Global.Pelviza.Collections

    ''' <summary>
    ''' A List that XmlSerializer can write and read with items of derived types from any
    ''' assembly: an item of another type than T carries its type's assembly-qualified name.
    ''' Reading adds to the items already there.
    ''' </summary>
    <Serializable()> _
    Public Class SerializableList(Of T)
        Inherits List(Of T)
        Implements IXmlSerializable

        Public Sub New()
        End Sub

        Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
            Return Nothing
        End Function

        Public Sub ReadXml(ByVal reader As XmlReader) Implements IXmlSerializable.ReadXml
            XmlItems.ReadChildren(reader, Sub() Me.Add(DirectCast(XmlItems.ReadItem(reader, GetType(T)), T)))
        End Sub

        Public Sub WriteXml(ByVal writer As XmlWriter) Implements IXmlSerializable.WriteXml
            For Each item As T In Me
                XmlItems.WriteItem(writer, "item", item, GetType(T))
            Next
        End Sub

    End Class

End Namespace
