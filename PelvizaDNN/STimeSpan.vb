Imports System.Globalization
Imports System.Xml.Serialization

''' <summary>
''' A TimeSpan that XmlSerializer writes as its text in the invariant format, such as
''' 00:00:10. It converts implicitly to TimeSpan.
''' </summary>
<Serializable()> _
Public Class STimeSpan

    ''' <summary>
    ''' Defaults to TimeSpan.Zero, so a new instance writes 00:00:00.
    ''' </summary>
    Private _Value As TimeSpan

    Public Sub New()
    End Sub

    Public Sub New(ByVal value As TimeSpan)
        _Value = value
    End Sub

    <XmlIgnore()> _
    Public Property Value() As TimeSpan
        Get
            Return _Value
        End Get
        Set(ByVal value As TimeSpan)
            _Value = value
        End Set
    End Property

    <XmlText()> _
    <Global.System.ComponentModel.Browsable(False)> _
    Public Property Text() As String
        Get
            ' The constant format "c" does not depend on culture: 1 day and 2 hours gives
            ' 1.02:00:00, which the setter's invariant Parse reads back to the same value.
            Return _Value.ToString("c", CultureInfo.InvariantCulture)
        End Get
        Set(ByVal value As String)
            ' An empty element reads back as zero instead of failing; text TimeSpan cannot parse
            ' throws.
            If String.IsNullOrEmpty(value) Then
                _Value = TimeSpan.Zero
            Else
                _Value = TimeSpan.Parse(value.Trim(), CultureInfo.InvariantCulture)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gives the same text that is written to XML.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Text
    End Function

    ''' <summary>
    ''' Nothing gives TimeSpan.Zero.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal value As STimeSpan) As TimeSpan
        If value Is Nothing Then Return TimeSpan.Zero
        Return value._Value
    End Operator

End Class
