// Stand-in for AutoCAD (the host program): Autodesk.AutoCAD.Windows, the host's main window (the
// host shows none: its handle is zero) and the tool palettes' ways of using an item.
using System;

namespace Autodesk.AutoCAD.Windows
{
    public class Window
    {
        public IntPtr Handle { get { return IntPtr.Zero; } }
    }
}

namespace Autodesk.AutoCAD.Windows.ToolPalette
{
    /// <summary>How a tool palette item was used.</summary>
    public enum TPOperationFlag
    {
        Click = 0,
        Drop = 1,
    }
}
