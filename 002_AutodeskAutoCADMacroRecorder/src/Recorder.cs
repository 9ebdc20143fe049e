/*
 * Builds a node tree while the user works. The document's event source reports nodes starting,
 * ending, or occurring all at once. Each started node is attached as a child of the node on top of
 * m_nodesList and pushed there, so the list acts as a stack with the root at the bottom. Nodes
 * started under commands that must not be recorded are not attached, and m_skipNodeCount counts
 * how deep such skipping goes so the matching end events are swallowed. StartRecording needs a
 * root node and hooks the events; StopRecording unhooks them, clears the stack and puts DYNMODE
 * back if DYNMODEKeeper changed it.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Runtime;
using QUADATOR = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// Keeps track of the nodes that have started recording.
    /// Checks whether the nodes are still active during IDM in which case
    /// it will continue recording otherwise pop the nodes form the stack 
    /// and continue recording at a higher level
    /// </summary>
    class Recorder : IRecorder
    {
        protected bool m_recording;
        protected DocumentData m_docData;
        protected INode m_rootNode;
        /// <summary>
        /// Stack of open nodes; index 0 is the root while recording, and the last entry is
        /// ActiveNode.
        /// </summary>
        List<INode> m_nodesList = new List<INode>();
        /// <summary>
        /// Set by callers through PauseNextRecordedNode and consumed by the next start event that
        /// finds a pausable node.
        /// </summary>
        bool m_pauseNextRecordedNode;

        // under DYNMODE, prevent command recording as a lisp string.
        // m_skipNodeCount to remember unrecorded command level, otherwise will
        // not able to determine whether "Command:" is a leading all
        int m_skipNodeCount;    // count of unrecorded lisp command level.


        /// <summary>
        /// Handle of the last entity in the drawing when recording started; zero after
        /// StopRecording.
        /// </summary>
        Handle m_lastEntity;

        /// <summary>
        /// Changes DYNMODE for recorded lisp commands and restores it when recording stops.
        /// </summary>
        DYNMODEKeeper m_DYNMODEKeeper;

        /// <summary>
        /// Keeps a DYNMODE system variable state; Status tracks whether this recorder flipped the
        /// value and still owes a restore.
        /// </summary>
        private class DYNMODEKeeper : SysvarState
        {
            [FlagsAttribute()]
            internal enum Status
            {
                NotSet = 0,
                NeedRestore = 1,
                ChangeOverride = 2,
                UnChangedNoRecording = 3
            }

            private Status m_Status;

            public DYNMODEKeeper() : base("DYNMODE", Util.GetNegativeDynmode(), false)
            {
                m_Status = Status.NotSet;
            }

            internal Status Flag
            {
                set
                {
                    m_Status = value;
                }
                get
                {
                    return m_Status;
                }
            }

            /// <summary>
            /// If DYNMODE now differs from the value written by Override, it was changed after the
            /// flip. The state then moves to ChangeOverride, and Restore will no longer write the
            /// old value back.
            /// </summary>
            internal void CheckNeedRestore()
            {
                if ( Flag == Status.NeedRestore &&
                    HasChanged(StateFlag.Current, StateFlag.Playback))
                {
                    Flag = Status.ChangeOverride;
                }
            }

            /// <summary>
            /// GetAt(Recording) refreshes the override from the live DYNMODE unless force-default
            /// is set, and the negation of that value is written. That negated value is then
            /// captured as the playback slot for CheckNeedRestore to compare against. For example,
            /// a live value of 3 is saved and -3 is written.
            /// </summary>
            internal void Override()
            {
                GetAt(StateFlag.Recording);             //record this status
                Set( (short) (- (short) m_overrideValue) );
                GetAt(StateFlag.Playback);
                m_Status = Status.NeedRestore;
            }

            /// <summary>
            /// Writes the saved override back only while a restore is owed, then clears the state.
            /// </summary>
            internal void Restore()
            {
                if (Flag == Status.NeedRestore)
                {
                    SetAs(StateFlag.Recording);
                    m_Status = Status.NotSet;
                }
            }
        }

        internal Recorder(DocumentData docData)
        {
            m_docData = docData;
            m_rootNode = null;
            m_DYNMODEKeeper = new DYNMODEKeeper();
        }

        event RecorderStateChangedEventHandler m_RecorderStateChangedEventHandler;
        public event RecorderStateChangedEventHandler RecorderStateChanged
        {
            add
            {
                m_RecorderStateChangedEventHandler += value;
            }
            remove
            {
                m_RecorderStateChangedEventHandler -= value;
            }
        }

        /// <summary>
        /// Listeners are not notified while Commands.IsReselectionActive is true.
        /// </summary>
        protected virtual void FireRecorderStateChanged()
        {
            if (m_RecorderStateChangedEventHandler != null && !Commands.IsReselectionActive)
            {
                m_RecorderStateChangedEventHandler(this, new EventArgs());
            }
        }

        public bool IsRecording
        {
            get { return m_recording; }
        }
        public Handle LastEntity { get { return m_lastEntity; } }

        // If "add" is false, will remove all the register related event
        protected void SetupEventHandlers(bool add)
        {
            // Removal works with these fresh delegates because delegates built from the same
            // instance method on the same object compare equal.
            RecordEventHandler start = esource_RecordStart;
            RecordEventHandler end = esource_RecordEnd;
            RecordEventHandler node = esource_RecordItem;

            if (add)
            {
                m_docData.EventSourceManager.RecordStart += start;
                m_docData.EventSourceManager.RecordEnd += end;
                m_docData.EventSourceManager.RecordItem += node;
            }
            else
            {
                m_docData.EventSourceManager.RecordStart -= start;
                m_docData.EventSourceManager.RecordEnd -= end;
                m_docData.EventSourceManager.RecordItem -= node;
            }
        }

        /// <summary>
        /// Sets the root first because the parameterless overload requires it; if starting fails,
        /// the root is cleared before the exception is passed on.
        /// </summary>
        public void StartRecording(INode rootNode)
        {
            m_rootNode = rootNode;
            try
            {
                StartRecording();
            }
            catch (Exception e)
            {
                m_rootNode = null;
                throw e;
            }
        }

        // Note: StartRecording could be called twice with the recorder state.
        // Use RecorderState object instead exposed function Start/StopRecording().
        public void StartRecording()
        {
            // The disabled flag in RecorderServices is checked before anything else, so a disabled
            // recorder throws even when a root is set.
            if ( ((int) RecorderServices.Instance().RecorderFlags & 
                                    (int) RecorderFlags.DisableRecording) > 0)
                throw new InvalidOperationException("Recording is disabled");

            m_skipNodeCount = 0;

            if (IsRecording == true)
                throw new InvalidOperationException("Already recording");

            if (m_rootNode == null)
                throw new NullReferenceException("No root node");

            try
            {
                // The stack is reset to just the root, so every first-level node becomes a child
                // of the root.
                m_nodesList.Clear();
                m_nodesList.Add(m_rootNode);
                SetupEventHandlers(true);
                m_recording = true;
                m_lastEntity = Utils.EntLast().Handle;
                FireRecorderStateChanged();
            }
            catch (Exception ex)
            {
                // StopRecording unhooks any handlers already added and resets the recording state
                // before the exception is passed on.
                StopRecording();
                throw ex;
            }
        }

        public void StopRecording()
        {
            if (m_DYNMODEKeeper.Flag == DYNMODEKeeper.Status.NeedRestore)
                m_DYNMODEKeeper.Restore();
            SetupEventHandlers(false);

            m_nodesList.Clear();
            m_skipNodeCount = 0;
            // Cleared through the field, so a pending pause never carries into the next session.
            m_pauseNextRecordedNode = false;
            m_recording = false;
            m_lastEntity = new Handle(0);
            FireRecorderStateChanged();
        }

       /// <summary>
       /// Return true if the current command is a command node,
       /// and the GlobalName of the command node is a AutoCAD core command.  
        /// False otherwise.
       /// </summary>
       /// <param name="node">Command node</param>
       /// <returns>Whether the command is one of AutoCAD core commands</returns>
       private bool IsCoreCommandNode(INode node)
       {
           ICommandNode commandNode = node as ICommandNode;
           if (commandNode == null)
               return false;

           return commandNode.CommandNameGlobal.Length > 0 && 
               Utils.IsCoreCommand(commandNode.CommandNameGlobal);
       }

        /// <summary>
        /// Adds the node to the active node and pushes it on the nodes stack,
        /// unless recording of the node is skipped.
        /// </summary>
        private void esource_RecordStart(object sender, RecordEventArgs ea)
        {
            {
                if (ea.Node == null)
                    throw new ArgumentException("RecordEventArgs.Node");
            }

            INode node = ea.Node;

            // Need to do pause before skip node.
            // if not, layer property change page cannot pause.
            if (PauseNextRecordedNode == true)
            {
                IPausable nodeToPause = node as IPausable;

                // Tracks whose selection options are switched off below; it is the new node unless
                // the active node is paused instead.
                INode oldActiveNode = node;

                // The various getXXX commands happen after the onStartToEdit
                // for OPM, so the OPM node is active but the pausable node is
                // the getXXX node that was started.
                if (ActiveNode is ISelectObjectsNode ||
                    ActiveNode is IGetDistanceNode)
                {
                    nodeToPause = ActiveNode as IPausable;
                    oldActiveNode = ActiveNode;
                }

                // If neither node is pausable, the request stays set and waits for a later start
                // event.
                if (nodeToPause != null)
                {
                    nodeToPause.Paused = true;
                    ISelectObjectsNode selectObjectsNode = oldActiveNode as ISelectObjectsNode;
                    if (selectObjectsNode != null)
                    {
                        selectObjectsNode.UseInferredSelection = false;
                        selectObjectsNode.UsePlaybackPickfirst = false;
                    }
                    PauseNextRecordedNode = false;
                }
            }

            // Note: current node comes from OPM change shall not skip.
            if ( !IsCurrentNodeFromOPMChange(node) ) 
            {
                //
                // Any node that starts while a command flagged with
                // CommandFlags.NoActionRecording (0x4000000) is on the command 
                // stack is skipped, and its sub nodes are skipped as well.
                //
                 if (m_skipNodeCount > 0)
                 {
                     // Once skipping has begun, every nested start only deepens the count. The
                     // matching end events bring it back to zero before recording resumes.
                     m_skipNodeCount++;
                     return;
                 }

                if (Utils.IsInCommandStack(CommandFlags.NoActionRecording))
                {
                     m_skipNodeCount++;
                     return;
                }
                // Don't want to record non-core commands that are run while a
                // command flagged with CommandFlags.Session (0x200000) is on the
                // command stack
                if (Utils.IsInCommandStack(CommandFlags.Session))
                {
                    // Under a session command, a node is still recorded when it is a core command
                    // or is itself a session node. It is also recorded when the active node or one
                    // of its ancestors is a session node.
                    if (IsCoreCommandNode(node) == false)
                    {
                        if (!(ea.Node is ISessionNode))
                        {
                            if (!(ActiveNode is ISessionNode))
                            {
                                if (Util.FindParentNode<ISessionNode>(ActiveNode ) == null)
                                {

                                    m_skipNodeCount++;
                                    return;
                                }
                            }
                        }
                    }
                }

                ExtendedCommandFlags commandFlag ;
                // A command node carries its own extended flags; for other nodes, the flags of the
                // command now running in the current document are used.
                ICommandNode  commandNode = node as ICommandNode;
                if (commandNode != null)
                {
                    commandFlag = commandNode.ExtendedCommandFlags;
                }
                else
                {
                    string globalName = Util.curDoc().CommandInProgress;
                    commandFlag = CommandStateProvider.GetExtendedCommandFlags(globalName);
                }

                // A lisp command started while DYNMODE is positive makes the recorder ask the
                // user. Declining skips the command and its nested nodes; otherwise DYNMODEKeeper
                // flips DYNMODE before the node is recorded.
                var dynmode = (short)QUADATOR.GetSystemVariable("DYNMODE");
                if (((int)commandFlag & (int)ExtendedCommandFlags.LispCommand) > 0 && dynmode > 0)
                {
                    TaskDialogUtil.CommandNotRecordedOnDYNMODEChoice choice =
                               RecorderServices.Instance().TaskDialogUtilities.CommandNotRecordedOnDYNMODE(true);

                    if (choice == TaskDialogUtil.CommandNotRecordedOnDYNMODEChoice.ContinueNoRecording)
                    {
                        m_skipNodeCount++;
                        return;
                    }
                    else
                        m_DYNMODEKeeper.Override();
                }
            }

            // The node is attached to the current top before being pushed, so its parent is the
            // node that was active when it started.
            AddNodeToTopItem(node);
            m_nodesList.Add(node);
        }

        private void esource_RecordEnd(object sender, RecordEventArgs ea)
        {
            // OPM nodes were never counted as skipped at start, so their ends are handled normally
            // even inside a skipped command.
            if (m_skipNodeCount > 0 && !IsCurrentNodeFromOPMChange(ea.Node))
            {
                m_skipNodeCount--;
                return;
            }

            // The root stays on the stack; an end event with only the root left is ignored.
            if (m_nodesList.Count <= 1)
                return;

            // An end event changes nothing more when RemoveNodeFromList reports that it removed
            // nothing.
            if (!Util.RemoveNodeFromList(m_nodesList, ea.Node))
                return;

            // A node the event source asks to drop is detached from its parent, removing it from
            // the recorded tree.
            if (ea.RemoveNode &&
                Autodesk.AutoCAD.Internal.DebugUtil.Verify(ea.Node != null) == true)
            {
                INode node = ea.Node;
                if (node.Parent != null)
                {
                    node.Parent.Children.Remove(node);
                    Autodesk.AutoCAD.Internal.DebugUtil.Assert(node.Parent == null);
                }
            }
            else if ((ea.Node is IGetInputNode) == true)
            {
                IGetInputNode gm = ea.Node as IGetInputNode;
                // When a visible input was answered with Enter and a default value exists, the
                // user is asked whether to keep the default value. Only that choice converts the
                // node.
                if (gm.Visible == true && 
                    gm.IsEnter == true &&
                    gm.DefaultValue != null)
                {
                    CommandNode cm = Util.FindParentNode<CommandNode>(gm);
                    if (Autodesk.AutoCAD.Internal.DebugUtil.Verify(cm != null) == true)
                    {
                        TaskDialogUtil.ChooseValue cv =
                            RecorderServices.Instance().TaskDialogUtilities.ValueNotRecorded(true,
                                                                cm.CommandNameDisplay, gm.Prompt, gm.DefaultValueDisplay);
                        if (cv == TaskDialogUtil.ChooseValue.DefaultValue)
                            gm.ConvertToDefaultValueNode();
                    }
                }
            }

            // Checked on every recorded end, so a DYNMODE change made after the flip is noticed
            // and Restore later leaves DYNMODE alone.
            if (m_DYNMODEKeeper.Flag == DYNMODEKeeper.Status.NeedRestore)
                m_DYNMODEKeeper.CheckNeedRestore();
        }

        private void esource_RecordItem(object sender, RecordEventArgs ea)
        {
           // A one-shot item is attached and pushed, then popped at once, so it becomes a leaf
           // under the active node. Skipping applies to it the same way.
           esource_RecordStart(sender, ea);
           esource_RecordEnd(sender, ea);
        }

        private void AddNodeToTopItem(INode node)
        {
            if (node == null)
                throw new NullReferenceException("null node parameter");

            // The top of the stack is the parent; while recording, the stack holds at least the
            // root.
            int dex = m_nodesList.Count - 1;
            INode parentNode = Autodesk.AutoCAD.Internal.DebugUtil.Verify(dex >= 0) ?
                m_nodesList[dex] : null;

            parentNode.Children.Add(node);
        }

        private bool IsCurrentNodeFromOPMChange(INode node)
        {
            // Property palette and inspector nodes are recorded even while skipping is active.
            return ((node is IPropertyPaletteNode) || (node is IPropertyInspectorNode));
        }

        // Object API
        public INode RootNode { get { return m_rootNode; } }
        public INode ActiveNode
        {
            get
            {
                // Empty only when not recording, since StartRecording pushes the root.
                if (m_nodesList.Count == 0)
                    return null;
                return m_nodesList[m_nodesList.Count - 1];
            }
        }

        public bool PauseNextRecordedNode
        {
            get
            {
                return m_pauseNextRecordedNode;
            }
            set
            {
                // Can only be set during recording; StopRecording clears the field directly.
                if (!IsRecording)
                    throw new InvalidOperationException("PauseNextRecordedNode - Not currnetly recording");
                m_pauseNextRecordedNode = value;
            }            
        }
    }
}
