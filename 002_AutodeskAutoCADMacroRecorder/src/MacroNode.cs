/*
 * Root node of a recorded macro: it holds the recording-time application version, the description
 * and the view and check options, and it runs the whole node tree when invoked. Before a run,
 * CanInvokeImp compares the recorded state with the current one for the version, the UCS and three
 * system variables. If they differ, it asks the user whether to go on with the current settings.
 * StateSetupImp captures the live state, pushes it on StatesStack and applies the recorded state,
 * except for those system variables and the UCS; StateCleanupImp suspends changed items and
 * restores the captured values. InvokeImp resets per-run data before and after the base invocation
 * and fires MacroCompleted on every exit.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Internal;
using Adac = Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using AcRx = Autodesk.AutoCAD.Runtime;
using System.Runtime.Serialization;

namespace Autodesk.AutoCAD.MacroRecorder
{
    // MacroNode is aggregate of whole node tree
    [StateProviders(typeof(MacroStatePrivider))]
    [Serializable]
    class MacroNode : CommonNode, IMacroNode
    {
        /// <summary>
        /// Not serialized; the deserialization constructor sets it again from the recorder
        /// services.
        /// </summary>
        [NonSerialized]
        internal IMacroManager m_owner;
        #region private data members
        /// <summary>
        /// Persisted through BagExchangeData under this same key, as are the description and the
        /// three flags below.
        /// </summary>
        private string m_QuadatorVersionAtRecordTime = "";
        private string m_macroDescription = "";
        protected Geometry.Point3d m_lastPausePoint;
        protected GetPointNode m_lastPausePointNode;
        protected BaseNode m_currentPlaybackNode; // Only used during the Play
        /// <summary>
        /// Shared by state setup, cleanup and the inconsistency prompt; StateSetupImp expects it
        /// empty and StateCleanupImp leaves it empty.
        /// </summary>
        private StatesStack m_statesStack = new StatesStack();
        private bool m_restoreViewAtInput = true;
        private bool m_restoreViewAfterPlayback = false;
        private bool m_checkInconsistency = true;
        /// <summary>
        /// Set only while InvokeImp runs, so InitialImplied returns null outside a run.
        /// </summary>
        private ImpliedSelectionSetState m_impliedSSState;
        private SerializableSlimView m_lastView;
        #region Inconsistency Checker
        /// <summary>
        /// Finds state items whose current value differs from the recorded one, limited to the
        /// version, the UCS and the TILEMODE, INSUNITS and CANNOSCALE system variables, with names
        /// compared case-insensitively.
        /// </summary>
        internal class ConsistencyChecker
        {
            private State m_state;
            List<IStateItem> m_inconsistentItems = new List<IStateItem>();

            internal ConsistencyChecker(State state)
            {
                m_state = state;
            }
            /// <summary>
            /// Each read reruns the check from scratch; InconsistentItems and
            /// InconsistentStringList only report the last run, so read Inconsistent first.
            /// </summary>
            internal bool Inconsistent
            {
                get
                {
                    Run();
                    return m_inconsistentItems.Count > 0;
                }
            }
            internal List<IStateItem> InconsistentItems { get { return m_inconsistentItems; } }
            /// <summary>
            /// Builds the names shown to the user, in the order of the last run: a localized line
            /// with the product name for the version, the literal "UCS", and the variable's own
            /// name for system variables. Its system variable tests repeat Run's, so the two must
            /// be edited together.
            /// </summary>
            internal List<string> InconsistentStringList
            {
                get
                {
                    List<string> strList = new List<string>();
                    foreach (IStateItem item in m_inconsistentItems)
                    {
                        if (item is VersionState)
                            strList.Add(string.Format(LocalResources.PRODUCT_VERSION, HostApplicationServices.Current.Product));
                        else if (item is UCSState)
                            strList.Add("UCS");
                        else if (item is SysvarState) { 
                            SysvarState sysvarState = item as SysvarState;
                            if (String.Compare(sysvarState.Sysvar, "TILEMODE", true) == 0 && sysvarState.HasChanged(StateFlag.Current, StateFlag.Recording))
                                strList.Add(sysvarState.Sysvar);
                            if (String.Compare(sysvarState.Sysvar, "INSUNITS", true) == 0 && sysvarState.HasChanged(StateFlag.Current, StateFlag.Recording))
                                strList.Add(sysvarState.Sysvar);
                            if (String.Compare(sysvarState.Sysvar, "CANNOSCALE", true) == 0 && sysvarState.HasChanged(StateFlag.Current, StateFlag.Recording))
                                strList.Add(sysvarState.Sysvar);
                        }
                    }
                    return strList;
                }
            }
            /// <summary>
            /// Clears the previous result first; a variable name can match at most one of the three
            /// tests, so each item is added once.
            /// </summary>
            private void Run()
            {
                m_inconsistentItems.Clear();
                foreach (IStateItem item in m_state)
                {
                    if (item is VersionState && item.HasChanged(StateFlag.Current, StateFlag.Recording))
                        m_inconsistentItems.Add(item);
                    else if (item is UCSState && item.HasChanged(StateFlag.Current, StateFlag.Recording))
                        m_inconsistentItems.Add(item);
                    else if (item is SysvarState)
                    {
                        SysvarState sysvarState = item as SysvarState;
                        if (String.Compare(sysvarState.Sysvar, "TILEMODE", true) == 0 && sysvarState.HasChanged(StateFlag.Current, StateFlag.Recording))
                            m_inconsistentItems.Add(item);
                        if (String.Compare(sysvarState.Sysvar, "INSUNITS", true) == 0 && sysvarState.HasChanged(StateFlag.Current, StateFlag.Recording))
                            m_inconsistentItems.Add(item);
                        if (String.Compare(sysvarState.Sysvar, "CANNOSCALE", true) == 0 && sysvarState.HasChanged(StateFlag.Current, StateFlag.Recording))
                            m_inconsistentItems.Add(item);
                    }
                }
            }

        }
        #endregion
        #endregion private data members
        #region constructors
        /// <summary>
        /// Records the running application's version and the active document's current view; the
        /// active document's editor is used directly, so one must be open.
        /// </summary>
        internal MacroNode(IMacroManager macros, string name)
        {
            m_owner = macros;
            m_QuadatorVersionAtRecordTime = Application.Version.ToString();
            m_currentPlaybackNode = null;
            m_lastView = new SerializableSlimView(Application.DocumentManager.MdiActiveDocument.Editor.GetCurrentView());
            Utils.ViewHasChanged();
        }
        internal MacroNode(ref INode macro)
            : base(ref macro)
        {
        }
        #region Serialization
        /// <summary>
        /// m_owner is not serialized, so it is reattached here to the recorder services' macro
        /// manager.
        /// </summary>
        protected MacroNode(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
            m_owner = RecorderServices.Instance().Macros;
        }
        #endregion

        #endregion constructors
        [NonSerialized]
        private Handle m_lastEntity;
        public void Dispose()
        {
        }
        /// <summary>
        /// True when the sibling after the node being played is pausable and marked paused.
        /// </summary>
        public bool IsCurrentNodePaused
        {
            get
            {
                return (CurrentPlaybackNode != null &&
                    (Util.FindNextSibling(CurrentPlaybackNode) is IPausable) &&
                    (Util.FindNextSibling(CurrentPlaybackNode) as IPausable).Paused);
            }
        }
        #region properties
        /// <summary>
        /// The name is kept on the owner's proxy for this macro, not on the node; with no owner or
        /// no proxy it is empty.
        /// </summary>
        public virtual string Name
        {
            get
            {
                if (!DebugUtil.Verify(m_owner != null))
                    return "";
                MacroProxy macroProxy = m_owner.GetProxy(this);
                if (macroProxy != null)
                    return macroProxy.Name;
                else
                    return "";
            }
        }
        public string RecordedApplicationVersion { get { return m_QuadatorVersionAtRecordTime; } }
        public string MacroDescription
        {
            get { return m_macroDescription; }
            // Each option setter fires NodeModified so listeners see the change.
            set { m_macroDescription = value; FireNodeModified(); }
        }
        public bool RestoreViewAtInput
        {
            get { return m_restoreViewAtInput; }
            set { m_restoreViewAtInput = value; FireNodeModified(); }
        }
        public bool RestoreViewAfterPlayback
        {
            get { return m_restoreViewAfterPlayback; }
            set { m_restoreViewAfterPlayback = value; FireNodeModified(); }
        }

        public bool CheckInconsistency
        {
            get { return m_checkInconsistency; }
            set { m_checkInconsistency = value; FireNodeModified(); }
        }
        public SelectionSet InitialImplied
        {
            get { return m_impliedSSState == null ? null : m_impliedSSState.OriginalValue; }
        }

        #endregion properties
        #region Persistence
        /// <summary>
        /// Saves or loads the version, the description and the three option flags by field name;
        /// stored macros are read back by these keys.
        /// </summary>
        protected override void BagExchangeData(bool bSave)
        {
            base.BagExchangeData(bSave);
            BagExchangeDataHelper<string>("m_QuadatorVersionAtRecordTime", ref m_QuadatorVersionAtRecordTime, bSave);
            BagExchangeDataHelper<string>("m_macroDescription", ref m_macroDescription, bSave);
            BagExchangeDataHelper<bool>("m_restoreViewAtInput", ref m_restoreViewAtInput, bSave);
            BagExchangeDataHelper<bool>("m_restoreViewAfterPlayback", ref m_restoreViewAfterPlayback, bSave);
            BagExchangeDataHelper<bool>("m_checkInconsistency", ref m_checkInconsistency, bSave);
        }        
        #endregion
        #region state
        protected override void StateSetupImp()
        {
            // Setup must start from an empty stack and leaves this macro's state as its only
            // entry.
            DebugUtil.Assert(StatesStack.Count == 0);
            // Captures the live values into the playback slot, so StateCleanupImp can restore them
            // afterwards.
            m_state.GetAt(StateFlag.Playback);
            StatesStack.Push(m_state);
            // The items skipped here are the ones ConsistencyChecker compares, apart from the
            // version, so playback runs with the current values for them.
            foreach (IStateItem item in m_state)
            {
                if (item is SysvarState && String.Compare((item as SysvarState).Sysvar, "TILEMODE", true) == 0)
                    continue; // Do not set tilemode in recording state
                if (item is SysvarState && String.Compare((item as SysvarState).Sysvar, "INSUNITS", true) == 0)
                    continue; // Do not set insunits in recording state
                if (item is SysvarState && String.Compare((item as SysvarState).Sysvar, "CANNOSCALE", true) == 0)
                    continue; // Do not set cannoscale in recording state
                if (item is UCSState)
                    continue; // Do not set ucs in recording state
                // Transition to recording state
                item.SetAs(StateFlag.Recording);
            }
        }
        protected override void StateCleanupImp()
        {
            // Items that differ from the recorded value are suspended: the view with false when
            // RestoreViewAfterPlayback is set, every other changed item with true.
            foreach (IStateItem item in m_state)
            {
                if (item.HasChanged(StateFlag.Current, StateFlag.Recording))
                {
					if (item is ViewState && RestoreViewAfterPlayback)
						StatesStack.SuspendState(item, false);
					else
						StatesStack.SuspendState(item, true);
                }
            }
            // Restores the values captured in setup, then pops the entry pushed there.
            m_state.SetAs(StateFlag.Playback);
            StatesStack.Pop();
            DebugUtil.Assert(StatesStack.Count == 0);
        }
        #endregion state
        #region Invokable
        protected override InvokeStatus InvokeImp()
        {
            try
            {
                // Checked inside the try, so on cancel the finally still resets the per-run data
                // and fires MacroCompleted.
                if (!CanInvoke)
                    return InvokeStatus.Cancel;
                LastPausedPoint = new Point3d();
                LastPausedPointNode = null;
                // LastEntity reports the handle of the last entity as it was before this run, and
                // the zero handle once the run is over.
                m_lastEntity = Utils.EntLast().Handle;
                // Captures the implied selection at the start, so InitialImplied can return it
                // while the run lasts.
                m_impliedSSState = new ImpliedSelectionSetState(null);
                m_impliedSSState.GetAt(StateFlag.Playback);
                InvokeStatus ret = base.InvokeImp();
                // A non-OK status from the tree is returned as it is; only a complete run reports
                // OK.
                if (ret != InvokeStatus.OK) return ret;
            }
            finally
            {
                LastPausedPoint = new Point3d();
                LastPausedPointNode = null;
                m_lastEntity = new Handle(0L);
                m_impliedSSState = null;
                // Runs on every exit path, including cancel and exceptions.
                FireNodeModified(new NodeModifiedEventArgs(this, NodeModifiedEventArgs.EventId.MacroCompleted));
            }
            return InvokeStatus.OK;
        }
        protected override bool CanInvokeImp
        {
            get
            {
                if (!base.CanInvokeImp)
                    return false; // this can be called internally
                if (m_checkInconsistency)
                {
                    ConsistencyChecker checker = new ConsistencyChecker(m_state);
                    if (checker.Inconsistent)
                    {
                        // Unless the user picks current settings, the macro does not run; with
                        // that choice each mismatched item is suspended on StatesStack.
                        if (RecorderServices.Instance().TaskDialogUtilities.Inconsistency(true, checker.InconsistentStringList) != TaskDialogUtil.InconsistencyChoice.UseCurrentSettings)
                            return false;
                        else
                        {
                            foreach (IStateItem item in checker.InconsistentItems)
                            {
                                StatesStack.SuspendState(item, true);
                            }
                        }
                    }
                }
                return true;
            }
        }
        #endregion Invokable
        internal StatesStack StatesStack { get { return m_statesStack; } }
        internal GetPointNode LastPausedPointNode
        {
            get { return m_lastPausePointNode; }
            set { m_lastPausePointNode = value; }
        }
        internal Point3d LastPausedPoint
        {
            get { return m_lastPausePoint; }
            set { m_lastPausePoint = value; }
        }
        internal SerializableSlimView LastView
        {
            get { return m_lastView; }
            set { m_lastView = value; }
        }
        public Handle LastEntity
        {
            get { return m_lastEntity; }
        }
        internal BaseNode CurrentPlaybackNode
        {
            get { return m_currentPlaybackNode; }
            set { m_currentPlaybackNode = value; }
        }
    }
}
