Namespace Global.Pelviza

    Public Class Common

        ''' <summary>
        ''' Splits on the separator, trims each entry and drops the empty ones. For example,
        ''' " a, ,b " gives {"a", "b"}; Nothing or "" gives an empty list.
        ''' </summary>
        Public Shared Function ParseStringList(ByVal source As String, ByVal separator As Char) As List(Of String)
            Dim result As New List(Of String)
            If String.IsNullOrEmpty(source) Then Return result
            For Each part As String In source.Split(separator)
                Dim entry As String = part.Trim()
                If entry.Length > 0 Then result.Add(entry)
            Next
            Return result
        End Function

    End Class

End Namespace
