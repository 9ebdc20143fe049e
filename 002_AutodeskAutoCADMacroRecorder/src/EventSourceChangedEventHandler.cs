namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// Raised by the recorder services when an event source type is added to or removed from
    /// EventSourceTypes.
    /// </summary>
    public delegate void EventSourceChangedEventHandler(object services, EventSourceEventArgs ea);
}
