using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace AcMrDr
{
    /// <summary>
    /// Win32 event ids that SetWinEventHook reports (winuser.h).
    /// </summary>
    public enum WinEventType : uint
    {
        EVENT_SYSTEM_FOREGROUND = 0x0003,
        EVENT_SYSTEM_DIALOGSTART = 0x0010,
        EVENT_SYSTEM_DIALOGEND = 0x0011,
        EVENT_OBJECT_CREATE = 0x8000,
        EVENT_OBJECT_DESTROY = 0x8001
    }

    /// <summary>
    /// The arguments of one WinEventProc call.
    /// </summary>
    public class WinEventHookArgs : EventArgs
    {
        public WinEventType eventType;
        public IntPtr hwnd;
        public int idObject;
        public int idChild;
        public uint dwEventThread;
        public uint dwmsEventTime;
    }

    /// <summary>
    /// Out-of-context Win32 event hook (SetWinEventHook) limited to one process. Handlers are
    /// attached per event type; while Enabled, one hook is installed for each attached type.
    /// Where user32 does not exist (Mono on Linux) enabling leaves the hook off, so no event ever
    /// arrives.
    /// </summary>
    public class WinEventHook : IDisposable
    {
        public delegate void WinEvent(WinEventHook sender, WinEventHookArgs e);

        private delegate void WinEventProc(IntPtr hWinEventHook, uint eventType, IntPtr hwnd,
            int idObject, int idChild, uint dwEventThread, uint dwmsEventTime);

        private const uint WINEVENT_OUTOFCONTEXT = 0x0000;
        private const uint WINEVENT_SKIPOWNTHREAD = 0x0001;

        [DllImport("User32.dll")]
        private static extern IntPtr SetWinEventHook(uint eventMin, uint eventMax, IntPtr hmodWinEventProc,
            WinEventProc lpfnWinEventProc, uint idProcess, uint idThread, uint dwFlags);
        [DllImport("User32.dll")]
        private static extern bool UnhookWinEvent(IntPtr hWinEventHook);

        private Dictionary<WinEventType, WinEvent> m_handlers = new Dictionary<WinEventType, WinEvent>();
        private Dictionary<WinEventType, IntPtr> m_hooks = new Dictionary<WinEventType, IntPtr>();
        // Kept in a field so the collector does not free the callback while Windows holds it.
        private WinEventProc m_proc;
        private bool m_enabled;
        private int m_procId;

        public WinEventHook()
        {
            m_proc = new WinEventProc(OnWinEvent);
        }

        /// <summary>
        /// Process whose events are reported; 0 means all processes.
        /// </summary>
        public int ProcId
        {
            get { return m_procId; }
            set { m_procId = value; }
        }

        /// <summary>
        /// Adds (attach true) or removes a handler for one event type. A change while enabled
        /// installs or removes that type's hook at once.
        /// </summary>
        public void AttachHandler(WinEvent handler, WinEventType eventType, bool attach)
        {
            WinEvent current;
            m_handlers.TryGetValue(eventType, out current);
            current = attach ? (WinEvent)Delegate.Combine(current, handler) : (WinEvent)Delegate.Remove(current, handler);
            if (current == null)
            {
                m_handlers.Remove(eventType);
                if (m_enabled)
                    Unhook(eventType);
            }
            else
            {
                m_handlers[eventType] = current;
                if (m_enabled)
                    Hook(eventType);
            }
        }

        public bool Enabled
        {
            get { return m_enabled; }
            set
            {
                if (m_enabled == value)
                    return;
                m_enabled = value;
                foreach (WinEventType t in new List<WinEventType>(m_handlers.Keys))
                {
                    if (value)
                        Hook(t);
                    else
                        Unhook(t);
                }
            }
        }

        private void Hook(WinEventType t)
        {
            if (m_hooks.ContainsKey(t))
                return;
            IntPtr h;
            try
            {
                h = SetWinEventHook((uint)t, (uint)t, IntPtr.Zero, m_proc, (uint)m_procId, 0,
                    WINEVENT_OUTOFCONTEXT | WINEVENT_SKIPOWNTHREAD);
            }
            catch (DllNotFoundException)
            {
                return; // no user32 here: the hook stays off
            }
            catch (EntryPointNotFoundException)
            {
                return;
            }
            if (h != IntPtr.Zero)
                m_hooks[t] = h;
        }

        private void Unhook(WinEventType t)
        {
            IntPtr h;
            if (!m_hooks.TryGetValue(t, out h))
                return;
            m_hooks.Remove(t);
            UnhookWinEvent(h);
        }

        private void OnWinEvent(IntPtr hWinEventHook, uint eventType, IntPtr hwnd,
            int idObject, int idChild, uint dwEventThread, uint dwmsEventTime)
        {
            WinEvent handler;
            if (!m_handlers.TryGetValue((WinEventType)eventType, out handler) || handler == null)
                return;
            WinEventHookArgs e = new WinEventHookArgs();
            e.eventType = (WinEventType)eventType;
            e.hwnd = hwnd;
            e.idObject = idObject;
            e.idChild = idChild;
            e.dwEventThread = dwEventThread;
            e.dwmsEventTime = dwmsEventTime;
            handler(this, e);
        }

        public void Dispose()
        {
            Enabled = false;
            m_handlers.Clear();
        }
    }
}
