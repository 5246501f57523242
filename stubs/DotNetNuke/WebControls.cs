// Stands in for the DotNetNuke platform's property editor types in DotNetNuke.UI.WebControls: the edit control
// base class and the attributes settings classes carry for the editor. Nothing renders them here.
using System;
using System.Web.UI.WebControls;

namespace DotNetNuke.UI.WebControls
{
    public abstract class EditControl : WebControl
    {
    }

    public enum LabelMode
    {
        None,
        Top
    }

    [AttributeUsage(AttributeTargets.Property)]
    public sealed class LabelModeAttribute : Attribute
    {
        public LabelModeAttribute(LabelMode mode) { Mode = mode; }
        public LabelMode Mode { get; }
    }

    [AttributeUsage(AttributeTargets.Property)]
    public sealed class RequiredAttribute : Attribute
    {
        public RequiredAttribute(bool required) { Required = required; }
        public bool Required { get; }
    }

    [AttributeUsage(AttributeTargets.Property)]
    public sealed class IsReadOnlyAttribute : Attribute
    {
        public IsReadOnlyAttribute(bool isReadOnly) { IsReadOnly = isReadOnly; }
        public bool IsReadOnly { get; }
    }

    [AttributeUsage(AttributeTargets.Property)]
    public sealed class SortOrderAttribute : Attribute
    {
        public SortOrderAttribute(int order) { Order = order; }
        public int Order { get; }
    }
}
