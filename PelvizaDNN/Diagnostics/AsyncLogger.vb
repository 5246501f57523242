Imports System.IO
Imports System.Threading

Namespace Diagnostics

    ''' <summary>
    ''' Logs exceptions without holding up the caller: AddException queues them, and one
    ''' background thread appends them to Pelviza.log in the application's folder and writes them
    ''' to Trace.
    ''' </summary>
    Public Class AsyncLogger

        Private Shared ReadOnly _Instance As New AsyncLogger()

        Private ReadOnly _Queue As New Queue(Of String)
        Private _Worker As Thread

        Public Shared ReadOnly Property Instance() As AsyncLogger
            Get
                Return _Instance
            End Get
        End Property

        ''' <summary>
        ''' The log file that entries are appended to.
        ''' </summary>
        Private ReadOnly Property LogFile() As String
            Get
                Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Pelviza.log")
            End Get
        End Property

        Public Sub AddException(ByVal ex As Exception)
            If ex Is Nothing Then Return
            Dim entry As String = String.Format("{0:u} {1}", Date.UtcNow, ex)
            SyncLock _Queue
                _Queue.Enqueue(entry)
                If _Worker Is Nothing Then
                    _Worker = New Thread(AddressOf WriteEntries)
                    _Worker.IsBackground = True
                    _Worker.Name = "Pelviza AsyncLogger"
                    _Worker.Start()
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Runs until the queue is empty, then lets the next AddException start a new worker.
        ''' </summary>
        Private Sub WriteEntries()
            Do
                Dim entries As String()
                SyncLock _Queue
                    If _Queue.Count = 0 Then
                        _Worker = Nothing
                        Return
                    End If
                    entries = _Queue.ToArray()
                    _Queue.Clear()
                End SyncLock
                For Each entry As String In entries
                    Global.System.Diagnostics.Trace.WriteLine(entry, "Pelviza")
                Next
                Try
                    File.AppendAllText(LogFile, String.Join(Environment.NewLine, entries) & Environment.NewLine)
                Catch ioEx As Exception
                    Global.System.Diagnostics.Trace.WriteLine("Cannot write " & LogFile & ": " & ioEx.Message, "Pelviza")
                End Try
            Loop
        End Sub

    End Class

End Namespace
