/*
 * Detects modal dialogs from Windows foreground events and records each one as a ModalDialogNode.
 * A WinEventHook limited to this process calls ModalDialogEventForeground, which classifies the
 * new foreground window from its own style bits and its owner's. It keeps m_windowStack of open
 * modal windows, calling ModalDialogWillAppear on each push and ModalDialogWillDismiss on each
 * pop. Nested dialogs, dialogs outside a command and dialogs opened while a macro node is active
 * only move a skip counter, so their appears and dismisses fire nothing. PeekEvent reports removal
 * while a dialog node is active, or, after a dialog replaced earlier recorded nodes, until a
 * command event ends.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Internal;
using System.Diagnostics;

namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// EventSource for monitoring modal dialogs
    /// </summary>
    class ModalDialogEventSource : EventSource, IDisposable
    {
        /// <summary>
        /// Created on enable; disposed and nulled on disable or Dispose.
        /// </summary>
        private AcMrDr.WinEventHook m_winEventHook;
        /// <summary>
        /// http://msdn.microsoft.com/en-us/library/ms633581.aspx
        /// </summary>
        [Flags]
        internal enum WinCmdFlag
        {
            GW_OWNER = 4
        }
        /// <summary>
        /// http://msdn.microsoft.com/en-us/library/ms632599.aspx
        /// </summary>
        [Flags]
        internal enum WinStyleIndex
        {
            GWL_STYLE = -16
        }
        /// <summary>
        /// http://msdn.microsoft.com/en-us/library/ms632600.aspx
        /// </summary>
        [Flags]
        internal enum WinStyle
        {
            None = 0,
            WS_CAPTION = 0x00C00000,
            WS_BORDER = 0x00800000,
            WS_MINIMIZEBOX = 0x00020000,
            WS_MAXIMIZEBOX = 0x00010000,
            WS_VISIBLE = 0x10000000,
            WS_DISABLED = 0x08000000
        }
        [DllImport("User32.dll")]
        private static extern Int32 GetWindowText(IntPtr hWnd, StringBuilder lpString, Int32 nMaxCount);
        [DllImport("User32.dll")]
        private static extern Int32 GetWindowTextLength(IntPtr hWnd);
        [DllImport("User32.dll")]
        private static extern Int64 GetWindowLong(IntPtr hWnd, int nIndex);
        [DllImport("User32.dll")]
        private static extern IntPtr GetWindow(IntPtr hWnd, UInt32 flags);
        /// <summary>
        /// Returns null, not an empty string, when the window has no text; the buffer is len + 1 to
        /// hold the terminating character.
        /// </summary>
        static string GetWindowText(IntPtr h)
        {
            Int32 len = GetWindowTextLength(h);
            if (len > 0)
            {
                StringBuilder sbText = new StringBuilder(len + 1);
                GetWindowText(h, sbText, len + 1);
                return sbText.ToString();
            }
            return null;
        }
        public enum DialogStatus : int
        {
            None = 0,
            Modal = 1,
        }
        /// <summary>
        /// Classification of the last foreground window examined; a new event with the same result
        /// is ignored unless a different window is now in front of a modal one.
        /// </summary>
        private DialogStatus m_dialogStatus;
        static bool isStyleSet(WinStyle styles, WinStyle style)
        {
            // All bits of style must be present; WS_CAPTION spans two bits, border and dialog
            // frame, so a window with only a border does not count as captioned.
            return ((styles & style) == style);
        }
        // For windows without title bar and client area, WinStyle.WS_BORDER is the only indicator
        // For windows with title bar, WinStyle.WS_CAPTION is the only indicator

        private List<IntPtr> m_windowStack;
        /// <summary>
        /// Set after a dialog replaced earlier recorded nodes; PeekEvent then reports removal until
        /// a command event ends.
        /// </summary>
        private bool m_canIgnoreNextNodes;

        public ModalDialogEventSource()
        {
            m_dialogStatus = DialogStatus.None;
            m_windowStack = new List<IntPtr>();
            m_canIgnoreNextNodes = false;
        }

        private void ModalDialogEventForeground(AcMrDr.WinEventHook sender, AcMrDr.WinEventHookArgs e)
        {
            if (e.eventType != AcMrDr.WinEventType.EVENT_SYSTEM_FOREGROUND)
                return;
            DialogStatus newStatus = m_dialogStatus;
            // The style value is cast straight to the flag enum; a zero result, as on failure,
            // makes the event be ignored.
            WinStyle styles = (WinStyle)GetWindowLong(e.hwnd, (int)WinStyleIndex.GWL_STYLE);
            if (styles == WinStyle.None)
                return;
            if (isStyleSet(styles, WinStyle.WS_BORDER) || isStyleSet(styles, WinStyle.WS_CAPTION))
            {
                if (!isStyleSet(styles, WinStyle.WS_MAXIMIZEBOX) && !isStyleSet(styles, WinStyle.WS_MINIMIZEBOX))
                {
                    // a bordered window without maximize/minimize button is modal
                    // when its owning window is disabled
                    IntPtr owner = GetWindow(e.hwnd, (uint)WinCmdFlag.GW_OWNER);
                    if (owner == IntPtr.Zero)
                        return;
                    WinStyle ownerStyle = (WinStyle)GetWindowLong(owner, (int)WinStyleIndex.GWL_STYLE);
                    if (ownerStyle == WinStyle.None)
                        return;
                    // Example: a foreground window with WS_CAPTION and no minimize or maximize
                    // box, whose owner has both WS_VISIBLE and WS_DISABLED, is classed Modal.
                    if (isStyleSet(ownerStyle, WinStyle.WS_VISIBLE) && isStyleSet(ownerStyle, WinStyle.WS_DISABLED))
                        newStatus = DialogStatus.Modal;
                    else
                        newStatus = DialogStatus.None;
                }
                else
                {
                    // if we have maximize/minimize button and border then it is non-modal 
                    // dialog or else main window
                    newStatus = DialogStatus.None;
                }
            }
            else
            {
                newStatus = DialogStatus.None;
            }
            // Topmost tracked modal window, or zero when none is tracked.
            IntPtr currentHwnd = (m_windowStack.Count > 0) ? m_windowStack[m_windowStack.Count - 1] : IntPtr.Zero;
            if (newStatus == m_dialogStatus)
            {
                // if DialogStatus.None we just ignore any event that does not change state
                // we're tracking. So,
                if (m_dialogStatus == DialogStatus.None)
                    return;
                // new window should be on top level
                else if (e.hwnd == currentHwnd)
                    return;
            }
            m_dialogStatus = newStatus;
            if (newStatus == DialogStatus.Modal)
            {
                // If the window is already tracked, everything above it is dismissed, newest
                // first. Example: the stack is [A, B, C] and A returns to the front, so C and then
                // B get a dismiss and the stack ends as [A].
                int modalWindowLoc = m_windowStack.IndexOf(e.hwnd);
                if (modalWindowLoc >= 0)
                {
                   // a known modal window came back to the foreground, its child windows are gone
                   for (int i = m_windowStack.Count - 1; i > modalWindowLoc; --i)
                    {
                        ModalDialogWillDismiss(e);
                        m_windowStack.RemoveAt(i);
                    }
                }
                else 
                {
                    // new modal dialog
                    m_windowStack.Add(e.hwnd);
                    ModalDialogWillAppear(e);
                }
            }
            else
            {
                // Any foreground window that is not modal closes every tracked dialog, with one
                // dismiss per entry.
                while (m_windowStack.Count > 0)
                {
                    ModalDialogWillDismiss(e);
                    int lastWindowIndex = m_windowStack.Count - 1;
                    m_windowStack.RemoveAt(lastWindowIndex); // not checking bound since we already checked
                }
            }
        }
        /// <summary>
        /// Counts appear calls that fired nothing and are still open, so the matching dismiss calls
        /// fire nothing either; while it is above zero, each further appear is counted too.
        /// </summary>
        int m_nModalDialogSkipCount = 0;

        private void ModalDialogWillAppear(AcMrDr.WinEventHookArgs e)
        {
            if (!IsDesirableEvent())
                return;
            // if there is already skip count we need to increase count alone and skip it
            if (m_nModalDialogSkipCount > 0)
            {
                ++m_nModalDialogSkipCount;
                return;
            }
            // Dialogs shown while the macro task dialog is displayed, nested dialogs and dialogs
            // opened with no active command are not recorded; the last case also clears
            // m_canIgnoreNextNodes.
            bool bNoCommandActive = (Convert.ToInt32(Application.GetSystemVariable("CMDACTIVE")) == 0);
            if (RecorderServices.Instance().TaskDialogUtilities.IsDisplayMacroTaskDialog ||
                m_windowStack.Count > 1 /* checking if not top-level dialog */ ||
                bNoCommandActive)
            {
                ++m_nModalDialogSkipCount;
                if (bNoCommandActive)
                    m_canIgnoreNextNodes = false;
                return;
            }
            if (Util.GetActiveNode(Util.curDoc()) is IMacroNode)
            {
                ++m_nModalDialogSkipCount;
                return;
            }

            RecordEventArgs ea = new RecordEventArgs();
            string title = GetWindowText(e.hwnd);
            if (title == null)
                title = "";
            ModalDialogNode newNode = new ModalDialogNode(title);
            ea.Node = newNode;
            // The start event opens the dialog node, which is expected to land beside its siblings
            // and not inside another dialog node.
            FireRecordStart(ea);
            DebugUtil.Assert(!(ea.Node.Parent is IModalDialogNode));
            // Looks for an earlier dialog among the new node's previous siblings; if there is
            // none, recording goes on as usual.
            INode lastDialogNode = Util.FindPreviousSibling<IModalDialogNode>(newNode);
            if (lastDialogNode == null)
                return;
            // if there is no command line node since the last dialog we will not treat this as special case
            bool bHaveEditCommandNode = false;
            // Walks the siblings from the earlier dialog towards the new one, looking for a
            // command line node between them.
            for (INode node = lastDialogNode; node != null && node != newNode; node = Util.FindNextSibling(node))
            {
                if (node is ICommandLineNode)
                {
                    bHaveEditCommandNode = true;
                    break;
                }
            }
            if (!bHaveEditCommandNode)
                return;
            INode parentNode = newNode.Parent;
            // remove nodes after the last dialog up to and including the new node
            int index = parentNode.Children.IndexOf(lastDialogNode) + 1;
            bool bRemovedNewNode = false;
            while (!bRemovedNewNode)
            {
                bRemovedNewNode = (parentNode.Children[index] == newNode);
                Util.print("\n"+LocalResources.REMOVE_DIALOG);
                parentNode.Children.RemoveAt(index);
            }
            // After the removal, PeekEvent reports events as removed until the current command
            // ends.
            m_canIgnoreNextNodes = true;
        }

        /// <summary>
        /// A dismiss matched by a skipped appear only lowers the count.
        /// </summary>
        private void ModalDialogWillDismiss(AcMrDr.WinEventHookArgs e)
        {
            if (!IsDesirableEvent())
                return;
            // when we have skipped nested modal dialogs we just decrease the count
            if (m_nModalDialogSkipCount > 0)
            {
                --m_nModalDialogSkipCount;
                return;
            }
            // ModalDialog has one node only that is begin-end
            RecordEventArgs ea = new RecordEventArgs();
            // The end event carries no node.
            ea.Node = null;
            FireRecordEnd(ea);
        }

        /// <summary>
        /// Without the ignore flag, the status is EventRemoved whenever the active node is a dialog
        /// node, otherwise the base result. With the flag, a command line event or a command-node
        /// event from MacroCommandInputEventSource ends the scan and falls through to the base,
        /// clearing the flag if it is an EventEnd; any other event first seen returns EventRemoved.
        /// The list itself is not changed here.
        /// </summary>
        public override PeekEventStatus PeekEvent(IList<EventData> events)
        {
            foreach (EventData ea in events)
            {
                if (!m_canIgnoreNextNodes)
                {
                    // do not create any node inside dialog
                    if (!(Util.GetActiveNode(Util.curDoc()) is IModalDialogNode))
                        continue;
                    return PeekEventStatus.EventRemoved;
                }
                if (ea.Sender is CommandLineEventSource || ((ea.Sender is MacroCommandInputEventSource) && (ea.Args.Node is ICommandNode)))
                {
                    // command related event, stop ignoring once the command ends
                    if (ea.EventType == RecordEventType.EventEnd)
                        m_canIgnoreNextNodes = false;
                    break;
                }
                return PeekEventStatus.EventRemoved;
            }

            return base.PeekEvent(events);
        }

        /// <summary>
        /// Re-enabling reuses an existing hook; the handler is attached for foreground events of
        /// this process only.
        /// </summary>
        public override void EnableLowLevelMonitor()
        {
            // we're only recording top-level window
            if (m_winEventHook == null)
            {
                m_winEventHook = new AcMrDr.WinEventHook();
                m_winEventHook.ProcId = Process.GetCurrentProcess().Id;
            }
            m_winEventHook.AttachHandler(new AcMrDr.WinEventHook.WinEvent(ModalDialogEventForeground), AcMrDr.WinEventType.EVENT_SYSTEM_FOREGROUND, true);
            m_winEventHook.Enabled = true;
        }
        /// <summary>
        /// Detaches and disposes the hook and resets the stack, status and skip count, so a later
        /// enable starts with no dialog tracked.
        /// </summary>
        public override void DisableLowLevelMonitor()
        {
            if (m_winEventHook == null)
                return;
            m_winEventHook.AttachHandler(new AcMrDr.WinEventHook.WinEvent(ModalDialogEventForeground), AcMrDr.WinEventType.EVENT_SYSTEM_FOREGROUND, false);
            m_winEventHook.Enabled = false;
            m_winEventHook.Dispose();
            m_winEventHook = null;
            m_dialogStatus = DialogStatus.None;
            m_windowStack.Clear();
            m_nModalDialogSkipCount = 0;
        }
        /// <summary>
        /// Guarded, so a second call does nothing.
        /// </summary>
        public void Dispose()
        {
            if (disposed)
                return;
            disposed = true;
            if (m_winEventHook != null)
            {
                m_winEventHook.Dispose();
                m_winEventHook = null;
            }
        }

        private bool disposed = false;
    }
}
