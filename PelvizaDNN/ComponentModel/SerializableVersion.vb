Imports System.Xml.Serialization

Namespace Global.Pelviza.ComponentModel

    ''' <summary>
    ''' A System.Version that XmlSerializer writes as its text, such as 2.8.0. It converts
    ''' implicitly to and from System.Version.
    ''' </summary>
    <Serializable()> _
    Public Class SerializableVersion

        ''' <summary>
        ''' Nothing means no version; Text then writes an empty string.
        ''' </summary>
        Private _Value As Version

        Public Sub New()
        End Sub

        Public Sub New(ByVal value As Version)
            _Value = value
        End Sub

        ''' <summary>
        ''' Kept out of XML so that the value is written only once, through Text.
        ''' </summary>
        <XmlIgnore()> _
        Public Property Value() As Version
            Get
                Return _Value
            End Get
            Set(ByVal value As Version)
                _Value = value
            End Set
        End Property

        ''' <summary>
        ''' The element's text is the only form the value takes in XML, and property grids do not
        ''' show it.
        ''' </summary>
        <XmlText()> _
        <Global.System.ComponentModel.Browsable(False)> _
        Public Property Text() As String
            Get
                If _Value Is Nothing Then Return ""
                Return _Value.ToString()
            End Get
            Set(ByVal value As String)
                ' An empty element reads back as Nothing, matching what the getter writes for
                ' Nothing. Otherwise surrounding white space is trimmed, and text Version cannot
                ' parse, such as "2.x", throws.
                If String.IsNullOrEmpty(value) Then
                    _Value = Nothing
                Else
                    _Value = New Version(value.Trim())
                End If
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return Text
        End Function

        ''' <summary>
        ''' Nothing converts to Nothing in both directions, so a missing version stays missing.
        ''' </summary>
        Public Shared Widening Operator CType(ByVal value As SerializableVersion) As Version
            If value Is Nothing Then Return Nothing
            Return value._Value
        End Operator

        Public Shared Widening Operator CType(ByVal value As Version) As SerializableVersion
            If value Is Nothing Then Return Nothing
            Return New SerializableVersion(value)
        End Operator

    End Class

End Namespace
