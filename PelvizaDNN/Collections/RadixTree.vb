Namespace Global.Pelviza.Collections

    ''' <summary>
    ''' A prefix tree of values stored under keys, each key a sequence of TChar (String keys of
    ''' Char in practice). Search finds the value under the longest stored prefix of a key.
    ''' </summary>
    <Serializable()> _
    Public Class RadixTree(Of TChar, TKey As IEnumerable(Of TChar), TValue)

        <Serializable()> _
        Private Class Node
            Public Children As Dictionary(Of TChar, Node)
            Public HasValue As Boolean
            Public Value As TValue
        End Class

        Private ReadOnly _Root As New Node
        Private ReadOnly _ChildCapacity As Integer

        ''' <summary>
        ''' childCapacity is the initial capacity of each node's child table.
        ''' </summary>
        Public Sub New(ByVal childCapacity As Integer)
            _ChildCapacity = Math.Max(0, childCapacity)
        End Sub

        ''' <summary>
        ''' The value stored under the longest prefix of key (the key itself included, and the
        ''' empty key), or Nothing. refined tells whether that prefix is shorter than the key.
        ''' </summary>
        Public Function Search(ByVal key As TKey, ByRef refined As Boolean) As TValue
            SyncLock _Root
                Dim node As Node = _Root
                Dim result As TValue = Nothing
                Dim depth As Integer = 0
                Dim foundDepth As Integer = -1
                Dim complete As Boolean = True
                If node.HasValue Then
                    result = node.Value
                    foundDepth = 0
                End If
                For Each c As TChar In key
                    Dim child As Node = Nothing
                    If node.Children Is Nothing OrElse Not node.Children.TryGetValue(c, child) Then
                        complete = False
                        Exit For
                    End If
                    node = child
                    depth += 1
                    If node.HasValue Then
                        result = node.Value
                        foundDepth = depth
                    End If
                Next
                refined = foundDepth >= 0 AndAlso (Not complete OrElse foundDepth < depth)
                Return result
            End SyncLock
        End Function

        ''' <summary>
        ''' The value stored under exactly key, or Nothing.
        ''' </summary>
        Public Function Find(ByVal key As TKey) As TValue
            SyncLock _Root
                Dim node As Node = FindNode(key, False)
                If node Is Nothing OrElse Not node.HasValue Then Return Nothing
                Return node.Value
            End SyncLock
        End Function

        Public Sub [Set](ByVal key As TKey, ByVal value As TValue)
            SyncLock _Root
                Dim node As Node = FindNode(key, True)
                node.Value = value
                node.HasValue = True
            End SyncLock
        End Sub

        Private Function FindNode(ByVal key As TKey, ByVal create As Boolean) As Node
            Dim node As Node = _Root
            For Each c As TChar In key
                Dim child As Node = Nothing
                If node.Children Is Nothing OrElse Not node.Children.TryGetValue(c, child) Then
                    If Not create Then Return Nothing
                    If node.Children Is Nothing Then node.Children = New Dictionary(Of TChar, Node)(_ChildCapacity)
                    child = New Node
                    node.Children(c) = child
                End If
                node = child
            Next
            Return node
        End Function

    End Class

End Namespace
