Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary

Namespace Global.Pelviza.Services

    Public Class ReflectionHelper

        ''' <summary>
        ''' Creates an object of the named type through its parameterless constructor. An unknown
        ''' type name throws TypeLoadException; a type that is not a T throws InvalidCastException.
        ''' </summary>
        Public Shared Function CreateObject(Of T)(ByVal typeName As String) As T
            Dim objType As Type = FindType(typeName)
            If objType Is Nothing Then
                Throw New TypeLoadException("Type not found: " & typeName)
            End If
            Return DirectCast(Activator.CreateInstance(objType), T)
        End Function

        ''' <summary>
        ''' A deep copy through binary serialization, so T must be serializable. Nothing gives
        ''' Nothing.
        ''' </summary>
        Public Shared Function CloneObject(Of T)(ByVal source As T) As T
            If source Is Nothing Then Return Nothing
            Dim formatter As New BinaryFormatter()
            Using stream As New MemoryStream()
                formatter.Serialize(stream, source)
                stream.Position = 0
                Return DirectCast(formatter.Deserialize(stream), T)
            End Using
        End Function

        ''' <summary>
        ''' Type.GetType first, then the loaded assemblies, then the assemblies in the
        ''' application's folder (bin included), by the name before the first comma. Nothing when
        ''' not found.
        ''' </summary>
        Friend Shared Function FindType(ByVal typeName As String) As Type
            If String.IsNullOrEmpty(typeName) Then Return Nothing
            Dim result As Type = Type.GetType(typeName, False)
            If result IsNot Nothing Then Return result
            Dim parts As String() = typeName.Split(","c)
            Dim fullName As String = parts(0).Trim()
            For Each objAssembly As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                result = objAssembly.GetType(fullName, False)
                If result IsNot Nothing Then Return result
            Next
            Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory
            Dim candidates As New List(Of String)
            If parts.Length > 1 Then
                Dim assemblyName As String = parts(1).Trim()
                candidates.Add(Path.Combine(baseDir, assemblyName & ".dll"))
                candidates.Add(Path.Combine(baseDir, "bin", assemblyName & ".dll"))
            End If
            For Each folder As String In New String() {baseDir, Path.Combine(baseDir, "bin")}
                If Directory.Exists(folder) Then candidates.AddRange(Directory.GetFiles(folder, "*.dll"))
            Next
            For Each filePath As String In candidates
                If Not File.Exists(filePath) Then Continue For
                Try
                    result = Assembly.LoadFrom(filePath).GetType(fullName, False)
                    If result IsNot Nothing Then Return result
                Catch ex As Exception
                    ' Not a loadable assembly: try the next file.
                End Try
            Next
            Return Nothing
        End Function

    End Class

End Namespace
