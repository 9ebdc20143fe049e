/*
 * Records one object-selection step of a command and replays it by sending selection keywords to
 * the running command. The constructor captures the mode, add or remove, sub-object, crossing,
 * single pick and point count from the selection event, and BagExchangeData saves and restores
 * those fields. On replay, InvokeImp sends the mode keywords, calls ZoomForSelect and runs the
 * child nodes. It then switches the prompt back to Add and Object if they were changed. The node
 * is hidden and not editable, and its display string summarizes the recorded step.
 */
using System;
using System.Linq;
using System.Runtime.Serialization;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Internal.PreviousInput;

namespace Autodesk.AutoCAD.MacroRecorder
{
    [Serializable]
    class SelectObjectsModeNode: GetInputNode
    {
        /// <summary>
        /// When this bit is set in SelectionFlags, the step replays as _Undo; the mask test ignores
        /// all other bits.
        /// </summary>
        private const int kSelectionFlagUndo = 256;

        private SelectionMode m_SelMode;
        private bool m_isAdding;
        private bool m_isSubSelection;
        private bool m_isSinglePick;
        private bool m_isCrossing;
        private bool m_isCancelSelection, m_isUndo;
        private int m_OriginalPointCount;

        public SelectObjectsModeNode(CommandLineMonitor monitor, SelectOperationEventArgs ea)
        {
            m_SelMode = ea.SelectionMode;
            m_isAdding = ea.IsAdding;
            m_isSubSelection = ea.IsSubSelection;
            m_isCrossing = ea.IsCrossingBox;
            // Exactly one point counts as a single pick; 0 points or 2 or more do not.
            m_isSinglePick = ea.Points.Count == 1;
            m_OriginalPointCount = ea.Points.Count;
            m_isCancelSelection = ea.IsCancel;
            m_isUndo = ((ea.SelectionFlags & kSelectionFlagUndo) == kSelectionFlagUndo);
        }

        /// <summary>
        /// Only the display form has text, and the non-display value is empty. Cancel and Undo take
        /// precedence over the mode. Example: Box mode with two points, crossing, adding, not
        /// sub-selection gives "Box Crossing Add Obj #: 2".
        /// </summary>
        public override string GetValueAsString(bool bForDisplay)
        {
            if (!bForDisplay)
                return "";

            if (m_isCancelSelection)
                return "<Cancel>";
            if (m_isUndo)
                return "<Undo>";

            return (m_SelMode + ((m_SelMode == SelectionMode.Box) ? (m_isSinglePick ? " Pick" : (m_isCrossing ? " Crossing" : " Window")) : "") + (m_isAdding ? " Add" : " Remove") + (m_isSubSelection ? " SubObject" : " Obj") + " #: " + m_OriginalPointCount);
        }

        /// <summary>
        /// This constructor reads no fields itself; this class's fields are exchanged in
        /// BagExchangeData.
        /// </summary>
        protected SelectObjectsModeNode(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {}

        /// <summary>
        /// The key strings must match between save and load, since each field is looked up by its
        /// name.
        /// </summary>
        protected override void BagExchangeData(bool bSave)
        {
            base.BagExchangeData(bSave);

            BagExchangeDataHelper<SelectionMode>("m_SelMode", ref m_SelMode, bSave);
            BagExchangeDataHelper<bool>("m_isAdding", ref m_isAdding, bSave);
            BagExchangeDataHelper<bool>("m_isSubSelection", ref m_isSubSelection, bSave);
            BagExchangeDataHelper<bool>("m_isSinglePick", ref m_isSinglePick, bSave);
            BagExchangeDataHelper<bool>("m_isCrossing", ref m_isCrossing, bSave);
            BagExchangeDataHelper<int>("m_OriginalPointCount", ref m_OriginalPointCount, bSave);
            BagExchangeDataHelper<bool>("m_isCancelSelection", ref m_isCancelSelection, bSave);
            BagExchangeDataHelper<bool>("m_isUndo", ref m_isUndo, bSave);
        }
        /// <summary>
        /// Keyword order matters: the mode switches go first, then the area keyword, then the
        /// children supply input, and the switches are undone last.
        /// </summary>
        protected override InvokeStatus InvokeImp()
        {
            InvokeStatus ret = CheckCanInvoke();
            if (ret != InvokeStatus.OK)
                return ret;

            ret = InvokeStatus.OK;

            Document doc = Util.curDoc();
            Editor ed = doc.Editor;

            // A cancelled selection replays by cancelling the command; no keywords are sent.
            if (m_isCancelSelection)
            {
                CmdUtil.CancelCommand(this);
                return ret;
            }
            // Under a pickfirst parent, the select command is started when it isn't already
            // current, so the following keywords have a prompt to go to.
            if((this.Parent is IPickfirstNode) &&
                !DebugUtil.Verify(Util.IsCurrentCommand(SelectObjectsNode.kAcMrSelect)))
                CmdUtil.RunCommand("_." + SelectObjectsNode.kAcMrSelect);

            // Undo is sent as a single keyword, and the children are skipped.
            if (m_isUndo)
            {
                CmdUtil.RunCommand(("_Undo"));
                return ret;
            }

            // Remove and Subobject change the prompt's mode before the area keyword; _Add and
            // _Object after the children reverse them.
            if (!m_isAdding)
                CmdUtil.RunCommand(("_Remove"));

            if (m_isSubSelection)
                CmdUtil.RunCommand(("_Subobject"));

            switch (m_SelMode)
            {
                case SelectionMode.Box:
                    {
                        // A single pick sends no keyword, so the children's input acts as a direct
                        // pick; more points choose Window or Crossing.
                        if (!m_isSinglePick)
                        {
                            if (!m_isCrossing)
                                CmdUtil.RunCommand(("_Window"));
                            else
                                CmdUtil.RunCommand(("_Crossing"));
                        }
                        break;
                    }
                case SelectionMode.Last:
                    {
                        CmdUtil.RunCommand(("_Last"));
                        break;
                    }
                case SelectionMode.Previous:
                    {
                        CmdUtil.RunCommand(("_Previous"));
                        break;
                    }
                case SelectionMode.All:
                    {
                        CmdUtil.RunCommand(("_All"));
                        break;
                    }
                case SelectionMode.WindowPolygon:
                    {
                        CmdUtil.RunCommand(("_WPolygon"));
                        break;
                    }
                case SelectionMode.CrossingPolygon:
                    {
                        CmdUtil.RunCommand(("_CPolygon"));
                        break;
                    }
                case SelectionMode.Fence:
                    {
                        CmdUtil.RunCommand(("_Fence"));
                        break;
                    }
                case SelectionMode.CrossingWindow:
                    {
                        CmdUtil.RunCommand(("_Crossing"));
                        break;
                    }
                case SelectionMode.Window:
                    {
                        CmdUtil.RunCommand(("_Window"));
                        break;
                    }
                case SelectionMode.Group:
                    {
                        CmdUtil.RunCommand(("_Group"));
                        break;
                    }
            }

            // Magic via doing the zoom via the command in a callback from EndSelection
            Util.ZoomForSelect(this);

            // When a child fails, the method returns early, so the trailing _Add and _Object
            // keywords are not sent.
            ret = InvokeChildren();
            if (ret != InvokeStatus.OK)
                return ret;

            if (!m_isAdding)
                CmdUtil.RunCommand(("_Add"));

            if (m_isSubSelection)
                CmdUtil.RunCommand(("_Object"));

            return ret;
        }

        /// <summary>
        /// The monitor is looked up for the current document on each read rather than kept from the
        /// constructor; it is null when no document is current.
        /// </summary>
        protected CommandLineMonitor Monitor
        {
            get
            {
                Document doc = Util.curDoc();
                if (doc == null)
                    return null;

                return CommandLineMonitorServices.Instance().GetCommandLineMonitor(doc);
            }
        }

        public override bool Visible
        {
            get { return false; }
        }
        public bool IsCancelSelection
        {
            get { return m_isCancelSelection; }
        }

        public override bool IsEditable
        {
            get { return false; }
        }

        /// <summary>
        /// New values are ignored, consistent with IsEditable being false.
        /// </summary>
        public override void SetValue(object newValue)
        {
        }
    }
}
