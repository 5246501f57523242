Namespace Global.Pelviza.Collections

    ''' <summary>
    ''' Enumerates the source through the converter, lazily, each time it is enumerated.
    ''' </summary>
    Public Class ConvertedEnumerable(Of TSource, TTarget)
        Implements IEnumerable(Of TTarget)

        ''' <summary>
        ''' Holds a reference to the source as given, so enumeration reads whatever the source holds
        ''' at that moment.
        ''' </summary>
        Private _Source As IEnumerable(Of TSource)
        Private _Converter As Func(Of TSource, TTarget)

        Public Sub New(ByVal source As IEnumerable(Of TSource), ByVal converter As Func(Of TSource, TTarget))
            _Source = source
            _Converter = converter
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of TTarget) Implements IEnumerable(Of TTarget).GetEnumerator
            ' Select calls the converter as each item is reached, so every enumeration reads the
            ' source afresh and runs the converter again for each item.
            Return _Source.Select(_Converter).GetEnumerator()
        End Function

        ''' <summary>
        ''' Non-generic callers get the same lazy, converted enumerator.
        ''' </summary>
        Private Function GetEnumeratorUntyped() As Global.System.Collections.IEnumerator Implements Global.System.Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

End Namespace
