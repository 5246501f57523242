Imports Pelviza.DNN.Caching.Analysis
Imports Pelviza.DNN.Diagnostics

''' <summary>
''' The module's controller: its definition id, and the trace of caching operations that the
''' stats collector asks for.
''' </summary>
Public Class DistributedCachingBusinessController

    Private Shared _ModuleDefId As Integer = -1

    Public Shared Property ModuleDefId As Integer
        Get
            Return _ModuleDefId
        End Get
        Set(value As Integer)
            _ModuleDefId = value
        End Set
    End Property

    ''' <summary>
    ''' Writes one line to the trace listeners: the timing, phase, step, key and properties.
    ''' </summary>
    Public Shared Sub LogCachingOperation(ByVal timing As CacheTimings, ByVal stepName As String, ByVal phase As WorkingPhase, ByVal endStep As Boolean, _
                                          ByVal key As String, ByVal logTime As Boolean, ByVal ParamArray properties As KeyValuePair(Of String, String)())
        Dim props As String = String.Join(", ", properties.Select(Function(objProp) objProp.Key & "=" & objProp.Value))
        Dim line As String = String.Format("{0} {1} {2} {3}{4} {5} {6}", timing, phase, stepName, If(endStep, "(end) ", ""), key, props, _
                                           If(logTime, Date.Now.ToString("o"), ""))
        System.Diagnostics.Trace.WriteLine(line, "DistributedCaching")
    End Sub

End Class
