Namespace Security.Trial

    ''' <summary>
    ''' What a trial edition forbids on a collection property.
    ''' </summary>
    <Flags()> _
    Public Enum TrialPropertyMode
        None = 0
        NoAdd = 1
        NoDelete = 2
    End Enum

    ''' <summary>
    ''' Marks a setting limited in a trial edition. Only keeps its argument.
    ''' </summary>
    Public Class TrialLimitedAttribute
        Inherits Attribute

        Public Sub New()
            Me.New(TrialPropertyMode.None)
        End Sub

        Public Sub New(ByVal mode As TrialPropertyMode)
            Me.Mode = mode
        End Sub

        Public ReadOnly Property Mode As TrialPropertyMode

    End Class

End Namespace
