#If NET40 Then
Imports Microsoft.ApplicationServer.Caching

Namespace Client.Velocity

    ''' <summary>
    ''' An AppFabric error as the provider logs it: the error label, the key and region of the job, and the
    ''' DataCacheException as inner exception.
    ''' </summary>
    Public Class AppFabricCachingException
        Inherits Exception

        Public Sub New(ByVal errLabel As String, ByVal innerException As DataCacheException, ByVal key As String, ByVal region As String)
            MyBase.New(String.Format("{0} (key ""{1}"", region ""{2}"")", errLabel, key, region), innerException)
        End Sub

    End Class

End Namespace
#End If
