Imports DotNetNuke.UI.WebControls

' Edit controls of the settings editor, named by the settings' Editor attributes. Nothing
' renders them here.
Namespace UI.WebControls.EditControls

    Public Class PropertyEditorEditControl
        Inherits EditControl
    End Class

    Public Class CustomTextEditControl
        Inherits EditControl
    End Class

    Public Class ListEditControl
        Inherits EditControl
    End Class

    Public Class SelectorEditControl
        Inherits EditControl
    End Class

End Namespace
