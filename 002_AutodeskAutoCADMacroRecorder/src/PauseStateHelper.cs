/*
 * Changes drawing settings for the span of a user-input pause and puts them back on Dispose. The
 * constructor registers OSMODE, TEXTEVAL, DYNMODE and the view in its own State. Given a node, it
 * also applies the owning macro's playback values for the view, OSMODE and DYNMODE. CmdUtil holds
 * one of these in a using block around each pause.
 */
using System;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Internal.PreviousInput;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.MacroRecorder;
using AcApDoc = Autodesk.AutoCAD.ApplicationServices.Document;

namespace Autodesk.AutoCAD.MacroRecorder
{
    internal class PauseStateHelper : IDisposable
    {
        private bool mbRestoreMacroView;
        public PauseStateHelper()
            : this(null)
        {
        }
        private State mState = new State();
        public PauseStateHelper(INode node)
        {
            // system variables that need to be changed in order to allow interaction
            mState.Add(new SysvarState("OSMODE", (short)0, false));
            mState.Add(new SysvarState("TEXTEVAL", (short)1, false));
            mState.Add(new SysvarState("DYNMODE", Util.GetNegativeDynmode(), false));
            mState.Add(new ViewState(null, true));

            // Runs after all four items are registered and before any of them is restored.
            mState.GetAt(StateFlag.Playback);
            if (node != null)
            {
                // if the command being interuported had an explicit view at input of command set via nested VPOINT etc
                // leave it in effect
                MacroNode mn = Util.GetMacroNode(node) as MacroNode;
                if (DebugUtil.Verify(mn != null)
                 && DebugUtil.Verify(mn.State as State != null))
                {
                    State guard = mn.State as State;
                    mbRestoreMacroView = mn.RestoreViewAtInput;
                    // The view is taken from the macro only when the macro asks to restore its
                    // view at input. This flag also tells Dispose whether to put the view back.
                    if (mbRestoreMacroView)
                        guard.RestoreItem<ViewState>(StateFlag.Playback);
                    guard.RestoreItem("OSMODE", StateFlag.Playback);
                    guard.RestoreItem("DYNMODE", StateFlag.Playback);
                }
            }
            // TEXTEVAL is restored from the Recording slot whether or not a node was given.
            mState.RestoreItem("TEXTEVAL", StateFlag.Recording);
        }
        public void Dispose()
        {
            if (mbRestoreMacroView)
                mState.RestoreItem<ViewState>(StateFlag.Playback);
            mState.RestoreItem("OSMODE", StateFlag.Playback);
            mState.RestoreItem("DYNMODE", StateFlag.Playback);
            mState.RestoreItem("TEXTEVAL", StateFlag.Playback);
        }
    }
}
