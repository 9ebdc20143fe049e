using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.Internal.Reactors;

namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// Records a tool palette item as one ToolPaletteItemNode. What the item does while it runs
    /// (the command it starts, its input) is not recorded, since playback runs the item again. An
    /// item used inside a running command is recorded once recording is back at the macro level
    /// (the delayed tool palette node of EventSource).
    /// </summary>
    class ToolPaletteItemEventSource : EventSource
    {
        ToolPaletteItemEventManager m_toolPalette = null;
        /// <summary>
        /// Items running now; while one runs, the other sources' events are dropped.
        /// </summary>
        int m_executingCount = 0;

        public ToolPaletteItemEventSource()
        {
        }

        void m_toolPalette_ItemWillExecute(object sender, ToolPaletteItemEventArgs e)
        {
            if (!IsDesirableEvent())
                return;
            ++m_executingCount;
        }

        void m_toolPalette_ItemExecuted(object sender, ToolPaletteItemEventArgs e)
        {
            if (m_executingCount == 0)
                return;
            --m_executingCount;
            if (m_executingCount > 0 || !IsDesirableEvent())
                return;

            ToolPaletteItemNode node = new ToolPaletteItemNode(e);
            if (Util.GetActiveNode() is IMacroNode)
            {
                RecordEventArgs ea = new RecordEventArgs();
                ea.Node = node;
                FireRecordItem(ea);
            }
            else
            {
                m_delayedToolPaletteNode = node;
                m_delayedEvents = true;
            }
        }

        /// <summary>
        /// Drops what the running item records through the other sources; the delayed tool
        /// palette node itself passes.
        /// </summary>
        public override PeekEventStatus PeekEvent(IList<EventData> events)
        {
            if (m_executingCount == 0 || events.Count == 0)
                return base.PeekEvent(events);
            events.Clear();
            return PeekEventStatus.EventRemoved;
        }

        public override void EnableLowLevelMonitor()
        {
            m_executingCount = 0;
            if (m_toolPalette == null)
                m_toolPalette = ToolPaletteItemEventManager.Instance();
            m_toolPalette.ItemWillExecute += new ToolPaletteItemEventHandler(m_toolPalette_ItemWillExecute);
            m_toolPalette.ItemExecuted += new ToolPaletteItemEventHandler(m_toolPalette_ItemExecuted);
        }

        public override void DisableLowLevelMonitor()
        {
            m_executingCount = 0;
            m_delayedToolPaletteNode = null;
            m_delayedEvents = false;
            if (m_toolPalette == null)
                return;
            m_toolPalette.ItemWillExecute -= new ToolPaletteItemEventHandler(m_toolPalette_ItemWillExecute);
            m_toolPalette.ItemExecuted -= new ToolPaletteItemEventHandler(m_toolPalette_ItemExecuted);
            m_toolPalette = null;
        }
    }
}
