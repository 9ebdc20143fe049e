/*
 * Base for the recorder's event sources. It counts how many of its three record events have
 * subscribers, turning the derived low-level monitor on when the first gets a handler and off when
 * the last loses all. Derived classes report through the Fire methods, which drop events from
 * another document, during preview recording or with no active node. Started nodes are kept in a
 * list so that an end with no node closes the latest one. A tool palette node parked in static
 * fields is replayed as an item once a macro node is active.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using Autodesk.AutoCAD.ApplicationServices;
using AcApDoc = Autodesk.AutoCAD.ApplicationServices.Document;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Internal.PreviousInput;
using Autodesk.AutoCAD.Internal;
using System.Xml.Serialization;
using System.Xml.Schema;
using Autodesk.Windows;
using Autodesk.AutoCAD.Internal.Interop;
using System.Windows;
using Autodesk.AutoCAD.Interop.Common;
using Autodesk.AutoCAD.EditorInput;
using SysDiagnostics = System.Diagnostics;
using AutocadUi = Autodesk.AutoCAD.Windows;
using Microsoft.Win32;

namespace Autodesk.AutoCAD.MacroRecorder
{
    public abstract class EventSource : IEventSource
    {
        // When the count goes up from zero, we need to Enable monitors.
        // When the count goes down to zero, we need to Disable them.
        protected int m_handlerRefCount = 0; //should only be modified from main thread

        //RecordEventHandler Support

        // Events as delegate chain (no public events).
        // Derived class uses m_EventName in place of EventName
        protected event RecordEventHandler m_RecordStart;
        protected event RecordEventHandler m_RecordEnd;
        protected event RecordEventHandler m_RecordItem;
        /// <summary>
        /// Holds nodes whose start was published and whose end has not been. The last entry is the
        /// default target of FireRecordEnd, and the list is cleared whenever monitoring turns on or
        /// off.
        /// </summary>
        protected List<INode> m_recordingNodesList = new List<INode>();
        /// <summary>
        /// These are static, so the pending flag and node are shared by every event source in every
        /// document.
        /// </summary>
        protected static bool m_delayedEvents = false;
        protected static INode m_delayedToolPaletteNode;

        // support for unhooking events when document is closed
        // this provides a mapping from the source >- LowLevel.COM stuff
        protected Document m_doc;

        // public interface
        public EventSource()
        {
            m_handlerRefCount = 0;
            m_doc = null;
        }
        /// <summary>
        /// Resets the subscriber count and binds the source to one document. IsDesirableEvent later
        /// rejects events whenever that document is not the current one.
        /// </summary>
        public void Initialize(Document doc)
        {
            m_handlerRefCount = 0;
            m_doc = doc;
        }

        #region private implementation for supporting public interfaces

        protected void addEventHandler(ref RecordEventHandler handlers, RecordEventHandler value)
        {
            bool bEvents = handlers != null;
            handlers += value;
            // The count moves only when a chain changes between empty and non-empty, so it counts
            // events with subscribers, not handlers. Example: a RecordStart handler makes it 1 and
            // enables the monitor, a RecordEnd handler makes it 2, and a second RecordStart
            // handler leaves it at 2.
            if (!bEvents && handlers != null)
                if (++m_handlerRefCount == 1)
                {
                    m_recordingNodesList.Clear();
                    EnableLowLevelMonitor();
                }
        }
        protected void removeEventHandler(ref RecordEventHandler handlers, RecordEventHandler value)
        {
            bool bEvents = handlers != null;
            handlers -= value;
            // The monitor is disabled only when the last non-empty chain becomes empty. Removing
            // from a chain that is already null changes nothing.
            if (bEvents && handlers == null)
                if (DebugUtil.Verify(m_handlerRefCount > 0))
                    if (--m_handlerRefCount == 0)
                    {
                        DisableLowLevelMonitor();
                        m_recordingNodesList.Clear();
                    }
        }
        public event RecordEventHandler RecordStart
        {
            add
            {
                addEventHandler(ref m_RecordStart, value);
            }
            remove
            {
                removeEventHandler(ref m_RecordStart, value);
            }
        }
        public event RecordEventHandler RecordEnd
        {
            add
            {
                addEventHandler(ref m_RecordEnd, value);
            }
            remove
            {
                removeEventHandler(ref m_RecordEnd, value);
            }
        }
        public event RecordEventHandler RecordItem
        {
            add
            {
                addEventHandler(ref m_RecordItem, value);
            }
            remove
            {
                removeEventHandler(ref m_RecordItem, value);
            }
        }

        protected virtual void FireRecordStart(RecordEventArgs ea)
        {
            if (!IsDesirableEvent(true))
                return;
            if (m_RecordStart != null)
            {
                // A node is pushed only when start has listeners. Without that, FireRecordEnd
                // finds an empty list and publishes no end.
                m_recordingNodesList.Add(ea.Node);
                m_RecordStart(this, ea);
            }
        }
        protected virtual void FireRecordEnd(RecordEventArgs ea)
        {
            if (!IsDesirableEvent(true))
                return;
            if (m_RecordEnd != null && (m_recordingNodesList.Count > 0))
            {                
                if (ea.Node == null)
                {
                    // A null node means the caller did not name the ending node, so the most
                    // recently started one is used.
                    ea.Node = m_recordingNodesList[m_recordingNodesList.Count-1];
                }
                if(ea.Node != null)
                {
                    // Remove node from "active" list to stop recording of any further commands in origin
                    Util.RemoveNodeFromList(m_recordingNodesList, ea.Node);
                    m_RecordEnd(this, ea);
                }
            }
            // Delayed events are retried after each accepted end, even when no end handler ran.
            if (m_delayedEvents)
            {
                recordDelayedEvents();
            }
        }
        protected virtual void FireRecordItem(RecordEventArgs ea)
        {
            if (!IsDesirableEvent(true))
                return;
            if (m_RecordItem != null)
                m_RecordItem(this, ea);
        }
        protected virtual void recordDelayedEvents()
        {
            // The flag is cleared first. If there is no active node, the flag stays cleared and
            // the parked node stays stored until something sets the flag again.
            m_delayedEvents = false;

            if (m_delayedToolPaletteNode != null)
            {
                INode recNode = Util.GetActiveNode();
                if (recNode == null)
                {
                    return;
                }
                // A non-macro active node sets the flag again, so each later end retries until a
                // macro node is active.
                if (!(recNode is IMacroNode))
                {
                    //Re-enable delayed so events will keep getting checked until the current macro is closed
                    m_delayedEvents = true;
                    return;
                }
                RecordEventArgs e = new RecordEventArgs();
                e.Node = m_delayedToolPaletteNode;
                FireRecordItem(e);
                m_delayedToolPaletteNode = null;
            }
        }

        #endregion

        public virtual string EventSourceId
        {
            get { return GetType().FullName; }
        }

        #region IEventSource Members

        public bool Enabled
        {
            get
            {
                throw new Exception("The method or operation is not implemented.");
            }
            set
            {
                throw new Exception("The method or operation is not implemented.");
            }
        }

        public virtual PeekEventStatus PeekEvent(IList<EventData> events)
        {
            // by default, continue to publish subsequent events
            return PeekEventStatus.Continue;
        }

        #endregion

        protected virtual bool IsDesirableEvent()
        {
            return IsDesirableEvent(false);
        }
        /// <summary>
        /// bWarn only controls the assertion for a foreign document. The active-node check runs
        /// through DebugUtil.Verify either way.
        /// </summary>
        private bool IsDesirableEvent(bool bWarn)
        {
            //the following static methods are not timing-safe.
            if (m_doc != Util.curDoc())
            {
                if (bWarn)
                    DebugUtil.Assert(false, "Attempting to record an event originating from another doc.\nUpdate EventSource:  " + GetType().Name);
                return false;
            }
            // while in preview (and we aren't just playing back, we are in preview),
            // ignore all events (to stop command recording in escape preview)
            if (LivePreview.IsPreviewRecording(m_doc))
                return false;
            if (!DebugUtil.Verify(Util.GetActiveNode() != null, "No node is active"))
                return false;
            return true;
        }

        #region low level monitors

        /// <summary>
        /// Called when the subscriber count goes from 0 to 1, and its pair is called when the count
        /// goes from 1 to 0. Derived classes hook and unhook their listeners here.
        /// </summary>
        public abstract void EnableLowLevelMonitor();
        public abstract void DisableLowLevelMonitor();
        #endregion
    }
}
