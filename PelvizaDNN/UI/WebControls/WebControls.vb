Imports DotNetNuke.UI.Skins.Controls

Namespace UI.WebControls

    Public Enum IconName
        Eraser
    End Enum

    Public Enum IconOptions
        Normal
    End Enum

    ''' <summary>
    ''' The settings editor, as far as the settings' action methods use it: they flag a change
    ''' and show a message.
    ''' </summary>
    Public Class PelvizaPropertyEditorControl

        Public Property ItemChanged As Boolean

        ''' <summary>
        ''' The text of the last message shown, localized, and its type.
        ''' </summary>
        Public Property LastMessage As String
        Public Property LastMessageType As ModuleMessage.ModuleMessageType

        ''' <summary>
        ''' Shows the text of resource key, from resourceFile or, when that is "", from the
        ''' shared resource file; the key itself when no text is found.
        ''' </summary>
        Public Sub DisplayLocalizedMessage(ByVal key As String, ByVal messageType As ModuleMessage.ModuleMessageType, ByVal resourceFile As String)
            If String.IsNullOrEmpty(resourceFile) Then
                resourceFile = NukeHelper.GetModuleSharedResourceFile(-1)
            End If
            Dim text As String = DotNetNuke.Services.Localization.Localization.GetString(key, resourceFile)
            LastMessage = If(text, key)
            LastMessageType = messageType
        End Sub

    End Class

    ''' <summary>
    ''' A selector listing entities of T, as the Selector attribute names it.
    ''' </summary>
    Public Class SelectorControl(Of T)

        Public Overridable Function GetEntitiesG() As IList(Of T)
            Return New List(Of T)
        End Function

    End Class

End Namespace
