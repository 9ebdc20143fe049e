// Example plug-in: the part of the recorder's user interface that starts and stops recording,
// as commands typed at the host's command line. RECORD creates a new macro and records the
// current drawing into it; STOP ends the recording and saves the macro (<ACTRECPATH>/<name>.actm),
// which then runs as a command of its name; REQUEST, while recording, marks the next input
// recorded to be asked from the user at playback. None of them is itself recorded.
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.MacroRecorder;
using Autodesk.AutoCAD.Runtime;

namespace RecorderExample
{
    public class RecorderCommands
    {
        [CommandMethod("RECORD", CommandFlags.NoActionRecording)]
        public static void Record()
        {
            IRecorderServices services = RecorderServices.Instance();
            IRecorder recorder = services.GetDocumentData().MacroRecorder;
            if (recorder.IsRecording)
                return;
            IMacroNode macro = services.Macros.CreateNewMacro();
            recorder.StartRecording(macro);
            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage("Recording " + macro.Name + ".\n");
        }

        [CommandMethod("REQUEST", CommandFlags.NoActionRecording)]
        public static void Request()
        {
            IRecorder recorder = RecorderServices.Instance().GetDocumentData().MacroRecorder;
            if (recorder.IsRecording)
                recorder.PauseNextRecordedNode = true;
        }

        [CommandMethod("STOP", CommandFlags.NoActionRecording)]
        public static void Stop()
        {
            IRecorderServices services = RecorderServices.Instance();
            IRecorder recorder = services.GetDocumentData().MacroRecorder;
            if (!recorder.IsRecording)
                return;
            IMacroNode macro = (IMacroNode)recorder.RootNode;
            recorder.StopRecording();
            if (services.Macros.SaveMacro(macro, SaveMacroFlag.Create))
                Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage("Saved " + macro.Name + " to " + services.Macros.GetProxy(macro).PathName + ".\n");
        }
    }
}
