using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Internal.PreviousInput;

namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// Turns the answers given to command prompts into input nodes: points (GetPointNode, or
    /// GetBasePointNode inside ACMRBASEPOINT), distances, colours, keywords and strings
    /// (GetInputNode), Enter and Esc. Object selection becomes a SelectObjectsNode (a
    /// PickFirstNode inside ACMRSELECT) holding one SelectObjectsModeNode per selection operation
    /// with its picked points, and the Enter that closed the prompt.
    /// </summary>
    public class CommandLineInputEventSource : EventSource
    {
        CommandLineMonitor m_monitor = null;
        Editor m_editor = null;

        /// <summary>
        /// Selection prompts open now, innermost last.
        /// </summary>
        Stack<SSGetStackItem> m_ssgetStack = new Stack<SSGetStackItem>();
        /// <summary>
        /// The open single-entity prompt, if any.
        /// </summary>
        SelectObjectsNode m_entSelNode = null;

        public CommandLineInputEventSource()
        {
            Util.WatchPrompts(Util.curDoc());
        }

        #region low level event handling

        /// <summary>
        /// One prompt has been answered. Inside a selection prompt only the Enter or Esc that ends
        /// it is recorded here; the picks come with SelectOperation.
        /// </summary>
        void m_monitor_InputEnded(object sender, GetInputEventArgs e)
        {
            if (!IsDesirableEvent())
                return;
            if (string.IsNullOrEmpty(Util.CurrentCommand()))
                return;

            RecordEventArgs ea = new RecordEventArgs();
            if (m_ssgetStack.Count > 0 || m_entSelNode != null)
            {
                if (e.ReturnStatus != PromptStatus.None && e.ReturnStatus != PromptStatus.Cancel)
                    return;
                ea.Node = new SelectObjectsPointNode(m_monitor, e);
                FireRecordItem(ea);
                return;
            }

            if (e.Value is Color)
            {
                ea.Node = new GetColorNode(m_monitor, e);
            }
            else
            {
                switch (e.Mode)
                {
                    case InputModes.Point:
                    case InputModes.Point2d:
                    case InputModes.PointPerp:
                    case InputModes.PointWCSorUCS:
                        if (Util.IsCurrentCommand(GetBasePointNode.AcMrBasePoint))
                            ea.Node = new GetBasePointNode(m_monitor, e);
                        else
                            ea.Node = new GetPointNode(m_monitor, e);
                        break;
                    case InputModes.Distance:
                    case InputModes.DistanceOrPoint:
                        ea.Node = new GetDistanceNode(m_monitor, e);
                        break;
                    default:
                        ea.Node = new GetInputNode(m_monitor, e);
                        break;
                }
            }
            FireRecordItem(ea);
        }

        /// <summary>
        /// A "Select objects" prompt opens: a selection node starts. Inside ACMRSELECT it is a
        /// pickfirst node, which playback replays through that command.
        /// </summary>
        void m_editor_PromptingForSelection(object sender, PromptSelectionOptionsEventArgs e)
        {
            if (!IsDesirableEvent())
                return;
            SelectObjectsNode node;
            if (Util.IsCurrentCommand(SelectObjectsNode.kAcMrSelect))
            {
                node = new PickFirstNode();
            }
            else
            {
                node = new SelectObjectsNode();
                node.IsManual = true;
            }
            node.SinglePick = e.Options != null && e.Options.SingleOnly;
            m_ssgetStack.Push(new SSGetStackItem(node, false));
            RecordEventArgs ea = new RecordEventArgs();
            ea.Node = node;
            FireRecordStart(ea);
        }

        /// <summary>
        /// One selection operation (a pick, a window, Last, All, ...) with its points.
        /// </summary>
        void m_monitor_SelectOperation(object sender, SelectOperationEventArgs e)
        {
            if (!IsDesirableEvent())
                return;
            if (m_ssgetStack.Count == 0)
                return;
            RecordEventArgs ea = new RecordEventArgs();
            ea.Node = new SelectObjectsModeNode(m_monitor, e);
            FireRecordStart(ea);
            if (e.Points != null)
            {
                foreach (Point3d pt in e.Points)
                {
                    RecordEventArgs eaPoint = new RecordEventArgs();
                    eaPoint.Node = new SelectObjectsPointNode(m_monitor, pt);
                    FireRecordItem(eaPoint);
                }
            }
            FireRecordEnd(ea);
        }

        /// <summary>
        /// The selection prompt closes: the node keeps whether a selection was made, which
        /// objects (for inferred selection) and whether the pickfirst set answered it without any
        /// operation.
        /// </summary>
        void m_editor_PromptedForSelection(object sender, PromptSelectionResultEventArgs e)
        {
            if (m_ssgetStack.Count == 0)
                return;
            SelectObjectsNode node = m_ssgetStack.Pop().ssgetNode;
            if (!IsDesirableEvent())
                return;

            bool valid = e.Result != null && e.Result.Status == PromptStatus.OK && e.Result.Value != null && e.Result.Value.Count > 0;
            if (valid && Util.FindChildNode<SelectObjectsModeNode>(node) == null && !(node is IPickfirstNode))
                node.UsedPickfirstAtRecordTime = true;
            node.RecordedValidSelection = valid;
            if (valid)
                node.SetInferredSelection(new ObjectIdCollection(e.Result.Value.GetObjectIds()));

            RecordEventArgs ea = new RecordEventArgs();
            ea.Node = node;
            FireRecordEnd(ea);
        }

        /// <summary>
        /// A "Select object" prompt for a single entity opens.
        /// </summary>
        void m_editor_PromptingForEntity(object sender, PromptEntityOptionsEventArgs e)
        {
            if (!IsDesirableEvent())
                return;
            SelectObjectsNode node = new SelectObjectsNode();
            node.IsManual = true;
            node.IsEntSel = true;
            node.SinglePick = true;
            m_entSelNode = node;
            RecordEventArgs ea = new RecordEventArgs();
            ea.Node = node;
            FireRecordStart(ea);
        }

        /// <summary>
        /// The entity prompt closes: the picked point is kept for playback.
        /// </summary>
        void m_editor_PromptedForEntity(object sender, PromptEntityResultEventArgs e)
        {
            SelectObjectsNode node = m_entSelNode;
            m_entSelNode = null;
            if (node == null || !IsDesirableEvent())
                return;

            bool valid = e.Result != null && e.Result.Status == PromptStatus.OK;
            if (valid)
            {
                RecordEventArgs eaPoint = new RecordEventArgs();
                eaPoint.Node = new SelectObjectsPointNode(m_monitor, e.Result.PickedPoint);
                FireRecordItem(eaPoint);
            }
            node.RecordedValidSelection = valid;

            RecordEventArgs ea = new RecordEventArgs();
            ea.Node = node;
            FireRecordEnd(ea);
        }

        /// <summary>
        /// ACMRBASEPOINT and ACMRSELECT are not recorded as commands: the base point node and the
        /// pickfirst node run them themselves at playback.
        /// </summary>
        public override PeekEventStatus PeekEvent(IList<EventData> events)
        {
            bool removed = false;
            for (int i = 0; i < events.Count; )
            {
                ICommandNode cmd = events[i].Args.Node as ICommandNode;
                if (cmd != null && !(cmd is IPickfirstNode)
                    && (string.Compare(cmd.CommandNameGlobal, GetBasePointNode.AcMrBasePoint, true) == 0
                        || string.Compare(cmd.CommandNameGlobal, SelectObjectsNode.kAcMrSelect, true) == 0))
                {
                    events.RemoveAt(i);
                    removed = true;
                }
                else
                    ++i;
            }
            if (removed)
                return PeekEventStatus.EventRemoved;
            return base.PeekEvent(events);
        }

        public override void EnableLowLevelMonitor()
        {
            m_ssgetStack.Clear();
            m_entSelNode = null;
            Util.WatchPrompts(m_doc);
            if (m_monitor == null)
                m_monitor = CommandLineMonitorServices.Instance().GetCommandLineMonitor(m_doc);
            m_editor = m_doc.Editor;
            m_monitor.InputEnded += new GetInputEventHandler(m_monitor_InputEnded);
            m_monitor.SelectOperation += new SelectOperationEventHandler(m_monitor_SelectOperation);
            m_editor.PromptingForSelection += new PromptSelectionOptionsEventHandler(m_editor_PromptingForSelection);
            m_editor.PromptedForSelection += new PromptSelectionResultEventHandler(m_editor_PromptedForSelection);
            m_editor.PromptingForEntity += new PromptEntityOptionsEventHandler(m_editor_PromptingForEntity);
            m_editor.PromptedForEntity += new PromptEntityResultEventHandler(m_editor_PromptedForEntity);
        }

        public override void DisableLowLevelMonitor()
        {
            if (m_monitor != null)
            {
                m_monitor.InputEnded -= new GetInputEventHandler(m_monitor_InputEnded);
                m_monitor.SelectOperation -= new SelectOperationEventHandler(m_monitor_SelectOperation);
                m_monitor = null;
            }
            if (m_editor != null)
            {
                m_editor.PromptingForSelection -= new PromptSelectionOptionsEventHandler(m_editor_PromptingForSelection);
                m_editor.PromptedForSelection -= new PromptSelectionResultEventHandler(m_editor_PromptedForSelection);
                m_editor.PromptingForEntity -= new PromptEntityOptionsEventHandler(m_editor_PromptingForEntity);
                m_editor.PromptedForEntity -= new PromptEntityResultEventHandler(m_editor_PromptedForEntity);
                m_editor = null;
            }
            m_ssgetStack.Clear();
            m_entSelNode = null;
        }

        #endregion low level event handling
    }
}
