Imports System.Collections
Imports System.Web

Namespace Services

    Public Class CacheHelper

        ''' <summary>
        ''' Removes every item of the application's cache (System.Web.HttpRuntime.Cache).
        ''' </summary>
        Public Shared Sub ClearCache()
            ' All keys are gathered before any removal, so the cache is not changed while it is
            ' being enumerated.
            Dim keys As New List(Of String)
            For Each entry As DictionaryEntry In HttpRuntime.Cache
                keys.Add(CStr(entry.Key))
            Next
            For Each key As String In keys
                ' An item already gone by this point, such as one that expired between the two
                ' passes, is not found by Remove.
                HttpRuntime.Cache.Remove(key)
            Next
        End Sub

    End Class

End Namespace
