Namespace Services.Filtering

    ''' <summary>
    ''' A filter applied to text, here to cache keys: it trims white space as TrimType says.
    ''' </summary>
    <Serializable()> _
    Public Class ExpressionFilterInfo

        Private _TrimType As TrimType = TrimType.None

        Public Sub New()
        End Sub

        Public Property TrimType() As TrimType
            Get
                Return _TrimType
            End Get
            Set(ByVal value As TrimType)
                _TrimType = value
            End Set
        End Property

        ''' <summary>
        ''' Nothing gives Nothing.
        ''' </summary>
        Public Function Process(ByVal source As String) As String
            If source Is Nothing Then Return Nothing
            Select Case _TrimType
                Case TrimType.Trim
                    Return source.Trim()
                Case TrimType.TrimStart
                    Return source.TrimStart()
                Case TrimType.TrimEnd
                    Return source.TrimEnd()
                Case Else
                    Return source
            End Select
        End Function

    End Class

End Namespace
