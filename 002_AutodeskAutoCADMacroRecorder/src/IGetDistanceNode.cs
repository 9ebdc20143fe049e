namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// Marks an input node that answers a distance prompt; its point children are the picks that
    /// gave the distance.
    /// </summary>
    public interface IGetDistanceNode : IGetInputNode, ICommandLineNode, IInvokable, INode, IPausable, IEditable
    {
    }
}
