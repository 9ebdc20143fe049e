// Stand-in for AutoCAD (the host program): Autodesk.AutoCAD.Internal.Reactors, the host's event
// managers the macro recorder listens to: in-place text editing, view and viewport changes, the
// property palette's object filter, and tool palette items. The host raises their events through
// the Raise... helpers; the recorder's playback calls their invoke... members.
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Windows.ToolPalette;

namespace Autodesk.AutoCAD.Internal.Reactors
{
    public delegate void IPEEventHandler(object sender, IPEEventArgs e);

    /// <summary>An in-place text edit: the text entity and how the editor was left.</summary>
    public class IPEEventArgs : EventArgs
    {
        public enum IPEExitStatus
        {
            None = 0,
            Mtext = 1,
            MtextEdited = 2,
            Table = 3,
            Text = 4,
            Textfield = 5,
            TextCreated = 6,
        }

        public IPEEventArgs(Entity entity, IPEExitStatus exitStatus)
        {
            Entity = entity;
            ExitStatus = exitStatus;
        }

        public Entity Entity { get; private set; }
        public IPEExitStatus ExitStatus { get; private set; }
    }

    /// <summary>
    /// The in-place text editor's events. For playback the recorder gives the text to type
    /// (MacroString) and the mode (MacroMode: 0 off, 1 the text is used without showing the
    /// editor, 2 the editor asks the user).
    /// </summary>
    public class IPEEventManager
    {
        static readonly IPEEventManager instance = new IPEEventManager();

        public static IPEEventManager Instance() { return instance; }

        public event IPEEventHandler IPEWillStart;
        public event IPEEventHandler IPEEnded;

        internal string MacroString { get; private set; }
        internal int MacroMode { get; private set; }

        public void invokeSetIPEString(string text) { MacroString = text; }

        public void invokeSetIPEMacroMode(int mode) { MacroMode = mode; }

        internal void RaiseIPEWillStart(Entity entity, IPEEventArgs.IPEExitStatus status) { Raise(IPEWillStart, entity, status); }

        internal void RaiseIPEEnded(Entity entity, IPEEventArgs.IPEExitStatus status) { Raise(IPEEnded, entity, status); }

        void Raise(IPEEventHandler handler, Entity entity, IPEEventArgs.IPEExitStatus status)
        {
            if (handler != null)
                handler(this, new IPEEventArgs(entity, status));
        }
    }

    public delegate void ViewChangeEventHandler(object sender, ViewChangeEventArgs e);

    /// <summary>A view change; for a viewport switch, the screen point used (-2 for cycling).</summary>
    public class ViewChangeEventArgs : EventArgs
    {
        public ViewChangeEventArgs(int usedX, int usedY)
        {
            UsedX = usedX;
            UsedY = usedY;
        }

        public int UsedX { get; private set; }
        public int UsedY { get; private set; }
    }

    /// <summary>Events of the view of the current viewport (raised when the editor's current view changes).</summary>
    public class ViewChangeEventManager
    {
        static readonly ViewChangeEventManager instance = new ViewChangeEventManager();

        public static ViewChangeEventManager Instance() { return instance; }

        public event ViewChangeEventHandler ViewChanged;
        public event ViewChangeEventHandler ViewportChanged;

        internal void RaiseViewChanged()
        {
            var handler = ViewChanged;
            if (handler != null)
                handler(this, new ViewChangeEventArgs(0, 0));
        }

        internal void RaiseViewportChanged(int usedX, int usedY)
        {
            var handler = ViewportChanged;
            if (handler != null)
                handler(this, new ViewChangeEventArgs(usedX, usedY));
        }
    }

    public delegate void OPMObjectFilterEventHandler(object sender, OPMObjectFilterEventArgs e);

    /// <summary>The class of objects the property palette now shows (Guid.Empty: all).</summary>
    public class OPMObjectFilterEventArgs : EventArgs
    {
        public OPMObjectFilterEventArgs(Guid entityClassId, string entityName)
        {
            EntityCLSID = entityClassId;
            EntityName = entityName;
        }

        public Guid EntityCLSID { get; private set; }
        public string EntityName { get; private set; }
    }

    public class OPMObjectFilterEventManager
    {
        static readonly OPMObjectFilterEventManager instance = new OPMObjectFilterEventManager();

        public static OPMObjectFilterEventManager Instance() { return instance; }

        public event OPMObjectFilterEventHandler OPMObjectFilterChanged;

        internal void RaiseOPMObjectFilterChanged(Guid entityClassId, string entityName)
        {
            var handler = OPMObjectFilterChanged;
            if (handler != null)
                handler(this, new OPMObjectFilterEventArgs(entityClassId, entityName));
        }
    }

    public delegate void ToolPaletteItemEventHandler(object sender, ToolPaletteItemEventArgs e);

    /// <summary>A tool palette item used: how (click or drop), where, with which keys held.</summary>
    public class ToolPaletteItemEventArgs : EventArgs
    {
        public ToolPaletteItemEventArgs(Guid itemId, string name, string description, TPOperationFlag operation, Point3d dropPoint, uint keyState)
        {
            ItemId = itemId;
            Name = name;
            Description = description;
            Operation = operation;
            DropPoint = dropPoint;
            KeyState = keyState;
        }

        public Guid ItemId { get; private set; }
        public string Name { get; private set; }
        public string Description { get; private set; }
        public TPOperationFlag Operation { get; private set; }
        public Point3d DropPoint { get; private set; }
        public uint KeyState { get; private set; }
    }

    /// <summary>
    /// The tool palettes' items (added by the host) and the events of their use: ItemWillExecute,
    /// the item's action, ItemExecuted.
    /// </summary>
    public class ToolPaletteItemEventManager
    {
        sealed class Item
        {
            internal string Name, Description;
            internal Action<TPOperationFlag, Point3d, uint> Run;
        }

        static readonly ToolPaletteItemEventManager instance = new ToolPaletteItemEventManager();
        readonly Dictionary<Guid, Item> items = new Dictionary<Guid, Item>();

        public static ToolPaletteItemEventManager Instance() { return instance; }

        public event ToolPaletteItemEventHandler ItemWillExecute;
        public event ToolPaletteItemEventHandler ItemExecuted;

        internal void AddItem(Guid itemId, string name, string description, Action<TPOperationFlag, Point3d, uint> run)
        {
            items[itemId] = new Item { Name = name, Description = description, Run = run };
        }

        /// <summary>Uses the item as the user would; false when there is no such item.</summary>
        public bool invokeExecuteItem(Guid itemId, TPOperationFlag operation, Point3d dropPoint, uint keyState)
        {
            Item item;
            if (!items.TryGetValue(itemId, out item))
                return false;
            var e = new ToolPaletteItemEventArgs(itemId, item.Name, item.Description, operation, dropPoint, keyState);
            var before = ItemWillExecute;
            if (before != null)
                before(this, e);
            item.Run(operation, dropPoint, keyState);
            var after = ItemExecuted;
            if (after != null)
                after(this, e);
            return true;
        }
    }
}
