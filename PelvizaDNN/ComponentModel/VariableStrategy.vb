Imports System.Text.RegularExpressions

Namespace Global.Pelviza.ComponentModel

    ''' <summary>
    ''' A strategy that applies to the keys a pattern matches. Prefix is the literal start every
    ''' such key is looked up under, so patterns are taken as matching from the key's start.
    ''' </summary>
    <Serializable()> _
    Public Class VariableStrategy(Of T)

        Private Const glbMetaCharacters As String = "\.$^{[()|*+?"
        ''' <summary>
        ''' These make the character before them optional, so it is not part of the prefix.
        ''' </summary>
        Private Const glbOptionalQuantifiers As String = "*?{"

        Private _Prefix As String
        Private _Regex As Regex
        Private _Strategy As T

        ''' <summary>
        ''' A pattern that is not a valid regular expression throws ArgumentException.
        ''' </summary>
        Public Sub New(ByVal mapping As RegexMapping, ByVal strategy As T)
            _Regex = New Regex(mapping.Pattern, RegexOptions.CultureInvariant)
            _Prefix = GetLiteralPrefix(mapping.Pattern)
            _Strategy = strategy
        End Sub

        ''' <summary>
        ''' The characters before the first metacharacter, after a leading ^. For example,
        ''' "^Tab_\d+" gives "Tab_" and "ab*" gives "a". A pattern with an alternation gives "".
        ''' </summary>
        Public ReadOnly Property Prefix() As String
            Get
                Return _Prefix
            End Get
        End Property

        Public ReadOnly Property Regex() As Regex
            Get
                Return _Regex
            End Get
        End Property

        Public ReadOnly Property Strategy() As T
            Get
                Return _Strategy
            End Get
        End Property

        Private Shared Function GetLiteralPrefix(ByVal pattern As String) As String
            If pattern.Contains("|") Then Return ""
            Dim start As Integer = If(pattern.StartsWith("^"), 1, 0)
            Dim stopAt As Integer = pattern.IndexOfAny(glbMetaCharacters.ToCharArray(), start)
            If stopAt < 0 Then Return pattern.Substring(start)
            Dim length As Integer = stopAt - start
            If length > 0 AndAlso glbOptionalQuantifiers.IndexOf(pattern(stopAt)) >= 0 Then
                length -= 1
            End If
            Return pattern.Substring(start, length)
        End Function

    End Class

End Namespace
