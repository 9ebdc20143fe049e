using System;

namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// Recorder-specific flags of a command, read from the ExtendedCommandFlags section of the
    /// command state map as integers, so the values must stay stable.
    /// </summary>
    [Flags]
    public enum ExtendedCommandFlags
    {
        None = 0,
        LispCommand = 1,
        DisallowInferredSelection = 2,
        DisallowMacroPickfirstSelection = 4
    }
}
