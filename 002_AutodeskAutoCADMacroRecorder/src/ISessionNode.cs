namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// Marks a node that is still recorded while a command flagged CommandFlags.Session is on the
    /// command stack (views, LISP commands, property palette steps).
    /// </summary>
    public interface ISessionNode : INode
    {
    }
}
