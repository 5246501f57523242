Imports Pelviza.DNN.UI.WebControls

' The attributes below tell the settings editor how to show a property or an action. They
' only keep their arguments; nothing here reads them.
Namespace UI.Attributes

    ''' <summary>
    ''' The editor category, and an optional sub-category, of a property or action.
    ''' </summary>
    Public Class ExtendedCategoryAttribute
        Inherits Attribute

        Public Sub New(ByVal category As String)
            Me.New(category, "")
        End Sub

        Public Sub New(ByVal category As String, ByVal subCategory As String)
            Me.Category = category
            Me.SubCategory = subCategory
        End Sub

        Public ReadOnly Property Category As String
        Public ReadOnly Property SubCategory As String

    End Class

    ''' <summary>
    ''' The width of the edit control, in pixels.
    ''' </summary>
    Public Class WidthAttribute
        Inherits Attribute

        Public Sub New(ByVal width As Integer)
            Me.Width = width
        End Sub

        Public ReadOnly Property Width As Integer

    End Class

    ''' <summary>
    ''' The number of text lines of the edit control.
    ''' </summary>
    Public Class LineCountAttribute
        Inherits Attribute

        Public Sub New(ByVal lineCount As Integer)
            Me.LineCount = lineCount
        End Sub

        Public ReadOnly Property LineCount As Integer

    End Class

    ''' <summary>
    ''' How a collection property is edited: which operations the editor offers and how many
    ''' items a page shows.
    ''' </summary>
    Public Class CollectionEditorAttribute
        Inherits Attribute

        Public Sub New(ByVal disableAdd As Boolean, ByVal disableDelete As Boolean, ByVal enableEdit As Boolean, ByVal enablePaging As Boolean, ByVal pageSize As Integer)
            Me.DisableAdd = disableAdd
            Me.DisableDelete = disableDelete
            Me.EnableEdit = enableEdit
            Me.EnablePaging = enablePaging
            Me.PageSize = pageSize
        End Sub

        Public ReadOnly Property DisableAdd As Boolean
        Public ReadOnly Property DisableDelete As Boolean
        Public ReadOnly Property EnableEdit As Boolean
        Public ReadOnly Property EnablePaging As Boolean
        Public ReadOnly Property PageSize As Integer

    End Class

    ''' <summary>
    ''' Shows the property only as another property of the same object says: when that
    ''' property is True, or, with matchValues, when it has one of the values.
    ''' </summary>
    Public Class ConditionalVisibleAttribute
        Inherits Attribute

        Public Sub New(ByVal masterPropertyName As String)
            Me.New(masterPropertyName, False, False)
        End Sub

        Public Sub New(ByVal masterPropertyName As String, ByVal negate As Boolean, ByVal matchValues As Boolean, ByVal ParamArray values As Object())
            Me.MasterPropertyName = masterPropertyName
            Me.Negate = negate
            Me.MatchValues = matchValues
            Me.Values = values
        End Sub

        Public ReadOnly Property MasterPropertyName As String
        Public ReadOnly Property Negate As Boolean
        Public ReadOnly Property MatchValues As Boolean
        Public ReadOnly Property Values As Object()

    End Class

    ''' <summary>
    ''' Edits the property with a selector control (a SelectorControl type) listing entities
    ''' by their text and value fields.
    ''' </summary>
    Public Class SelectorAttribute
        Inherits Attribute

        Public Sub New(ByVal selectorType As Type, ByVal dataTextField As String, ByVal dataValueField As String, ByVal autoPostBack As Boolean, ByVal multipleSelection As Boolean, _
                       ByVal noneItemText As String, ByVal noneItemValue As String, ByVal sortItems As Boolean, ByVal insertNoneItem As Boolean)
            Me.SelectorType = selectorType
            Me.DataTextField = dataTextField
            Me.DataValueField = dataValueField
            Me.AutoPostBack = autoPostBack
            Me.MultipleSelection = multipleSelection
            Me.NoneItemText = noneItemText
            Me.NoneItemValue = noneItemValue
            Me.SortItems = sortItems
            Me.InsertNoneItem = insertNoneItem
        End Sub

        Public ReadOnly Property SelectorType As Type
        Public ReadOnly Property DataTextField As String
        Public ReadOnly Property DataValueField As String
        Public ReadOnly Property AutoPostBack As Boolean
        Public ReadOnly Property MultipleSelection As Boolean
        Public ReadOnly Property NoneItemText As String
        Public ReadOnly Property NoneItemValue As String
        Public ReadOnly Property SortItems As Boolean
        Public ReadOnly Property InsertNoneItem As Boolean

    End Class

    ''' <summary>
    ''' The edit control of each item of a collection property.
    ''' </summary>
    Public Class InnerEditorAttribute
        Inherits Attribute

        Public Sub New(ByVal editorType As Type)
            Me.EditorType = editorType
        End Sub

        Public ReadOnly Property EditorType As Type

    End Class

    ''' <summary>
    ''' The edit control of each value of a dictionary property.
    ''' </summary>
    Public Class ValueEditorAttribute
        Inherits Attribute

        Public Sub New(ByVal editorType As Type)
            Me.EditorType = editorType
        End Sub

        Public ReadOnly Property EditorType As Type

    End Class

    ''' <summary>
    ''' The edit control of each key of a dictionary property, and the IAttributesProvider type
    ''' that supplies that control's attributes.
    ''' </summary>
    Public Class KeyEditorAttribute
        Inherits Attribute

        Public Sub New(ByVal editorType As Type, ByVal attributesProviderType As Type)
            Me.EditorType = editorType
            Me.AttributesProviderType = attributesProviderType
        End Sub

        Public ReadOnly Property EditorType As Type
        Public ReadOnly Property AttributesProviderType As Type

    End Class

    ''' <summary>
    ''' Shows a method taking the editor control as a button, with an icon and the resource key
    ''' of the warning asked before it runs.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method)> _
    Public Class ActionButtonAttribute
        Inherits Attribute

        Public Sub New(ByVal iconName As IconName, ByVal iconOptions As IconOptions, ByVal warningKey As String)
            Me.IconName = iconName
            Me.IconOptions = iconOptions
            Me.WarningKey = warningKey
        End Sub

        Public ReadOnly Property IconName As IconName
        Public ReadOnly Property IconOptions As IconOptions
        Public ReadOnly Property WarningKey As String

    End Class

    ''' <summary>
    ''' Supplies attributes for an edit control, as named by a KeyEditor attribute.
    ''' </summary>
    Public Interface IAttributesProvider
        Function GetAttributes() As IEnumerable(Of Attribute)
    End Interface

End Namespace
