/*
 * Turns layout changes reported by a LayoutManager into recorded LayoutEventNode items.
 * EnableLowLevelMonitor attaches handlers to the manager that is current at that moment and keeps
 * it in lm, and DisableLowLevelMonitor detaches them from that same instance. The created,
 * switched, copied, removed and renamed handlers share two filters, IsDesirableEvent and a check
 * for a running LAYOUT command. Each handler that passes both filters wraps a new node in
 * RecordEventArgs and hands it to FireRecordItem.
 */
using System;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.MacroRecorder
{
    class LayoutEventSource : EventSource
    {
        /// <summary>
        /// Set by EnableLowLevelMonitor and read by DisableLowLevelMonitor; it starts null, so
        /// disabling must follow enabling.
        /// </summary>
        private LayoutManager lm;

        public LayoutEventSource()
        {
            lm = null;
        }

        void lm_LayoutCopied(object sender, LayoutCopiedEventArgs e)
        {
            if (!IsDesirableEvent())
                return;
            // A change raised while LAYOUT or -LAYOUT is the running command is dropped, so only
            // layout changes made outside that command become nodes; the names are compared
            // exactly as written.
            if (Util.curDoc().CommandInProgress == "LAYOUT" || Util.curDoc().CommandInProgress == "-LAYOUT")
                return;
            RecordEventArgs rea = new RecordEventArgs();
            // A copy keeps both the source name and the new name, which LayoutEventNode later
            // sends as two separate inputs after _Copy.
            LayoutEventNode ln = new LayoutEventNode(e.Name, e.NewName, LayoutEventType.Copied);
            rea.Node = ln;
            FireRecordItem(rea);
        }

        void lm_LayoutCreated(object sender, LayoutEventArgs e)
        {
            if (!IsDesirableEvent())
                return;
            if (Util.curDoc().CommandInProgress == "LAYOUT" || Util.curDoc().CommandInProgress == "-LAYOUT")
                return;
            RecordEventArgs rea = new RecordEventArgs();
            // Created, removed and switched events carry a single name, so newName stays null.
            LayoutEventNode ln = new LayoutEventNode(e.Name, null, LayoutEventType.Created);
            rea.Node = ln;
            FireRecordItem(rea);
        }

        void lm_LayoutRemoved(object sender, LayoutEventArgs e)
        {
            if (!IsDesirableEvent())
                return;
            if (Util.curDoc().CommandInProgress == "LAYOUT" || Util.curDoc().CommandInProgress == "-LAYOUT")
                return;
            RecordEventArgs rea = new RecordEventArgs();
            LayoutEventNode ln = new LayoutEventNode(e.Name, null, LayoutEventType.Removed);
            rea.Node = ln;
            FireRecordItem(rea);
        }

        void lm_LayoutRenamed(object sender, LayoutRenamedEventArgs e)
        {
            if (!IsDesirableEvent())
                return;
            if (Util.curDoc().CommandInProgress == "LAYOUT" || Util.curDoc().CommandInProgress == "-LAYOUT")
                return;
            RecordEventArgs rea = new RecordEventArgs();
            // e.Name goes into name and e.NewName into newName, matching the order in which
            // LayoutEventNode sends them after _Rename.
            LayoutEventNode ln = new LayoutEventNode(e.Name, e.NewName, LayoutEventType.Renamed);
            rea.Node = ln;
            FireRecordItem(rea);
        }

        void lm_LayoutSwitched(object sender, LayoutEventArgs e)
        {
            if (!IsDesirableEvent())
                return;
            if (Util.curDoc().CommandInProgress == "LAYOUT" || Util.curDoc().CommandInProgress == "-LAYOUT")
                return;
            RecordEventArgs rea = new RecordEventArgs();
            LayoutEventNode ln = new LayoutEventNode(e.Name, null, LayoutEventType.Switched);
            rea.Node = ln;
            FireRecordItem(rea);
        }

        void lm_AbortLayoutCopied(object sender, LayoutEventArgs e)
        {
        }

        void lm_AbortLayoutRemoved(object sender, LayoutEventArgs e)
        {
        }

        void lm_AbortLayoutRename(object sender, LayoutRenamedEventArgs e)
        {
        }

        void lm_LayoutToBeCopied(object sender, LayoutEventArgs e)
        {
        }

        void lm_LayoutToBeRemoved(object sender, LayoutEventArgs e)
        {
        }

        void lm_LayoutToBeRenamed(object sender, LayoutRenamedEventArgs e)
        {
        }

        void lm_PlotStyleTableChanged(object sender, PlotStyleTableChangedEventArgs e)
        {
        }

        void lm_LayoutsReordered(object sender, EventArgs e)
        {
        }

        public override void EnableLowLevelMonitor()
        {
            // listen the layout events
            lm = LayoutManager.Current;
            // Handlers stay on the manager captured just above even if LayoutManager.Current later
            // changes; each call adds another set of subscriptions, so enabling twice without
            // disabling makes every change fire twice.
            lm.LayoutCreated += new LayoutEventHandler(lm_LayoutCreated);
            lm.LayoutSwitched += new LayoutEventHandler(lm_LayoutSwitched);
            lm.LayoutCopied += new LayoutCopiedEventHandler(lm_LayoutCopied);
            lm.LayoutRemoved += new LayoutEventHandler(lm_LayoutRemoved);
            lm.LayoutRenamed += new LayoutRenamedEventHandler(lm_LayoutRenamed);
            lm.LayoutsReordered += new EventHandler(lm_LayoutsReordered);
            lm.AbortLayoutCopied += new LayoutEventHandler(lm_AbortLayoutCopied);
            lm.AbortLayoutRemoved += new LayoutEventHandler(lm_AbortLayoutRemoved);
            lm.AbortLayoutRename += new LayoutRenamedEventHandler(lm_AbortLayoutRename);
            lm.LayoutToBeCopied += new LayoutEventHandler(lm_LayoutToBeCopied);
            lm.LayoutToBeRemoved += new LayoutEventHandler(lm_LayoutToBeRemoved);
            lm.LayoutToBeRenamed += new LayoutRenamedEventHandler(lm_LayoutToBeRenamed);
            lm.PlotStyleTableChanged += new PlotStyleTableChangedEventHandler(lm_PlotStyleTableChanged);
        }

        public override void DisableLowLevelMonitor()
        {
            // Removing with new delegate instances works because delegates for the same method on
            // the same target compare equal; each removal takes off one matching subscription.
            lm.LayoutCreated -= new LayoutEventHandler(lm_LayoutCreated);
            lm.LayoutSwitched -= new LayoutEventHandler(lm_LayoutSwitched);
            lm.LayoutCopied -= new LayoutCopiedEventHandler(lm_LayoutCopied);
            lm.LayoutRemoved -= new LayoutEventHandler(lm_LayoutRemoved);
            lm.LayoutRenamed -= new LayoutRenamedEventHandler(lm_LayoutRenamed);
            lm.LayoutsReordered-= new EventHandler(lm_LayoutsReordered);
            lm.AbortLayoutCopied -= new LayoutEventHandler(lm_AbortLayoutCopied);
            lm.AbortLayoutRemoved -= new LayoutEventHandler(lm_AbortLayoutRemoved);
            lm.AbortLayoutRename -= new LayoutRenamedEventHandler(lm_AbortLayoutRename);
            lm.LayoutToBeCopied -= new LayoutEventHandler(lm_LayoutToBeCopied);
            lm.LayoutToBeRemoved -= new LayoutEventHandler(lm_LayoutToBeRemoved);
            lm.LayoutToBeRenamed -= new LayoutRenamedEventHandler(lm_LayoutToBeRenamed);
            lm.PlotStyleTableChanged -= new PlotStyleTableChangedEventHandler(lm_PlotStyleTableChanged);
        }
    }
}
