/*
 * Turns the recorder services' node-modified notifications into record start, end and item events,
 * so the nodes invoked while a macro plays are recorded. EnableLowLevelMonitor subscribes
 * recordService_NodeModified and DisableLowLevelMonitor unsubscribes it, and both empty
 * m_nodeStack first. A BeforeInvoked notification pushes the node onto m_nodeStack and fires a
 * start with a shallow clone. An Invoked notification for the node on top fires the matching end
 * and pops it, and a SilentInvoke fires one item carrying a full clone. While a paused node is on
 * top, nothing new is recorded and PeekEvent filters nothing; otherwise PeekEvent removes every
 * event that neither comes from this source nor carries an IMacroBaseNode.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Adac = Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Internal.Reactors;
using AcRx = Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.MacroRecorder
{
    // Records the nodes invoked while a macro is played, as reported by the recorder services
    class MacroCommandInputEventSource : EventSource
    {
        #region Nested Classes
        /// <summary>
        /// Pairs an invoked node with the arguments used for its start event; RecordArgs stays null
        /// when no start was fired, so the matching end is skipped too.
        /// </summary>
        private class NodeData
        {
            public INode originalNode;
            public RecordEventArgs RecordArgs;
            public NodeData(INode node, RecordEventArgs args)
            {
                originalNode = node;
                RecordArgs = args;
            }
        }
        #endregion

        RecorderServices m_recordServices;
        /// <summary>
        /// Mirrors the nesting of BeforeInvoked/Invoked pairs; the last entry is the innermost node
        /// still running.
        /// </summary>
        List<NodeData> m_nodeStack = new List<NodeData>();
        #region Constructor
        public MacroCommandInputEventSource()
        {
            // The as-cast leaves the field null if the instance is another type; the enable and
            // disable methods then return early after the Verify.
            m_recordServices = RecorderServices.Instance() as RecorderServices;
        }
        #endregion
        #region Utilities
        /// <summary>
        /// Builds arguments that carry a clone of the node, never the live node, and returns null
        /// when the node is not a BaseNode or cloning yields null. With bShallowClone the clone's
        /// children are dropped, so a start event carries only the node itself. A paused selection
        /// clone is unpaused, so the recorded copy is not marked paused.
        /// </summary>
        private RecordEventArgs CreateRecordEventArg(INode node, bool bShallowClone)
        {
            RecordEventArgs args = new RecordEventArgs();
            BaseNode baseNode = node as BaseNode;
            if (baseNode == null)
                return null;
            INode clonedNode = baseNode.Clone();
            if (clonedNode == null)
                return null;
            // Shallow-clone is an option
            if (bShallowClone)
                clonedNode.Children.Clear();
            // Remove pause on recorded node
            if (clonedNode is ISelectObjectsNode && IsNodePaused(clonedNode))
                (clonedNode as IPausable).Paused = false;
            args.Node = clonedNode;
            return args;
        }
        #endregion
        #region node action handlers
        internal void recordService_NodeModified(object senderNode, NodeModifiedEventArgs ea)
        {           
            if (!IsDesirableEvent())
                return;

            if (senderNode is IMacroNode && ea.Node is IMacroNode)
                return;

            #region invoking node
            // arguments for event can have null in it
            INode node = ea.Node;
            if (node == null)
                return;
            if (ea.Id == NodeModifiedEventArgs.EventId.BeforeInvoked)
            {
                if (IsRecordingPausedNode)
                    return; // we're recording paused node
                RecordEventArgs commandNodeArgs = null;
                // A paused node that is not a selection node gets no arguments. It is still
                // pushed, so its Invoked notification pops it, and while it is on top
                // IsRecordingPausedNode suppresses nested recording. Paused selection nodes are
                // still recorded; their copy has the pause cleared by CreateRecordEventArg.
                if (!IsNodePaused(node) /* RecordEnd event must come from the same source */
                    || IsRegularSelectObjectsNode(node)
                    )
                {
                    commandNodeArgs = CreateRecordEventArg(node, true);
                    DebugUtil.Assert(commandNodeArgs != null);
                }
                NodeData newObject = new NodeData(node, commandNodeArgs);
                m_nodeStack.Add(newObject);
                if (commandNodeArgs != null)
                    FireRecordStart(commandNodeArgs);
            }
            else if (ea.Id == NodeModifiedEventArgs.EventId.Invoked)
            {
                if (!DebugUtil.Verify(m_nodeStack.Count > 0))
                    return;
                NodeData foundObject = Top();
                // Only an Invoked for the very instance on top closes it. A mismatched
                // notification leaves the stack unchanged, and that entry stays until the monitor
                // is enabled or disabled again.
                if (Object.ReferenceEquals(foundObject.originalNode, node))
                {
                    // a paused node has no RecordEventArgs object
                    if (foundObject.RecordArgs != null)
                        FireRecordEnd(foundObject.RecordArgs);
                    Pop();
                }
            }
            else if (ea.Id == NodeModifiedEventArgs.EventId.SilentInvoke)
            {
                if (IsRecordingPausedNode)
                    return; // we're recording paused node
                // A silent invoke has no matching end, so the full clone, children included, is
                // fired as a single item.
                RecordEventArgs commandNodeArgs = CreateRecordEventArg(node, false);
                if (commandNodeArgs != null)
                    FireRecordItem(commandNodeArgs);
            }
            #endregion
        }
        #endregion
        #region Helpers
        private bool IsRegularSelectObjectsNode(INode node)
        {
            return (node != null && node is ISelectObjectsNode);
        }
        private bool IsNodePaused(INode node)
        {
            return (node is IPausable && (node as IPausable).Paused);
        }
        private NodeData Top()
        {
            int size = m_nodeStack.Count;
            // Returns null on an empty stack instead of throwing.
            if (size - 1 < 0)
                return null;
            return m_nodeStack[size - 1];
        }
        private NodeData Pop()
        {
            NodeData foundObject = Top();
            if (m_nodeStack.Count > 0)
                m_nodeStack.RemoveAt(m_nodeStack.Count - 1);
            return foundObject;
        }
        private bool IsRecordingPausedNode
        {
            get
            {
                NodeData foundObject = Top();
                // if paused getpoint or entsel exists in current input input into stack
                return (foundObject != null && IsNodePaused(foundObject.originalNode));
            }
        }
        #endregion
        public override PeekEventStatus PeekEvent(IList<EventData> events)
        {
            base.PeekEvent(events);
            // While a paused node is on top, no event is filtered.
            if (IsRecordingPausedNode)
                return PeekEventStatus.Continue; // not logging
            bool bEventsRemoved = false;
            for (int i = 0; i < events.Count;)
            {
                EventData ea = events[i];
                // if event is not from this object but from macro container (recording state change) allow it pass through
                if (!Object.ReferenceEquals(ea.Sender, this) && (!(ea.Args.Node is IMacroBaseNode)))
                {
                    events.RemoveAt(i); // no i++ because we deleted one object from index i
                    bEventsRemoved = true;
                }
                else
                {
                    ++i;
                }
            }
            if (!bEventsRemoved)
                return PeekEventStatus.Continue;
            else
                return PeekEventStatus.EventRemoved;
        }
        public override void DisableLowLevelMonitor()
        {
            // Clearing first means pairs left unbalanced by an earlier session cannot match new
            // notifications.
            m_nodeStack.Clear();
            if (!DebugUtil.Verify(m_recordServices != null))
                return;

            // Removing with a new delegate instance works because delegate equality compares
            // target and method.
            m_recordServices.NodeModified -= new NodeModifiedEventHandler(recordService_NodeModified);
        }

        public override void EnableLowLevelMonitor()
        {
            m_nodeStack.Clear();
            if (!DebugUtil.Verify(m_recordServices != null))
                return;
            m_recordServices.NodeModified += new NodeModifiedEventHandler(recordService_NodeModified);
        }
    }    
}
