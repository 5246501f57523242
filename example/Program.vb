Imports System.Collections
Imports System.Configuration
Imports System.Web.Caching
Imports DotNetNuke.Services.Cache
Imports Pelviza.Services

''' <summary>
''' The host's part, since DNN can't run here: creates the caching provider named in the
''' configuration, as DNN does, and makes one cache call per run.
''' </summary>
Module Program

    ''' <summary>
    ''' Returns the process exit code: 0 after any recognised command, 1 after the usage text. With
    ''' no arguments the Select sees the empty string and falls to Case Else.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        ' The provider type comes only from the CachingProvider app setting. Each run builds a
        ' fresh provider, so a value survives from one run to the next only where that provider
        ' keeps it outside the process.
        Dim provider As CachingProvider = ReflectionHelper.CreateObject(Of CachingProvider)(ConfigurationManager.AppSettings("CachingProvider"))
        Select Case If(args.Length > 0, args(0), "")
            Case "put"
                ' Without a fourth argument the item has no absolute expiry. "put k v 30" sets it
                ' to now plus 30 seconds.
                Dim expiration As Date = Cache.NoAbsoluteExpiration
                If args.Length > 3 Then
                    expiration = Date.Now.AddSeconds(Integer.Parse(args(3)))
                End If
                ' The final False is the persist flag that the tests set to True for items read
                ' back through GetPersistentCacheItem.
                provider.Insert(args(1), args(2), Nothing, expiration, Cache.NoSlidingExpiration, False)
            Case "get"
                ' A Nothing result prints "(nothing)", the text the example test expects after
                ' remove.
                Console.WriteLine(If(provider.GetItem(args(1)), "(nothing)"))
            Case "remove"
                provider.Remove(args(1))
            Case "list"
                Dim items As IDictionaryEnumerator = provider.GetEnumerator()
                While items.MoveNext()
                    Console.WriteLine("{0} = {1}", items.Key, items.Value)
                End While
            Case "purge"
                ' PurgeCache returns a message, such as "0 persistent cache item(s) purged".
                Console.WriteLine(provider.PurgeCache())
            Case Else
                Console.WriteLine("usage: Example.exe put KEY VALUE [seconds] | get KEY | remove KEY | list | purge")
                Return 1
        End Select
        Return 0
    End Function

End Module
