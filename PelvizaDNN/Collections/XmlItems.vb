Imports System.Xml
Imports System.Xml.Serialization

Namespace Global.Pelviza.Collections

    ''' <summary>
    ''' Writes and reads one value inside a wrapper element for the serializable collections. A
    ''' value whose type is not the declared one gets a type attribute with the assembly-qualified
    ''' name of its type, so derived types from any assembly come back as they were.
    ''' </summary>
    Friend Module XmlItems

        Private ReadOnly _NoNamespaces As XmlSerializerNamespaces = CreateNoNamespaces()

        Private Function CreateNoNamespaces() As XmlSerializerNamespaces
            Dim result As New XmlSerializerNamespaces()
            result.Add("", "")
            Return result
        End Function

        ''' <summary>
        ''' Nothing is written as an empty wrapper element.
        ''' </summary>
        Friend Sub WriteItem(ByVal writer As XmlWriter, ByVal elementName As String, ByVal value As Object, ByVal declaredType As Type)
            writer.WriteStartElement(elementName)
            If value IsNot Nothing Then
                Dim valueType As Type = value.GetType()
                If valueType IsNot declaredType Then
                    writer.WriteAttributeString("type", valueType.AssemblyQualifiedName)
                End If
                Dim serializer As New XmlSerializer(valueType)
                serializer.Serialize(writer, value, _NoNamespaces)
            End If
            writer.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Reads the wrapper element the reader is on and leaves the reader after it.
        ''' </summary>
        Friend Function ReadItem(ByVal reader As XmlReader, ByVal declaredType As Type) As Object
            reader.MoveToContent()
            Dim valueType As Type = declaredType
            Dim typeName As String = reader.GetAttribute("type")
            If Not String.IsNullOrEmpty(typeName) Then
                valueType = Pelviza.Services.ReflectionHelper.FindType(typeName)
                If valueType Is Nothing Then
                    Throw New InvalidOperationException("Type not found: " & typeName)
                End If
            End If
            If reader.IsEmptyElement Then
                reader.Read()
                Return Nothing
            End If
            reader.ReadStartElement()
            reader.MoveToContent()
            Dim value As Object = Nothing
            If reader.NodeType = XmlNodeType.Element Then
                value = New XmlSerializer(valueType).Deserialize(reader)
                reader.MoveToContent()
            End If
            reader.ReadEndElement()
            Return value
        End Function

        ''' <summary>
        ''' Reads the children of the collection element the reader is on, one per call of
        ''' readChild, and leaves the reader after the collection element.
        ''' </summary>
        Friend Sub ReadChildren(ByVal reader As XmlReader, ByVal readChild As Action)
            reader.MoveToContent()
            If reader.IsEmptyElement Then
                reader.Read()
                Return
            End If
            reader.ReadStartElement()
            reader.MoveToContent()
            While reader.NodeType = XmlNodeType.Element
                readChild()
                reader.MoveToContent()
            End While
            reader.ReadEndElement()
        End Sub

    End Module

End Namespace
