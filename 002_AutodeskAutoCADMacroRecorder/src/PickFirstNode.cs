/*
 * Replays a recorded pickfirst selection. It tries, in order: interactive input when paused,
 * inferred selection from stored entity offsets, the macro's initial implied set, and replay of
 * the recorded inputs through ACMRSELECT, whose result becomes the implied selection.
 * InvokeChildren replays only the inputs after the last cancel-selection mode node. When that node
 * is the last child, InvokeChildren sets a flag that makes InvokeImp skip its check for a
 * resulting implied selection. The class also reports itself as a command node for ACMRSELECT.
 */
using System;
using System.Runtime.Serialization;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Interop;
using Autodesk.AutoCAD.Interop.Common;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.AutoCAD.MacroRecorder
{
    [Serializable]
    class PickFirstNode 
        : SelectObjectsNode
        , IPickfirstNode
        , ICommandNode
    {
        /// <summary>
        /// Set by InvokeChildren when the last child is a cancel-selection mode; cleared at the
        /// start of each InvokeImp.
        /// </summary>
        bool m_bIsCancelled;

        public PickFirstNode() 
        {
            m_bIsCancelled = false;
        }

        protected PickFirstNode(SerializationInfo info, StreamingContext context)
            : base(info, context) 
        {
            m_bIsCancelled = false;
        }

        public override bool Visible
        {
            // Hidden when there are no recorded inputs.
            get { return this.Children.Count > 0; }
        }

        protected override InvokeStatus InvokeImp()
        {
            InvokeStatus invStatus = CheckCanInvoke();
            if (invStatus != InvokeStatus.OK)
            {
                return invStatus;
            }

            invStatus = InvokeStatus.OK;

            m_bIsCancelled = false;

            if (Paused)
            {
                invStatus = InvokeInteractive();
                return invStatus;
            }

            // The first two shortcuts each end the invocation; only if both are unused are the
            // recorded inputs replayed.
            if (DoPlaybackInferredSelection())
                return InvokeStatus.OK;

            if (UsePlaybackPickfirst)
                return DoPlaybackPickfirst();

            // Without a valid recorded selection nothing is replayed and OK is returned.
            if (!RecordedValidSelection)
                return invStatus;

            Editor ed = Util.curDoc().Editor;
            // Starts ACMRSELECT so the recorded child inputs answer its selection prompt.
            CmdUtil.RunCommand("_." + kAcMrSelect);
            invStatus = InvokeChildren();
            
            switch(invStatus)
            {
                case InvokeStatus.Continue:
                    // Continue means the user chose to go on after an error, which counts as
                    // success here.
                    return InvokeStatus.OK;

                case InvokeStatus.OK:
                    // If ACMRSELECT is still prompting, an empty input ends the prompt; the
                    // command is then cancelled in any case.
                    if(Util.IsCurrentCommand(kAcMrSelect))
                        CmdUtil.RunCommand("");
                    CmdUtil.CancelCommand(kAcMrSelect);
                    // Unless replay ended on a cancel mode, a missing implied selection is a
                    // user-correctable error. Continue from the handler becomes OK, and any other
                    // status is returned.
                    if (m_bIsCancelled == false && ed.SelectImplied().Status != PromptStatus.OK)
                    {
                        invStatus = WannaContinue(ErrorType.UserCorrectable);
                        if (invStatus != InvokeStatus.Continue)
                            return invStatus;
                        else
                            return InvokeStatus.OK;
                    }
                    break;

                default:
                    break;
            }
            
            return invStatus;
        }
 
        /// <summary>
        /// Scans backward for the last cancel-selection mode node and replays only what follows it.
        /// For example, with children [p1, cancel, p2, p3] the cancel is at index 1, so p2 and p3
        /// are run. Without any cancel node, the base replay runs.
        /// </summary>
        protected override InvokeStatus InvokeChildren()
        {
            InvokeStatus invStatus = InvokeStatus.OK;
            for(int i=this.Children.Count-1; i >= 0; i--)
            {
                SelectObjectsModeNode omNode = this.Children[i] as SelectObjectsModeNode;
                if (omNode != null && omNode.IsCancelSelection)
                {
                    if (i == (this.Children.Count - 1))
                    {
                        m_bIsCancelled = true;
                        return invStatus; // last mode is already a cancel and no more implied sets
                    }

                    // Moves past the cancel node itself so that only the children after it are
                    // invoked.
                    i++; // to get it past cancelselectnode
                    while (i < this.Children.Count)
                    {
                        IInvokable childNode = this.Children[i] as IInvokable;
                        if (childNode != null)
                        {
                            invStatus = childNode.Invoke();
                            if (invStatus != InvokeStatus.OK)
                                return invStatus;
                        }
                        i++;
                    }
                    return invStatus;
                }
            }
        
            return base.InvokeChildren();
        }

        #region SelectObjectsNode overrides
        /// <summary>
        /// Unlike the base version, which feeds the set to the running command, this writes the
        /// set's ids straight into the implied selection.
        /// </summary>
        protected override InvokeStatus SetSelectionInternal(SelectionSet sset)
        {
            Editor ed = Util.curDoc().Editor;
            ed.SetImpliedSelection(sset.GetObjectIds());

            return InvokeStatus.OK;
        }
        #endregion

        #region ICommandNode Methods 
        /// <summary>
        /// The node reports ACMRSELECT for every command name, with version 0 and no flags.
        /// </summary>
        public string CommandNameLocal
        {
            get { return kAcMrSelect; }
        }

        public string CommandNameGlobal
        {
            get { return kAcMrSelect; }
        }

        public string CommandNameDisplay
        {
            get { return this.CommandNameLocal; }
        }

        public int CommandVersion
        {
            get { return 0; }
        }

        public CommandFlags CommandFlags
        {
            get { return 0; }
        }
		public ExtendedCommandFlags ExtendedCommandFlags
		{ 
			get { return ExtendedCommandFlags.None; }
		}
        public bool PlaybackInput
        {
            get { return true; }
        }
        #endregion
    }
}
