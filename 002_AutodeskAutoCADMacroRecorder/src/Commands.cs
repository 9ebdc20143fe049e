/*
 * Defines the AutoCAD commands the macro recorder runs. ACMRSELECT prompts for objects and makes
 * the picked set the implied (pickfirst) selection. ACMRRESELECT swaps a selection node inside a
 * saved macro for one freshly recorded into a temporary macro, then saves the edited macro.
 * ACMRBASEPOINT asks for a point and stores it in LASTPOINT. ReselectNode has to be set before
 * ACMRRESELECT runs, or that command does nothing; the command clears it again on every path
 * through its try block.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.MacroRecorder;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// Class that defines Macro Recorder Commands
    /// </summary>
    public class Commands
    {
        /// <summary>
        /// Node the next ACMRRESELECT will replace; null means no reselection is pending. Being
        /// static, one value is shared by every caller.
        /// </summary>
        static ISelectObjectsNode m_reselectNode = null;

        /// <summary>
        /// Returns null when there is no current document, when the prompt does not end with OK, or
        /// when the set is empty, so callers get either a non-empty set or null.
        /// </summary>
        public static SelectionSet selectObjectsWorker()
        {
			if (Util.curDoc() == null)
				return null;
            PromptSelectionOptions prompt = new PromptSelectionOptions();
            // Lets the user pick subentities as well as whole objects.
            prompt.AllowSubSelections = true;
            PromptSelectionResult dSelResult = Util.curDoc().Editor.GetSelection(prompt);
            if (dSelResult.Status != PromptStatus.OK || dSelResult.Value.Count == 0)
                return null;

            return dSelResult.Value;
        }

        [CommandMethod("ACMRSELECT")]
        public static void cmdSelect()
        {
            SelectionSet selPicked = selectObjectsWorker();
            // The picked set becomes the implied selection; PickFirstNode playback starts this
            // command and lets its recorded inputs answer the prompt.
            Util.curDoc().Editor.SetImpliedSelection(selPicked);
        }

        public static bool IsReselectionActive
        {
            get { return m_reselectNode != null; }
        }

        public static ISelectObjectsNode ReselectNode
        {
            get { return m_reselectNode; }
            set { m_reselectNode = value; }
        }

        [CommandMethod("ACMRRESELECT", CommandFlags.NoHistory)]
        public static void cmdReselect()
        {
            if (m_reselectNode == null)
                return;

            // Services and the current document's recorder; the temporary macro below is created
            // and recorded through them.
            IRecorderServices rServices = RecorderServices.Instance();
            IDocumentData docData = RecorderServices.Instance().GetDocumentData();
            IRecorder recorder = docData.MacroRecorder;

            IMacroNode tempNode = null;
            try
            {
                // The root of the node tree has to be a macro, because that macro is what gets
                // saved; if it is not, nothing is changed and the finally block still cleans up.
                IMacroNode macroOwner = Util.GetRootNode(m_reselectNode) as IMacroNode;
                if (!Autodesk.AutoCAD.Internal.DebugUtil.Verify(macroOwner != null))
                    return;
                // A throwaway macro receives the new recording so its selection node can be lifted
                // out; it is removed in the finally block.
                tempNode = rServices.Macros.CreateNewMacro();

                // Recording covers only the selection prompt, so the selection node should be the
                // temporary macro's only recorded content.
                recorder.StartRecording(tempNode);

                SelectionSet sset = selectObjectsWorker();
                recorder.StopRecording();
                // A cancelled or empty pick leaves the original node untouched in the macro.
                if (sset == null || sset.Count == 0)
                    return;
                ISelectObjectsNode sNode = Util.FindChildNode<ISelectObjectsNode>(tempNode, true);
                if (!Autodesk.AutoCAD.Internal.DebugUtil.Verify(sNode != null))
                    return;
                // When a PickFirstNode is being replaced, the recorded inputs are moved into a new
                // PickFirstNode so the replacement keeps pickfirst playback; otherwise the
                // recorded node is detached from the temporary macro and used as it is.
                if (m_reselectNode.GetType() == typeof(PickFirstNode))
                {
                    PickFirstNode pNode = new PickFirstNode();
                    int count = sNode.Children.Count;
                    // Children are taken from the front one at a time. A point node whose
                    // ReturnStatus is None ends the move and is dropped; it is expected to be the
                    // last child.
                    while (sNode.Children.Count > 0)
                    {
                        INode child = sNode.Children[0];
                        sNode.Children.RemoveAt(0);
                        if (child is SelectObjectsPointNode
                            && ((SelectObjectsPointNode)child).ReturnStatus == PromptStatus.None)
                        {
                            Autodesk.AutoCAD.Internal.DebugUtil.Assert(0 == sNode.Children.Count);
                            break;
                        }
                        pNode.Children.Add(child);
                    }
                    sNode = pNode;
                }
                else
                {
                    sNode.Parent.Children.Remove(sNode);
                }
                // Marking the selection valid also marks recording as completed (see the
                // RecordedValidSelection setter), so the replacement node is replayed rather than
                // skipped.
                SelectObjectsNode ssNode = sNode as SelectObjectsNode;
                if (ssNode != null)
                    ssNode.RecordedValidSelection = true;
                // Removing and inserting at the same index keeps the macro's step order. For
                // example, an old node at index 2 of its parent leaves the new node at index 2.
                int index = m_reselectNode.Parent.Children.IndexOf(m_reselectNode);
                INode parNode = m_reselectNode.Parent;
                parNode.Children.RemoveAt(index);
                parNode.Children.Insert(index, sNode);
                rServices.Macros.SaveMacro(macroOwner, SaveMacroFlag.Edit);
            }
            finally
            {
                // Runs on success, on early return and on exception, so no temporary macro is left
                // behind and the pending reselection is always cleared.
                if (tempNode != null)
                    rServices.Macros.RemoveMacro(tempNode.Name, true);
                m_reselectNode = null;
            }
        }

        [CommandMethod("ACMRBASEPOINT", CommandFlags.Modal)]
        public static void InvokeBasePoint()
        {
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            if (!Autodesk.AutoCAD.Internal.DebugUtil.Verify(doc != null))
                return;
            Editor ed = doc.Editor;
            PromptPointOptions ptOpts = new PromptPointOptions(LocalResources.SPECIFY_BASE_POINT);
            PromptPointResult ptResult;
            // Re-prompts on every status except OK and Cancel, so the command ends only with a
            // point or a cancel.
            do
            {
                ptResult = ed.GetPoint(ptOpts);
                if (ptResult.Status == PromptStatus.Cancel)
                    return;
            }
            while (ptResult.Status != PromptStatus.OK);
            
            Point3d pt = ptResult.Value;

            Autodesk.AutoCAD.Internal.DebugUtil.Verify(true);

            // Makes the picked point AutoCAD's last point, which later relative (@) input is
            // measured from.
            Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("LASTPOINT", ptResult.Value);            
        }
    }
 }
