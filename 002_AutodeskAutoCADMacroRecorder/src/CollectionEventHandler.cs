namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// Raised by ListWithEvents when an item is added, removed or moved.
    /// </summary>
    public delegate void CollectionEventHandler<T>(object sender, CollectionEventArgs<T> ea);
}
