Namespace ComponentModel

    ''' <summary>
    ''' An item that can be switched off.
    ''' </summary>
    Public Interface IEnabled
        Property Enabled As Boolean
    End Interface

    ''' <summary>
    ''' A settings object whose collections take new items of types it chooses.
    ''' </summary>
    Public Interface ITypedContainer
        ''' <summary>
        ''' A new item for the collection property named, or Nothing.
        ''' </summary>
        Function GetNewItem(ByVal collectionPropertyName As String) As Object
    End Interface

    ''' <summary>
    ''' Where settings are kept. Here the application's folder is the only place.
    ''' </summary>
    Public Enum LocationSettings
        Application
    End Enum

End Namespace
