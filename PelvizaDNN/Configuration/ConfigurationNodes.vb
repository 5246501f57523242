' Maps a configuration XML document onto objects through XmlSerializer. A root <configuration>
' element holds repeated <nodes> groups, each tagged with a configfile attribute and holding
' repeated <node> entries. Each node exposes its path, action, key and collision attributes as raw
' strings and keeps its child elements untouched as XmlElement objects. The classes only hold
' data, and calling code decides what each attribute means. Arrays or strings may be Nothing when
' the matching elements or attributes are missing.
Imports System.Xml.Serialization
Imports System.Xml

Namespace Configuration

''' <summary>
''' Anonymous XML type with an empty namespace, so the root element must be &lt;configuration&gt;
''' with no xmlns, and IsNullable False rules out an xsi:nil root.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
Global.System.SerializableAttribute(), _
Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
Global.System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True), _
Global.System.Xml.Serialization.XmlRootAttribute([Namespace]:="", IsNullable:=False)> _
Public Class configuration

    Private nodesField() As configurationNodes

    ''' <summary>
    ''' With no XmlArray wrapper, each &lt;nodes&gt; element sits directly under the root and
    ''' becomes one array entry, in document order.
    ''' </summary>
    <Global.System.Xml.Serialization.XmlElementAttribute("nodes")> _
    Public Property nodes() As configurationNodes()
        Get
            Return Me.nodesField
        End Get
        Set(value As configurationNodes())
            Me.nodesField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
Global.System.SerializableAttribute(), _
Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
Global.System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
Public Class configurationNodes

    Private nodeField() As configurationNodesNode

    Private configfileField As String

    <Global.System.Xml.Serialization.XmlElementAttribute("node")> _
    Public Property node() As configurationNodesNode()
        Get
            Return Me.nodeField
        End Get
        Set(value As configurationNodesNode())
            Me.nodeField = value
        End Set
    End Property

    ''' <summary>
    ''' Serialized as an attribute of &lt;nodes&gt;, not as a child element; the text is neither
    ''' checked nor resolved here.
    ''' </summary>
    <Global.System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property configfile() As String
        Get
            Return Me.configfileField
        End Get
        Set(value As String)
            Me.configfileField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
Global.System.SerializableAttribute(), _
Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
Global.System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
Public Class configurationNodesNode

    ''' <summary>
    ''' XmlAnyElement fills this with the child elements of &lt;node&gt; that no other property
    ''' maps, which here is every child.
    ''' </summary>
    Private anyField() As Global.System.Xml.XmlElement

    Private pathField As String

    Private actionField As String

    Private keyField As String

    Private collisionField As String

    <Global.System.Xml.Serialization.XmlAnyElementAttribute()> _
    Public Property Any() As Global.System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set(value As Global.System.Xml.XmlElement())
            Me.anyField = value
        End Set
    End Property

    ''' <summary>
    ''' Like action, key and collision, this is read as plain attribute text with no validation, so
    ''' any value the XML holds reaches callers.
    ''' </summary>
    <Global.System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property path() As String
        Get
            Return Me.pathField
        End Get
        Set(value As String)
            Me.pathField = value
        End Set
    End Property

    <Global.System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property action() As String
        Get
            Return Me.actionField
        End Get
        Set(value As String)
            Me.actionField = value
        End Set
    End Property

    <Global.System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property key() As String
        Get
            Return Me.keyField
        End Get
        Set(value As String)
            Me.keyField = value
        End Set
    End Property

    <Global.System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property collision() As String
        Get
            Return Me.collisionField
        End Get
        Set(value As String)
            Me.collisionField = value
        End Set
    End Property
End Class

End Namespace
