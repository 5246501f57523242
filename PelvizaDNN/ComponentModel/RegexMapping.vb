Namespace Global.Pelviza.ComponentModel

    ''' <summary>
    ''' A regular expression pattern that keys are mapped by.
    ''' </summary>
    <Serializable()> _
    Public Class RegexMapping

        ''' <summary>
        ''' Starts as an empty string, not Nothing, so a mapping made through the parameterless
        ''' constructor still has a usable pattern.
        ''' </summary>
        Private _Pattern As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal pattern As String)
            _Pattern = pattern
        End Sub

        Public Property Pattern() As String
            Get
                Return _Pattern
            End Get
            Set(ByVal value As String)
                _Pattern = value
            End Set
        End Property

        ''' <summary>
        ''' The pattern is the mapping's whole text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return _Pattern
        End Function

    End Class

End Namespace
