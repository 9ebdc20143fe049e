namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// Marks a selection node that stands for a pickfirst (implied) selection made before a
    /// command, replayed through ACMRSELECT.
    /// </summary>
    public interface IPickfirstNode : ISelectObjectsNode, IGetInputNode, ICommandLineNode, IInvokable, INode, IPausable, IEditable
    {
    }
}
