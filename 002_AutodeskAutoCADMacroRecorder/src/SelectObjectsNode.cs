/*
 * Records and replays one object-selection prompt in a macro. InvokeImp uses the first strategy
 * that applies: interactive input when paused, one entity pick, a selection rebuilt from stored
 * entity offsets, the macro's initial implied set, the current implied set, or replay of the child
 * inputs. During that last replay, editor prompt events show whether a non-empty set came out.
 * Failures go through WannaContinue, which turns the error handler's answer into interaction,
 * Continue or another status. SetInferredSelection builds the offsets while recording, and
 * SetSelectionInternal is the hook subclasses override to decide how a finished set is applied.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.Serialization;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Interop;
using Autodesk.AutoCAD.Interop.Common;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;

namespace Autodesk.AutoCAD.MacroRecorder
{
    [Serializable]
    class SelectObjectsNode 
        : GetInputNode
        , ISelectObjectsNode
    {
        /// <summary>
        /// Name of the selection command in Commands; PickFirstNode starts it by this name.
        /// </summary>
        internal static string kAcMrSelect = "ACMRSELECT";

        /// <summary>
        /// Set only when the outermost selection prompt ended with a non-empty set; it decides
        /// InvokeImp's final status.
        /// </summary>
        private bool m_gotSS;
        private bool m_isEntSel;
        private bool m_SSGetIsManual;
        private bool m_recordedValidSelection;
        /// <summary>
        /// Set by any write to RecordedValidSelection; until then the node stays visible.
        /// </summary>
        private bool m_recordingCompleted;
        private bool m_usedPickfirstAtRecordTime;
        private bool m_usePlaybackPickfirst;
        private bool m_singlePick;
        /// <summary>
        /// Depth of selection prompts open during replay; the prompt events raise and lower it.
        /// </summary>
        private int m_selectionNesting;
        /// <summary>
        /// Per selected entity, the number of EntNext steps from the entity that was last before
        /// recording; when there was none, 1 stands for the drawing's first entity. An offset of 0
        /// is never stored.
        /// </summary>
        private List<long> m_inferredSelectionOffsets = new List<long>();
        private bool m_useInferredSelection = true;
        private bool m_allowInferredSelection = true;
        private bool m_allowImpliedSelection = true;

        /// <summary>
        /// Copies the current command's extended flags, so a node created while recording inherits
        /// whether that command forbids inferred or pickfirst playback. Needs a current document.
        /// </summary>
        public SelectObjectsNode()
        {
            ExtendedCommandFlags flags = CommandStateProvider.GetExtendedCommandFlags(Util.curDoc().CommandInProgress);
            m_allowInferredSelection = (flags & ExtendedCommandFlags.DisallowInferredSelection) != ExtendedCommandFlags.DisallowInferredSelection;
            m_allowImpliedSelection = (flags & ExtendedCommandFlags.DisallowMacroPickfirstSelection) != ExtendedCommandFlags.DisallowMacroPickfirstSelection;
        }

        protected SelectObjectsNode(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }

        protected override void BagExchangeData(bool bSave)
        {
            base.BagExchangeData(bSave);

            // Keys match the field names and are used in both directions, so stored macros depend
            // on them staying the same.
            BagExchangeDataHelper<bool>("m_SSGetIsManual", ref m_SSGetIsManual, bSave);
            BagExchangeDataHelper("m_isEntSel", ref m_isEntSel, bSave);
            BagExchangeDataHelper("m_singlePick", ref m_singlePick, bSave);
            BagExchangeDataHelper("m_recordedValidSelection", ref m_recordedValidSelection, bSave);
            BagExchangeDataHelper("m_recordingCompleted", ref m_recordingCompleted, bSave);
            BagExchangeDataHelper("m_usePlaybackPickfirst", ref m_usePlaybackPickfirst, bSave);
            BagExchangeDataHelper("m_usedPickfirstAtRecordTime", ref m_usedPickfirstAtRecordTime, bSave);
            BagExchangeDataHelper("m_inferredSelectionOffsets", ref m_inferredSelectionOffsets, bSave);
            BagExchangeDataHelper("m_useInferredSelection", ref m_useInferredSelection, bSave);
            BagExchangeDataHelper("m_allowInferredSelection", ref m_allowInferredSelection, bSave);
            BagExchangeDataHelper("m_allowImpliedSelection", ref m_allowImpliedSelection, bSave);
        }

        protected override bool CanInvokeImp
        { 
            // An SSget is invokable if it is not manual ie., if it
            // was recorded from a script (doesn't depend on narrator to work).
            // If it is manual (was entered by the user interactively) we need Narrator
            // mode to be on in order for it to invoke.
            get { return IsManual ? base.CanInvokeImp : true; }
        }

        #region ISelectObjectsNode methods

        /// <summary>
        /// Depends only on the permission captured at construction.
        /// </summary>
        public bool CanUsePlaybackPickfirst
        {
            get { return m_allowImpliedSelection; }
        }

        public bool UsePlaybackPickfirst
        {
            get { return CanUsePlaybackPickfirst && m_usePlaybackPickfirst; }
            set
            {
                // Modification is signalled only on a real change.
                if (m_usePlaybackPickfirst == value)
                    return;
                m_usePlaybackPickfirst = value;
                FireNodeModified();
            }
        }

        public bool IsEntSel
        {
            get { return m_isEntSel; }
            set { m_isEntSel = value; }
        }

        public bool SinglePick
        {
            get { return m_singlePick; }
            set { m_singlePick = value; }
        }

        public bool UsedPickfirstAtRecordTime
        {
            get { return m_usedPickfirstAtRecordTime; }
            set { m_usedPickfirstAtRecordTime = value; }
        }

        /// <summary>
        /// Requires permission and at least one stored offset; UseInferredSelection also requires
        /// the user's toggle.
        /// </summary>
        public bool CanUseInferredSelection
        {
            get { return m_allowInferredSelection && m_inferredSelectionOffsets.Count > 0; }
        }

        public bool UseInferredSelection
        {
            get { return m_useInferredSelection && this.CanUseInferredSelection; }
            set { m_useInferredSelection = value; FireNodeModified(); }
        }

        #endregion        

        /// <summary>
        /// Uses the enclosing macro's initial implied set. When that set is present, non-empty and
        /// applied, the children are only reported as played; otherwise the error handler decides.
        /// </summary>
        protected InvokeStatus DoPlaybackPickfirst()
        {
            IMacroNode mnode = Util.FindParentNode<IMacroNode>(this);
            SelectionSet ss = mnode != null ? mnode.InitialImplied : null;
            if (ss != null && ss.Count > 0 && SetSelectionInternal(ss) == InvokeStatus.OK)
            {
                SilentlyInvokeChildren();
                return InvokeStatus.OK;
            }
            return WannaContinue(ErrorType.UserCorrectable);
        }

        /// <summary>
        /// Returns false, so the caller tries its next strategy, when inferred selection is off, no
        /// macro base encloses the node, the drawing has no entities, the start handle does not
        /// resolve, or a walk runs out of entities.
        /// </summary>
        protected bool DoPlaybackInferredSelection()
        {
            if (!UseInferredSelection)
                return false;

            IMacroBaseNode mbnode = Util.FindParentNode<IMacroBaseNode>(this);
            if (mbnode == null)
                return false;

            long offset = 0;
            Handle last = mbnode.LastEntity;
            // With no recorded last entity the walk starts at the first entity with offset 1, so a
            // stored offset of 1 selects that first entity.
            if (last.Value == 0)
            {
                last = Autodesk.AutoCAD.Internal.Utils.EntFirst().Handle;
                if (last.Value == 0) 
                    return false;
                offset = 1;
            }

            ObjectId curID = Util.curDb().GetObjectId(false, last, 0);
            if (curID.IsNull || !curID.IsValid) 
                return false;

            List<ObjectId> ids = new List<ObjectId>(m_inferredSelectionOffsets.Count);
            foreach (long id in m_inferredSelectionOffsets)
            {
                ObjectId current = curID;
                // Each offset is walked from the start entity separately. For example, with start
                // E followed by A, B, C, offset 2 takes two steps and selects B.
                for (long j = offset; j < id; ++j)
                {
                    current = Autodesk.AutoCAD.Internal.Utils.EntNext(current, true);
                    if (current.IsNull || !current.IsValid)
                        return false;
                }
                ids.Add(current);
            }

            // Children are reported as played only when the rebuilt set was applied.
            bool success = SetSelectionInternal(SelectionSet.FromObjectIds(ids.ToArray())) == InvokeStatus.OK;
            if (success)
                SilentlyInvokeChildren();
            return success;
        }

        /// <summary>
        /// Raises a SilentInvoke node-modified event for each child instead of running it; stops at
        /// the first null child.
        /// </summary>
        protected virtual void SilentlyInvokeChildren()
        {
            foreach (INode node in this.Children)
            {
                if (!Autodesk.AutoCAD.Internal.DebugUtil.Verify(node != null))
                    break;
                FireNodeModified(new NodeModifiedEventArgs(node, NodeModifiedEventArgs.EventId.SilentInvoke));
            }
        }

        /// <summary>
        /// Returns true unless the child is a point node holding a 3D point at which a
        /// non-interactive nested-entity pick finds nothing. An exception during the pick counts as
        /// a miss.
        /// </summary>
        protected bool EntSelWillHit(IInvokable ichild) // bool to indicate we can proceed
        {
            GetPointNode pointNode = null;

            if (ichild is GetPointNode)
                pointNode =  (GetPointNode)ichild;
            else
                return true;

            Object ptData = pointNode.Data;
            if( !(ptData is Geometry.Point3d ) )
                return true;

            Editor ed1 = Util.curDoc().Editor;
            PromptNestedEntityOptions promptent = new PromptNestedEntityOptions("");
            promptent.AllowNone = true;
            promptent.UseNonInteractivePickPoint = true;
            promptent.NonInteractivePickPoint = pointNode.RelativePoint;
            PromptNestedEntityResult dSelResult = null;
            try
            {
                dSelResult = ed1.GetNestedEntity(promptent);
                if (dSelResult.ObjectId != ObjectId.Null)
                    return true;
                return false;
            }
            catch
            {
                return false;
            }
        }

        protected override InvokeStatus InvokeImp()
        {
            InvokeStatus invStatus = CheckCanInvoke();
            if (invStatus != InvokeStatus.OK)
                return invStatus;

            Document doc = Util.curDoc();
            Editor ed = Autodesk.AutoCAD.Internal.DebugUtil.Verify(doc != null) ? doc.Editor : null;
            if (!Autodesk.AutoCAD.Internal.DebugUtil.Verify(ed != null))
                return InvokeStatus.Cancel;

            if (Paused)
                return InvokeInteractive();

            // Entity-select replays only the first child, after Util.ZoomForSelect has adjusted
            // the view; a point that would miss asks the error handler instead.
            if (IsEntSel)
            {
                if (!RecordedValidSelection)
                    return InvokeStatus.OK;
                IList<INode> ilist = this.Children;
                IInvokable ichild = ilist[0] as IInvokable;
                if (ichild == null)
                    return InvokeStatus.OK;

                Util.ZoomForSelect(this);

                if (EntSelWillHit(ichild))
                    return ichild.Invoke();
                return WannaContinue(ErrorType.UserCorrectable);
            }

            if (DoPlaybackInferredSelection())
                return InvokeStatus.OK;

            if (UsePlaybackPickfirst)
                return this.DoPlaybackPickfirst();

            // A selection recorded from pickfirst reuses whatever is implied now; with nothing
            // implied, Continue lets playback go on without it.
            if (UsedPickfirstAtRecordTime)
            {
                SelectionSet impliedset = Util.GetImplied();
                return
                    impliedset != null && impliedset.Count > 0
                    ? SetSelectionInternal(impliedset)
                    : InvokeStatus.Continue;
            }

            if (!RecordedValidSelection)
            { // if no valid selection is needed (eg: empty crossing)
                // then just call select again to clear existing implied selection
                CmdUtil.RunCommand("");
                return InvokeStatus.OK;
            }

            // Reset for each replay. The baseline is 1 when a selection prompt is already active,
            // so that prompt counts as the outer one.
            m_gotSS = false;
            int initialNesting = Util.IsSelectionActive ? 1 : 0;
            m_selectionNesting = initialNesting;
            // Each handler added here is removed in the finally block, even when a child fails or
            // throws.
            ed.PromptingForSelection += new PromptSelectionOptionsEventHandler(ed_PromptingForSelection);
            ed.PromptedForSelection += new PromptSelectionResultEventHandler(ed_PromptedForSelection);

            Autodesk.AutoCAD.Internal.PreviousInput.CommandLineMonitor m_monitor 
                = Autodesk.AutoCAD.Internal.PreviousInput.CommandLineMonitorServices.Instance().GetCommandLineMonitor(Util.curDoc());
            m_monitor.SelectOperation += new Autodesk.AutoCAD.Internal.PreviousInput.SelectOperationEventHandler(m_monitor_SelectOperation);

            // Automatic windowing is off while recorded input is replayed; the user's PICKAUTO
            // value is restored in the finally block.
            int autoPick = Convert.ToInt32(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("PICKAUTO"));
            Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("PICKAUTO", 0);
            try
            {
                IList<INode> ilist = this.Children;

                // Stops as soon as the outer selection prompt has closed, so leftover children are
                // not fed to whatever prompt comes next.
                for (int i = 0; i < ilist.Count && m_selectionNesting >= initialNesting; i++)
                {
                    IInvokable ichild = ilist[i] as IInvokable;
                    if (ichild != null)
                    {
                        // A trailing Enter is not replayed when the node is not single-pick and
                        // the monitor's LastNotifiedSSGetCount is 0.
                        if (i == ilist.Count-1 
                            && ichild is IGetInputNode 
                            && ((IGetInputNode)ichild).IsEnter 
                            && !SinglePick
                            && m_monitor.LastNotifiedSSGetCount == 0)
                        {
                            break;
                        }
                        InvokeStatus status = ichild.Invoke();
                        if (status != InvokeStatus.OK)
                            return status;
                    }
                }
            }
            finally
            {
                ed.PromptingForSelection -= new PromptSelectionOptionsEventHandler(ed_PromptingForSelection);
                ed.PromptedForSelection -= new PromptSelectionResultEventHandler(ed_PromptedForSelection);
                m_monitor.SelectOperation -= new Autodesk.AutoCAD.Internal.PreviousInput.SelectOperationEventHandler(m_monitor_SelectOperation);
                Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("PICKAUTO", autoPick);
            }

            // A single pick counts as success even when no set was reported.
            return m_gotSS || SinglePick
                ? InvokeStatus.OK // whole SelectObjectsNode succeeded
                : WannaContinue(ErrorType.UserCorrectable); // whole SelectObjectsNode failed
        }

        void ed_PromptingForSelection(object sender, PromptSelectionOptionsEventArgs e)
        {
            m_selectionNesting++;
        }

        /// <summary>
        /// Only the outer prompt's result is kept, and only the first one. For example, from 0:
        /// outer opens to 1, inner opens to 2, inner ends at 1 and is ignored, outer ends at 0 and
        /// its result is read.
        /// </summary>
        void ed_PromptedForSelection(object sender, PromptSelectionResultEventArgs e)
        {
            if (m_gotSS)
                return;
            m_selectionNesting--;
            if (m_selectionNesting > 0) // inner ssget - not interested
                return;
            m_gotSS = e.Result.Status == PromptStatus.OK && e.Result.Value != null && e.Result.Value.Count > 0;
        }

        void m_monitor_SelectOperation(object sender, Autodesk.AutoCAD.Internal.PreviousInput.SelectOperationEventArgs e)
        {

        }

        /// <summary>
        /// Interact starts interactive selection, OK becomes Continue, and any other status is
        /// returned unchanged.
        /// </summary>
        protected InvokeStatus WannaContinue(ErrorType errType)
        {
            InvokeStatus invStatus = ErrorHandler(errType, "");
            Editor ed = Util.curDoc().Editor;
            switch (invStatus)
            {
                case InvokeStatus.Interact:
                    return InvokeInteractive();

                case InvokeStatus.OK:
                    return InvokeStatus.Continue;

                default:
                    return invStatus;
            }
        }

        public override bool Visible
        {
            get
            {
                // Nodes recorded from pickfirst are hidden; others show while they are manual or
                // their recording is not yet completed.
                if (UsedPickfirstAtRecordTime)
                    return false;
                return IsManual || !m_recordingCompleted;
            }
        }

        internal bool IsManual
        {
            get { return m_SSGetIsManual; }
            set
            {
                if (m_SSGetIsManual == value)
                    return;
                m_SSGetIsManual = value;
                FireNodeModified();
            }
        }

        internal bool RecordedValidSelection
        {
            get { return m_recordedValidSelection; }
            set
            {
                // Completion is marked on every write, even when the value does not change.
                m_recordingCompleted = true;

                if (m_recordedValidSelection == value)
                    return;
                m_recordedValidSelection = value;
                FireNodeModified();
            }
        }

        /// <summary>
        /// Clears the implied selection, then watches point and corner picks so the macro remembers
        /// the last paused point. If a selection prompt is already active, it pauses repeatedly
        /// until that prompt ends, and a cancel aborts. Otherwise it prompts itself, and a failed
        /// or empty result sends null input and returns Cancel.
        /// </summary>
        protected override InvokeStatus InvokeInteractive()
        {
            if (!Autodesk.AutoCAD.Internal.DebugUtil.Verify(Util.curDoc() != null))
                return InvokeStatus.Cancel;
            Editor ed = Util.curDoc().Editor;
            ed.SetImpliedSelection((SelectionSet)null);
            try
            {
                ed.PromptedForPoint += new PromptPointResultEventHandler(ed_PromptedForPoint);
                ed.PromptedForCorner += new PromptPointResultEventHandler(ed_PromptedForCorner);
                PromptStatus prStatus;
                if (Util.IsSelectionActive)
                {
                    do
                    {
                        prStatus = CmdUtil.PauseForInput(this);
                        if (prStatus == PromptStatus.Cancel)
                            return InvokeStatus.Cancel;
                    }
                    while (Util.IsSelectionActive);
                    return InvokeStatus.OK;
                }
                else
                {
                    PromptSelectionResult dSelResult = ed.GetSelection();
                    if (dSelResult.Status != PromptStatus.OK || dSelResult.Value.Count == 0)
                    {
                        CmdUtil.RunCommand(null);
                        return InvokeStatus.Cancel;
                    }
                    return SetSelectionInternal(dSelResult.Value);
                }
            }
            finally
            {
                ed.PromptedForPoint -= new PromptPointResultEventHandler(ed_PromptedForPoint);
                ed.PromptedForCorner -= new PromptPointResultEventHandler(ed_PromptedForCorner);
            }        
        }

        void ed_PromptedForCorner(object sender, PromptPointResultEventArgs e)
        {
            ed_PromptedForPoint(sender, e);
        }

        void ed_PromptedForPoint(object sender, PromptPointResultEventArgs e)
        {
            if (e.Result.Status != PromptStatus.OK)
                return;
            // Since GetPointInput() was done, the last recorded record should be a GetPoint
            GetPointNode gpNode = Util.FindLastRecordedNode<GetPointNode>(this);
            // Walks back over point nodes whose data is not a 3D point to the nearest one that is.
            while (gpNode != null && !(gpNode.Data is Geometry.Point3d))
                gpNode = Util.FindPreviousSibling<GetPointNode>(gpNode);
            if (gpNode == null)
                return;
            MacroNode mNode = Util.FindParentNode<MacroNode>(this);
            if (!Autodesk.AutoCAD.Internal.DebugUtil.Verify(mNode != null))
                return;
            // Point and node are stored on the enclosing macro together, so they stay paired.
            mNode.LastPausedPoint = e.Result.Value;
            mNode.LastPausedPointNode = gpNode;
        }

        /// <summary>
        /// Feeds the set to the running command as input; unless single-pick, an empty input
        /// follows to end the selection prompt.
        /// </summary>
        protected virtual InvokeStatus SetSelectionInternal(SelectionSet sset)
        {
            if (!Autodesk.AutoCAD.Internal.DebugUtil.Verify(sset != null))
                return InvokeStatus.Cancel;
            Editor ed = Util.curDoc().Editor;
            CmdUtil.RunCommand(sset);
            if (!SinglePick)
                CmdUtil.RunCommand("");
            return InvokeStatus.OK;
        }

        public void SetInferredSelection(ObjectIdCollection sset)
        {
            // Clear the existing inferred set of offsets if we have one
            m_inferredSelectionOffsets.Clear();

            // If our implied selection is empty, no point in tracking it.
            if (sset == null || sset.Count == 0)
                return;

            // If the record command is disallowing inferred selection, just abort
            if (!m_allowInferredSelection)
                return;
            // If this is an instance of SelectObjectsNode itself that records a pickfirst
            // set (i.e., UsedPickfirstAtRecordTime is true), we don't want the inferred 
            // optimization.
            if (this is IPickfirstNode || !this.UsedPickfirstAtRecordTime)
            {
                // Get the document's MacroRecorder
                IDocumentData docData = Autodesk.AutoCAD.MacroRecorder.RecorderServices.Instance().GetDocumentData();
                // Without a document recorder nothing is computed, and the offsets stay cleared.
                if (docData == null)
                    return;

                Recorder recorder = docData.MacroRecorder as Recorder;
                if (recorder == null)
                    return;

                if (!Autodesk.AutoCAD.Internal.DebugUtil.Verify(recorder.IsRecording, "SetInferredSelection() should only be called while recording"))
                    return;

                try
                {                    
                    ObjectId start;                  
                    long startOffset = 0;
                    // Offsets are counted from the recorder's last entity, or from the first
                    // entity with a base of 1, matching how DoPlaybackInferredSelection walks
                    // them.
                    if (recorder.LastEntity.Value == 0)
                    {
                        start = Autodesk.AutoCAD.Internal.Utils.EntFirst();
                        startOffset = 1;
                    }
                    else
                    {
                        start = Util.curDb().GetObjectId(false, recorder.LastEntity, 0);
                    }
                    // This exception is caught below: the offsets are cleared and it is swallowed.
                    // Runtime errors with any other status are rethrown after the clear.
                    if (start.IsNull || !start.IsValid)
                        throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput);

                    foreach (ObjectId objId in sset)
                    {
                        long id = GetEntityOffset(start, objId) + startOffset;
                        // If we get an id of 0, we know that we aren't finding objId, so our implied selection
                        // must contain pastel entities.  In that case, we will not be able to reproduce this.
                        if (id == 0)
                        {
                            m_inferredSelectionOffsets.Clear();
                            return;
                        }
                        m_inferredSelectionOffsets.Add(id);
                    }
                }
                catch (Autodesk.AutoCAD.Runtime.Exception er)
                {
                    Autodesk.AutoCAD.Internal.DebugUtil.Assert(false, "Failed to compute entity offset for inferred selection");
                    m_inferredSelectionOffsets.Clear();                   
                    if (er.ErrorStatus != ErrorStatus.InvalidInput)                        
                        throw er;
                }
            }            
        }

        /// <summary>
        /// Counts EntNext steps from start to end. It gives up once the current handle passes end's
        /// handle or the chain ends, and returns 0 then, which is also the result when end equals
        /// start. For example, start E followed by A, B gives 2 for B.
        /// </summary>
        protected long GetEntityOffset(ObjectId start, ObjectId end)
        {
            long offset = 0;
            for (ObjectId cur=start; end.Handle.Value >= cur.Handle.Value; ++offset)
            {
                if (cur == end)
                    return offset;
                cur = Autodesk.AutoCAD.Internal.Utils.EntNext(cur, true);
                if (cur.IsNull || !cur.IsValid)
                    break;                
            }
            return 0;
        }

        protected Autodesk.AutoCAD.Internal.PreviousInput.CommandLineMonitor Monitor
        {
            get
            { 
                Document doc = Util.curDoc();
                if (doc == null)
                    return null;
                // Null when there is no current document.
                return Autodesk.AutoCAD.Internal.PreviousInput.CommandLineMonitorServices.Instance().GetCommandLineMonitor(doc);
            }
        }

        public override bool IsEditable
        {
            // Can't edit an SSGet node
            get { return false; }
        }

        public override void SetValue(object newValue)
        {
           
        }
    }
}
