namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// Raised by the recorder services when a drawing is opened, becomes current or is closing.
    /// </summary>
    public delegate void CurrentDocumentChangedEventHandler(object services, DocumentEventArgs ea);
}
