using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Internal.Reactors;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using System.Runtime.InteropServices;

namespace Autodesk.AutoCAD.MacroRecorder
{
    class OPMObjectFilterEventSource : EventSource
    {
        private OPMObjectFilterEventManager m_OPMObjectFilter;

        private Stack<OPMObjectFilterNode> m_objectFilterNodeStack = new Stack<OPMObjectFilterNode>();
        public Stack<RecordEventArgs> m_eaPropertyPalatte = new Stack<RecordEventArgs>();
        private Stack<RecordEventArgs> m_ea = new Stack<RecordEventArgs>();

        public OPMObjectFilterEventSource()
            : base()
        {
        }

        /// <summary>
        /// 
        /// Make sure Property Palette apprears by being able to catch all events.
        /// In order to do this we should treat each object filter 
        /// as a command node. When a new object filter takes action and there is an open
        /// command node of previous object filter then we should close previous
        /// command node and open a command node for the new object filter.
        /// </summary>
        void m_OPMObjectFilter_objectFilterChanged(object sender, OPMObjectFilterEventArgs e)
        {
            if (!IsDesirableEvent())
                return;
            INode node = Util.GetActiveNode();
            DebugUtil.Assert(node != null);
            if (node == null)
                return;
            //This node is the first one to be added to the Macro Node list when we open the Palette, 
            //so that it serves as a macro node in recording the object filter behavior
            if (node is IMacroNode)
            {
                RecordEventArgs eaPropertyPalatte = new RecordEventArgs();
                eaPropertyPalatte.Node = new PropertyPaletteNode();
                m_eaPropertyPalatte.Push(eaPropertyPalatte);
                FireRecordStart(eaPropertyPalatte);
            }

            //When a new object filter is selected, the old object filter should be saved, and removed from the Macro Node list
            if ((m_objectFilterNodeStack.Count != 0) && (m_ea.Count >= 1))
            {
                FireRecordEnd(m_ea.Pop());
                RemoveNode(m_objectFilterNodeStack.Pop(), false);
            }

            //A new node should be created and pushed into the stack that keeps track of the object filters
            RecordEventArgs ea = new RecordEventArgs();
            // An empty CLSID means no filter is set, so only the previous filter node is closed.
            if (e.EntityCLSID != Guid.Empty)
            {
                OPMObjectFilterNode newNode = new OPMObjectFilterNode(e.EntityCLSID, e.EntityName);
                ea.Node = newNode;
                m_objectFilterNodeStack.Push(newNode);
                m_ea.Push(ea);
                FireRecordStart(ea);
            }
        }

        /// <summary>
        /// Close the Object Filter node below PropertyPaletteNode when the Property Palette/ Quick Properties closes,
        /// by checking if the next node inside the Macro is a PropertyInspectorNode. 
        /// </summary>
        public override PeekEventStatus PeekEvent(IList<EventData> events)
        {
            int iTemp = 0;
            PropertyInspectorEventSource pie = null;
            // The close handling below runs only when no event in the batch comes from the
            // property inspector.
            foreach (EventData ea in events)
            {
                pie = ea.Sender as PropertyInspectorEventSource;
                if(pie != null)
                    break;
                iTemp++;
            }
            //There could be more than one event passed in the list, so that the check below makes sure that we do it onece and once only.
            if(iTemp == events.Count) 
            {
                INode node = Util.GetActiveNode();
                if((m_objectFilterNodeStack.Count != 0) && (node is IOPMObjectFilterNode))
                {
                    //When property palette closes, close the last open command node and the associated object filter node
                    if (m_ea.Count >= 1)
                    {
                        FireRecordEnd(m_ea.Pop());
                        DebugUtil.Assert(m_ea.Count == 0);
                    }
                    //When property palette closes, last node inside property palette should be removed from the Macro node list.
                    if (m_eaPropertyPalatte.Count >= 1)
                    {
                        FireRecordEnd(m_eaPropertyPalatte.Pop());
                        DebugUtil.Assert(m_eaPropertyPalatte.Count == 0);
                    }
                    //Remove Node after firing the end of command node event 
                    RemoveNode(m_objectFilterNodeStack.Pop(), true);
                }
                else if ((m_objectFilterNodeStack.Count == 0) && (node is IPropertyPaletteNode))
                {
                    //When we only show the property palette but without changing any object filter, last node inside property palette should be removed from the Macro node list.
                    if (m_eaPropertyPalatte.Count >= 1)
                    { 
                        FireRecordEnd(m_eaPropertyPalatte.Pop());
                        DebugUtil.Assert(m_eaPropertyPalatte.Count == 0);
                    }
                }
            }
            return base.PeekEvent(events);
        }

        /// <summary>
        /// Remove the node by tracing back to its parent and removing it from it. 
        /// This should happen when we close the property palette, which means that we filter from anything back to None.
        /// </summary>
        private void RemoveNode(INode node, bool bRecursive)
        {
            // the macro node itself is never removed
            if (node is IMacroNode)
                return;

            // Only empty nodes are removed, so a filter node that recorded something is kept.
            if ((node != null) && (node.Children.Count == 0))
            {
                INode parentNode = node.Parent;
                bool bValidParent = (parentNode is IPropertyPaletteNode) || (parentNode is IMacroNode);
                DebugUtil.Assert(bValidParent);
                if (!bValidParent)
                    return;

                if (parentNode != null && parentNode.Children.Count != 0)
                {
                    int index = parentNode.Children.IndexOf(node);
                    Util.print(LocalResources.REMOVE_OPM_NODE + "\n");
                    parentNode.Children.RemoveAt(index);
                }
                //If it comes from closing the property palette, it will keep removing the parent nodes until it reaches the bottom
                if(bRecursive == true)
                    RemoveNode(parentNode, bRecursive);
            }
        }

        public override void EnableLowLevelMonitor()
        {
            if (m_OPMObjectFilter == null)
            {
                m_OPMObjectFilter = OPMObjectFilterEventManager.Instance();
            }
            m_OPMObjectFilter.OPMObjectFilterChanged += new OPMObjectFilterEventHandler(m_OPMObjectFilter_objectFilterChanged);
        }
        public override void DisableLowLevelMonitor()
        {
            if (m_OPMObjectFilter == null)
                return;
            m_OPMObjectFilter.OPMObjectFilterChanged -= new OPMObjectFilterEventHandler(m_OPMObjectFilter_objectFilterChanged);
            m_OPMObjectFilter = null;
            m_objectFilterNodeStack.Clear();
            DebugUtil.Assert(m_ea.Count == 0);
            // Leftover args are dropped so that the next recording starts clean.
            if (m_ea.Count != 0)
            {
                m_ea.Clear();
            }
            DebugUtil.Assert(m_eaPropertyPalatte.Count == 0);
            if (m_eaPropertyPalatte.Count != 0)
            {
                m_eaPropertyPalatte.Clear();
            }
        }
    }
}
