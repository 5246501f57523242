Namespace Diagnostics

    ''' <summary>
    ''' Where in an operation a logged step was taken.
    ''' </summary>
    Public Enum WorkingPhase
        Initialize
        BeforeInitialize
        InProgress
        Started
        AfterCall
        InsideMethodTimed
    End Enum

End Namespace
