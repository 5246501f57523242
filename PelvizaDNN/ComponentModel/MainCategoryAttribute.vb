Namespace Global.Pelviza.ComponentModel

    ''' <summary>
    ''' Marks a property shown in the main category of the settings editor.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)> _
    Public Class MainCategoryAttribute
        Inherits Attribute

        Public Sub New()
        End Sub

    End Class

End Namespace
