/*
 * Pauses a running command for user input and unwinds nested commands in the current document. The
 * pause methods wrap their editor calls in a PauseStateHelper, so its settings apply only while
 * the user gives input, and they are put back when the using block ends, early returns included.
 * Every editor call goes through RunCommand.
 */
using System;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Internal.PreviousInput;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.ApplicationServices;
using AcApDoc = Autodesk.AutoCAD.ApplicationServices.Document;

namespace Autodesk.AutoCAD.MacroRecorder
{
    internal class CmdUtil
    {
        public static PromptStatus PauseWhileCommandIsInProgress(INode node, string cmdname)
        {
            if(!DebugUtil.Verify(!string.IsNullOrEmpty(cmdname)))
                throw new ArgumentException("cmdname");
            AcApDoc doc = Util.curDoc();
            if (!DebugUtil.Verify(doc != null))
                return PromptStatus.Error;
            // A command that is not running needs no pause, so OK is returned before any settings
            // are changed.
            if (!Utils.IsCommandActive(cmdname))
                return PromptStatus.OK;
            using (new PauseStateHelper(node))
            {
                while (Utils.IsCommandActive(cmdname))
                {
                    // One backslash item pauses for a single input. The loop checks again
                    // afterward because the command may still want more input.
                    PromptStatus ps = RunCommand("\\");
                    switch (ps)
                    {
                        // Returning from here still disposes the helper, so settings are restored
                        // before Error or Cancel reaches the caller.
                        case PromptStatus.Error:
                        case PromptStatus.Cancel:
                            return ps;
                        default:
                            break;
                    }
                }
            }
            return PromptStatus.OK;
        }
        public static PromptStatus PauseForInput(INode node)
        {
            if (string.IsNullOrEmpty(Util.CurrentCommand()))
                return PromptStatus.Error;
            PromptStatus result;

            // allow the user to provide input
            using (new PauseStateHelper(node))
            {
                result = RunCommand("\\");
            }
            return result;
        }
        public static PromptStatus RunCommand(params object[] items)
        {
            AcApDoc doc = Util.curDoc();
            // A missing document or editor gives Cancel here, while PauseWhileCommandIsInProgress
            // reports a missing document as Error.
            Editor ed = DebugUtil.Verify(doc != null) ? doc.Editor : null;
            if (!DebugUtil.Verify(ed != null))
                return PromptStatus.Cancel;
            return ed.RunCommand(items);
        }

        public static void CancelCommand(string cmdname)
        {
            if (Util.curDoc() == null)
                return;
            if (!DebugUtil.Verify(!string.IsNullOrEmpty(cmdname)))
                return;
            // This makes at most five passes, each one a RunCommand(null) call. No call is made
            // once the nesting depth is 1 or less or the named command is no longer active.
            for (int i = 0; i < 5; i++)
            {
                if (CommandLineMonitorServices.Instance().CommandNestedDepth() <= 1)
                    break;
                if (!Utils.IsCommandActive(cmdname))
                    break;
                RunCommand(null);
            }
        }
        public static void CancelCommand(INode node)
        {
            CancelCommand(Util.GetNodeCommandNameGlobal(node));
        }
        public static void CancelAllNestedCommands()
        {
            if (Util.curDoc() == null)
                return;
            for (int i = 0; i < 5; i++)
            {
                if (CommandLineMonitorServices.Instance().CommandNestedDepth() <= 1)
                    break;
                RunCommand(null);
            }
        }
    }
}
