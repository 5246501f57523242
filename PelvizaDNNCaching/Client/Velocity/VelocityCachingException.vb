Imports Microsoft.Data.Caching

Namespace Client.Velocity

    ''' <summary>
    ''' A Velocity error as the provider logs it: the error status, the key and region of the job, and the
    ''' DataCacheException as inner exception.
    ''' </summary>
    Public Class VelocityCachingException
        Inherits Exception

        Public Sub New(ByVal errStatus As String, ByVal innerException As DataCacheException, ByVal key As String, ByVal region As String)
            MyBase.New(String.Format("{0} (key ""{1}"", region ""{2}"")", errStatus, key, region), innerException)
        End Sub

    End Class

End Namespace
