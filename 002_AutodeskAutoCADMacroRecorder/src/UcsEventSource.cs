using System;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// Records changes of the user coordinate system as UcsNodes. A change shows as a change of
    /// UCSORG, UCSXDIR or UCSYDIR; the three changes of one UCS give one node.
    /// </summary>
    class UcsEventSource : EventSource
    {
        /// <summary>
        /// Set when the UCS moved while another command was running (a dynamic UCS set on the fly
        /// for the point being picked); the next recorded point is then the origin of that UCS.
        /// GetPointNode clears it.
        /// </summary>
        internal static bool DynamicOriginHappened = false;

        public UcsEventSource()
        {
        }

        void m_sysVarChanged(object sender, SystemVariableChangedEventArgs e)
        {
            if (string.Compare(e.Name, "UCSORG", true) != 0
                && string.Compare(e.Name, "UCSXDIR", true) != 0
                && string.Compare(e.Name, "UCSYDIR", true) != 0)
                return;
            if (!IsDesirableEvent())
                return;
            Document doc = Util.curDoc();
            if (doc == null)
                return;
            Matrix3d ucs = doc.Editor.CurrentUserCoordinateSystem;
            if (ucs.IsEqualTo(UcsNode.lastUcs))
                return;
            UcsNode.lastUcs = ucs;

            string cmd = Util.CurrentCommand();
            if (!string.IsNullOrEmpty(cmd) && !Util.IsCurrentCommand("UCS"))
                DynamicOriginHappened = true;

            RecordEventArgs ea = new RecordEventArgs();
            ea.Node = new UcsNode(ucs);
            FireRecordItem(ea);
        }

        public override void EnableLowLevelMonitor()
        {
            // Only changes from now on are recorded.
            Document doc = Util.curDoc();
            if (doc != null)
                UcsNode.lastUcs = doc.Editor.CurrentUserCoordinateSystem;
            DynamicOriginHappened = false;
            Application.SystemVariableChanged += new SystemVariableChangedEventHandler(m_sysVarChanged);
        }

        public override void DisableLowLevelMonitor()
        {
            Application.SystemVariableChanged -= new SystemVariableChangedEventHandler(m_sysVarChanged);
            DynamicOriginHappened = false;
        }
    }
}
