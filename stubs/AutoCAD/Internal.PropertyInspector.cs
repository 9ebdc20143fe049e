// Stand-in for AutoCAD (the host program): Autodesk.AutoCAD.Internal.PropertyInspector, the events
// of the property palette the macro recorder listens to: a property about to change, changed, and
// a property's dialog opened and closed. The host raises them through Raise.
using System;

namespace Autodesk.AutoCAD.Internal.PropertyInspector
{
    public delegate void PropertyInspectorEventHandler(object sender, PropertyInspectorEventArgs e);

    /// <summary>
    /// The palette's window, the property (its identifier object, which has Name, Type,
    /// Categories, ControlCLSID and ValueAsString), the value, and the palette's mode bits.
    /// </summary>
    public class PropertyInspectorEventArgs : EventArgs
    {
        public PropertyInspectorEventArgs(IntPtr parentWindow, object property, object value, int opmModeFlag)
        {
            ParentWindow = parentWindow;
            Property = property;
            Value = value;
            OPMModeFlag = opmModeFlag;
        }

        public IntPtr ParentWindow { get; private set; }
        public object Property { get; private set; }
        public object Value { get; private set; }
        public int OPMModeFlag { get; private set; }
    }

    public class PropertyInspectorEventManager
    {
        static readonly PropertyInspectorEventManager instance = new PropertyInspectorEventManager();

        public static PropertyInspectorEventManager Instance() { return instance; }

        public event PropertyInspectorEventHandler propertyWillChange;
        public event PropertyInspectorEventHandler propertyChanged;
        public event PropertyInspectorEventHandler propertyDialogInvoked;
        public event PropertyInspectorEventHandler propertyDialogDismissed;

        internal enum Kind
        {
            WillChange,
            Changed,
            DialogInvoked,
            DialogDismissed,
        }

        internal void Raise(Kind kind, PropertyInspectorEventArgs e)
        {
            PropertyInspectorEventHandler handler =
                kind == Kind.WillChange ? propertyWillChange :
                kind == Kind.Changed ? propertyChanged :
                kind == Kind.DialogInvoked ? propertyDialogInvoked : propertyDialogDismissed;
            if (handler != null)
                handler(this, e);
        }
    }
}
