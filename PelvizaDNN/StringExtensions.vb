Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text

''' <summary>
''' Extension methods on strings and streams. They sit in namespace Pelviza.DNN, so code in any
''' namespace under it sees them without an import.
''' </summary>
Public Module StringExtensions

    ''' <summary>
    ''' True for Nothing and for "", as String.IsNullOrEmpty.
    ''' </summary>
    <Extension()> _
    Public Function IsNullOrEmpty(ByVal source As String) As Boolean
        Return String.IsNullOrEmpty(source)
    End Function

    ''' <summary>
    ''' A new stream over the string's UTF-8 bytes, positioned at its start.
    ''' </summary>
    <Extension()> _
    Public Function ToStream(ByVal source As String) As Stream
        Return New MemoryStream(Encoding.UTF8.GetBytes(source))
    End Function

    ''' <summary>
    ''' The whole content of the stream read as UTF-8, whatever its position.
    ''' </summary>
    <Extension()> _
    Public Function FromUtf8(ByVal source As MemoryStream) As String
        Return Encoding.UTF8.GetString(source.ToArray())
    End Function

End Module
