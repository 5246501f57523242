' AutoModuleConfig keeps a settings object in two files of the application's folder
' (AppDomain.CurrentDomain.BaseDirectory), both named after GetModuleName():
'   <moduleName>.config  the settings as XML (XmlSerializer of T), written by every Save;
'   <moduleName>.bin     a binary snapshot (BinaryFormatter), written by Save when asked to and
'                        deleted by a Save that is not.
' GetConfig() reads the snapshot when it is there and not older than the XML, else the XML,
' else gives New T with its defaults.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Serialization
Imports Pelviza.DNN.Diagnostics
Imports Pelviza.DNN.UI.WebControls

Namespace ComponentModel

    ''' <summary>
    ''' Base of a settings class T that saves itself to, and loads from, the application's
    ''' folder.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class AutoModuleConfig(Of T As {AutoModuleConfig(Of T), New})

        ''' <summary>
        ''' Loads the settings from the files named after New T's GetModuleName(), reading them
        ''' afresh on every call; callers keep the result. A snapshot that cannot be read is
        ''' skipped; an XML file that cannot be read throws InvalidOperationException.
        ''' </summary>
        Public Shared Function GetConfig() As T
            Dim defaults As New T()
            Dim xmlFile As String = GetFilePath(defaults.GetModuleName(), ".config")
            Dim binFile As String = GetFilePath(defaults.GetModuleName(), ".bin")
            If File.Exists(binFile) AndAlso (Not File.Exists(xmlFile) OrElse File.GetLastWriteTimeUtc(binFile) >= File.GetLastWriteTimeUtc(xmlFile)) Then
                Try
                    Using stream As FileStream = File.OpenRead(binFile)
                        Return DirectCast(New BinaryFormatter().Deserialize(stream), T)
                    End Using
                Catch ex As Exception
                    AsyncLogger.Instance.AddException(New InvalidOperationException("Settings snapshot " & binFile & " not read", ex))
                End Try
            End If
            If File.Exists(xmlFile) Then
                Try
                    Using stream As FileStream = File.OpenRead(xmlFile)
                        Return DirectCast(New XmlSerializer(GetType(T)).Deserialize(stream), T)
                    End Using
                Catch ex As Exception
                    Throw New InvalidOperationException("Settings file " & xmlFile & " not read: " & ex.Message, ex)
                End Try
            End If
            Return defaults
        End Function

        ''' <summary>
        ''' Nothing is cached here, so this only tells the editor the settings changed; settings
        ''' classes that keep their settings elsewhere override it to drop them.
        ''' </summary>
        Public Overridable Sub ClearSingleton(ByVal pe As PelvizaPropertyEditorControl)
            If pe IsNot Nothing Then
                pe.ItemChanged = True
            End If
        End Sub

        ''' <summary>
        ''' Writes the XML file, then, with useBinarySnapShot, the snapshot, so that it is not
        ''' older than the XML. A snapshot that cannot be written is logged and left out.
        ''' locSettings only names the application's folder here.
        ''' </summary>
        Public Overridable Sub Save(ByVal moduleName As String, ByVal locSettings As LocationSettings, ByVal useBinarySnapShot As Boolean)
            Dim binFile As String = GetFilePath(moduleName, ".bin")
            Using buffer As New MemoryStream()
                Dim serializer As New XmlSerializer(GetType(T))
                serializer.Serialize(buffer, Me)
                File.WriteAllBytes(GetFilePath(moduleName, ".config"), buffer.ToArray())
            End Using
            If File.Exists(binFile) Then File.Delete(binFile)
            If useBinarySnapShot Then
                Try
                    Using buffer As New MemoryStream()
                        Dim formatter As New BinaryFormatter()
                        formatter.Serialize(buffer, Me)
                        File.WriteAllBytes(binFile, buffer.ToArray())
                    End Using
                Catch ex As Exception
                    AsyncLogger.Instance.AddException(New InvalidOperationException("Settings snapshot " & binFile & " not written", ex))
                End Try
            End If
        End Sub

        ''' <summary>
        ''' The name of the settings files; T's full name unless overridden.
        ''' </summary>
        Public Overridable Function GetModuleName() As String
            Return GetType(T).FullName
        End Function

        Private Shared Function GetFilePath(ByVal moduleName As String, ByVal extension As String) As String
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, moduleName & extension)
        End Function

    End Class

End Namespace
