Imports System.IO

Public Class NukeHelper

    ''' <summary>
    ''' The path of the module's shared resource file, App_LocalResources/SharedResources.resx
    ''' in the application's folder. The one shared file serves every module definition here,
    ''' so moduleDefId does not change it.
    ''' </summary>
    Public Shared Function GetModuleSharedResourceFile(ByVal moduleDefId As Integer) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App_LocalResources", "SharedResources.resx")
    End Function

End Class
