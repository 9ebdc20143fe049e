namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// Severity of a playback error. Error always cancels; Skippable asks whether to skip the step
    /// and go on; UserCorrectable asks the user to supply the input (for example a selection).
    /// </summary>
    public enum ErrorType
    {
        Error,
        Skippable,
        UserCorrectable
    }
}
