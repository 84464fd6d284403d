// Stand-in for the CRM host's Act.Framework.ComponentModel and Act.Shared.ComponentModel: layout data binding and designer types.
using System;
using System.ComponentModel;

namespace Act.Framework.ComponentModel
{
    /// <summary>The list a layout binds its controls to; EntityType is the record class (Contact, Company, Group, Opportunity).</summary>
    public class MutableEntityListComponent : Component
    {
        public Type EntityType { get; set; }
        public Entity Current { get; set; }
    }

    /// <summary>Describes one database field of a record type (the button only declares a field of this type).</summary>
    public class DBFieldDescriptor
    {
    }
}

namespace Act.Shared.ComponentModel
{
    /// <summary>Base designer of the controls that CRM layouts carry.</summary>
    public class LayoutControlDesigner : System.Windows.Forms.Design.ControlDesigner
    {
    }

    /// <summary>Marks a control for the layout designer's toolbox; the name shown is the class's LayoutToolboxFriendlyName.</summary>
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class LayoutToolboxItemFriendlyNameAttribute : Attribute
    {
    }

    /// <summary>Whether the layout's tab order includes the control.</summary>
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class TabableAttribute : Attribute
    {
        public TabableAttribute(bool tabable) { Tabable = tabable; }
        public bool Tabable { get; }
    }

    /// <summary>Marks a control that does not come with the CRM.</summary>
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class CustomControlAttribute : Attribute
    {
        public CustomControlAttribute(bool custom) { Custom = custom; }
        public bool Custom { get; }
    }
}
