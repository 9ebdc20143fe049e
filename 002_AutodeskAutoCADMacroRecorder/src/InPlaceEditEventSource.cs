/*
 * Turns the end of an in-place text edit into a recorded node. Once enabled, it listens to the
 * in-place edit manager and, for an MText or DBText entity, builds the matching node and raises it
 * through FireRecordItem. Edits made under a property inspector node are skipped.
 */
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.Internal.Reactors;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using System;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;


namespace Autodesk.AutoCAD.MacroRecorder
{
	class InPlaceEditEventSource : EventSource
	{
		IPEEventManager m_inPlaceEdit = null;

		//
		// Public methods
		//
		public InPlaceEditEventSource()
		{
		}
	
		void m_inPlaceEdit_IPEWillStart(object sender, IPEEventArgs e)
		{
			IsDesirableEvent();
		}
		
        void m_inPlaceEdit_IPEEnded(object sender, IPEEventArgs e)
		{
			if (!IsDesirableEvent())
				return;

			INode node = Util.GetActiveNode();
			
			// Ignore if we're under a property inspector (node or we)
			// CTRL-2, open MTEXT, change a property, close p.i., _.undo, press _.redo
			if (node is IPropertyInspectorNode || Util.FindParentNode<IPropertyInspectorNode>(node) != null)
				return;
				
			RecordEventArgs recordEa = new RecordEventArgs();

			InPlaceEditNode newNode = null;
            // Only MText and DBText are handled; any other entity type throws instead of recording
            // a node.
            if (e.Entity is MText)
            {
                newNode = new InPlaceEditMTextNode(e);
            }
			else if (e.Entity is DBText)
			{
				newNode = new InPlaceEditTextNode(e);
			}
			else
				throw new ArgumentException("Unexpected type: " + e.Entity.GetType().FullName, "e.Entity");
				
			recordEa.Node = newNode;
			
			FireRecordItem(recordEa);
		}
		
		#region EventSource Members

		public override void EnableLowLevelMonitor()
		{
			// The manager instance is fetched once and kept until DisableLowLevelMonitor clears
			// it, which is why that method returns early on null.
			if (m_inPlaceEdit == null)
				m_inPlaceEdit = IPEEventManager.Instance();
				
			m_inPlaceEdit.IPEWillStart += new IPEEventHandler(m_inPlaceEdit_IPEWillStart);
			m_inPlaceEdit.IPEEnded += new IPEEventHandler(m_inPlaceEdit_IPEEnded);
		}

		public override void DisableLowLevelMonitor()
		{
			if (m_inPlaceEdit ==  null)
				return;
			
			// Removing a new delegate for the same handler detaches the one added earlier, because
			// delegates compare by target and method.
			m_inPlaceEdit.IPEWillStart -= new IPEEventHandler(m_inPlaceEdit_IPEWillStart);
			m_inPlaceEdit.IPEEnded -= new IPEEventHandler(m_inPlaceEdit_IPEEnded);
			m_inPlaceEdit = null;
		}
		
		#endregion
	}
}
