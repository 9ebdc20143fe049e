/*
 * Records changes to the CTAB and PICKADD system variables as SysvarNode items, through a handler
 * on Application.SystemVariableChanged that is attached while monitoring is enabled.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.ApplicationServices;

namespace Autodesk.AutoCAD.MacroRecorder
{
    class SysVarEventSource : EventSource
    {
        public SysVarEventSource()
        {
        }

        void m_sysVarChanged(object sender, SystemVariableChangedEventArgs e)
        {
            if (!IsDesirableEvent())
                return;
            // Only these two names are recorded; any other variable falls through the switch and
            // is ignored.
            switch (e.Name)
            {
                case "CTAB":
                case "PICKADD":
                    Document doc = Util.curDoc();
                    if (doc == null)
                        return;
                    string cmd = doc.CommandInProgress;
                    // Changes are dropped when no document is open or while VPORTS or SETVAR is
                    // running, with the command names compared without regard to case.
                    if (string.Compare("VPORTS", cmd, true) == 0)
                        return;
                    if (string.Compare("SETVAR", cmd, true) == 0)
                        return;
                    RecordEventArgs rea = new RecordEventArgs();
                    // The value is read back from the application when the event fires, not taken
                    // from the event arguments.
                    object oSysvar = Application.GetSystemVariable(e.Name);
                    SysvarNode spn = new SysvarNode(e.Name, oSysvar);
                    rea.Node = spn;
                    FireRecordItem(rea);
                    break;
            }
        }

        public override void EnableLowLevelMonitor()
        {
            Application.SystemVariableChanged += new SystemVariableChangedEventHandler(m_sysVarChanged);
        }

        public override void DisableLowLevelMonitor()
        {
            Application.SystemVariableChanged -= new SystemVariableChangedEventHandler(m_sysVarChanged);
        }
    }
}
