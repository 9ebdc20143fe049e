using System;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Internal.Reactors;

namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// Records view changes (ZOOM, PAN, a view restored, ...) as ViewNodes and switches of the
    /// active viewport as ViewportChangeNodes.
    /// </summary>
    class ViewChangeEventSource : EventSource
    {
        ViewChangeEventManager m_viewChange = null;

        public ViewChangeEventSource()
        {
        }

        /// <summary>
        /// The view of the current viewport has changed; the new view is taken from the editor.
        /// </summary>
        void m_viewChange_ViewChanged(object sender, ViewChangeEventArgs e)
        {
            if (!IsDesirableEvent())
                return;
            // ViewNode measures the change from the view its macro saw last.
            if (Util.GetMacroNode(Util.GetActiveNode()) == null)
                return;
            RecordEventArgs ea = new RecordEventArgs();
            ea.Node = new ViewNode();
            FireRecordItem(ea);
        }

        /// <summary>
        /// Another viewport has been made current (UsedX, UsedY; -2 for cycling with Ctrl+R).
        /// </summary>
        void m_viewChange_ViewportChanged(object sender, ViewChangeEventArgs e)
        {
            if (!IsDesirableEvent())
                return;
            RecordEventArgs ea = new RecordEventArgs();
            ea.Node = new ViewportChangeNode(e);
            FireRecordItem(ea);
        }

        public override void EnableLowLevelMonitor()
        {
            if (m_viewChange == null)
                m_viewChange = ViewChangeEventManager.Instance();
            m_viewChange.ViewChanged += new ViewChangeEventHandler(m_viewChange_ViewChanged);
            m_viewChange.ViewportChanged += new ViewChangeEventHandler(m_viewChange_ViewportChanged);
        }

        public override void DisableLowLevelMonitor()
        {
            if (m_viewChange == null)
                return;
            m_viewChange.ViewChanged -= new ViewChangeEventHandler(m_viewChange_ViewChanged);
            m_viewChange.ViewportChanged -= new ViewChangeEventHandler(m_viewChange_ViewportChanged);
            m_viewChange = null;
        }
    }
}
