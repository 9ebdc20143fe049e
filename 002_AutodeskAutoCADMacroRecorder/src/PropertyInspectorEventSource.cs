using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Internal.PropertyInspector;
using Autodesk.AutoCAD.Internal;

using System;
using System.Runtime.InteropServices;
using System.Collections.Generic;

namespace Autodesk.AutoCAD.MacroRecorder {
    /// <summary>
    /// Turns property palette and quick-properties events into record start, item and end steps.
    /// </summary>
    class PropertyInspectorEventSource : EventSource {
        #region Win32 APIS
        [System.Runtime.InteropServices.DllImport("User32.dll", EntryPoint = "GetParent")]
        static extern IntPtr GetParent(IntPtr hWnd);
        #endregion

        PropertyInspectorEventManager m_propertyInspector = null;
        private Stack<IPropertyInspectorNode> m_nodeStack
                            = new Stack<IPropertyInspectorNode>();

        // when a zeroselection happens outside the palette itme, we want add the palette
        // item immediately rather than wait for commit event
        PickFirstNode m_pickFirstNode;
        /// <summary>
        /// Holds the open PropertyPaletteNode start event; PeekEvent or DisableLowLevelMonitor ends
        /// or drops it.
        /// </summary>
        Stack<RecordEventArgs> m_ea = new Stack<RecordEventArgs>();


        /// <summary>
        /// True only when the window is the properties palette or inside the quick-properties
        /// window chain; a zero handle is false.
        /// </summary>
        bool CheckParent(  IntPtr hwndParent ) {
           
            if( hwndParent == IntPtr.Zero ) {
                return false;
            }
            if( hwndParent == Autodesk.AutoCAD.Internal.Utils.GetOpmWindow() ) {
                return true;
            }
            IntPtr parent = Autodesk.AutoCAD.Internal.Utils.GetQpWindow();
            // Climbs from the quick-properties window through its parents, comparing each to
            // hwndParent.
            while( parent != IntPtr.Zero ) {
                if( hwndParent == parent) {
                    return true;
                }
                parent = GetParent( parent );
            }   
            return false;
        }

        void m_propertyInspector_propertyWillChange( 
                            object sender, 
                            PropertyInspectorEventArgs e) {
            if( !IsDesirableEvent() ) return;
            // The result is ignored, so this handler records nothing.
            CheckParent( e.ParentWindow );


        }

        void m_propertyInspector_propertyChanged( 
                                object sender, 
                                PropertyInspectorEventArgs e) {
            if( !IsDesirableEvent() ) return;
            if( !CheckParent( e.ParentWindow ) ) {
                return;
            }

            // create PropertyPaletteNode for this property change
            // all the command/property changes within the PPDialog would
            // be record to this PPNode, when aconSoInvoked come in the commit
            // of PPNode happens, and a null PaletteSet would be created ( so do the
            // the widget creation (non-modal, PaletteSet,.....)

            // there are two scenarios:
            // 1) everything happens within the property Ditionary modeless
            //    palette dialog, this is a very restrictive modeless dialog
            //    where user is not allowed to leave the palette dialog until
            //    they finished all the editing within the palette dialog.
            //    If user started to do anything outside the palette dialog
            //    any action would automatically close the palette dialog
            //  
            // this  scenario would be covered by CreatePropertyPalateNode.

            // 2) Everything can be in the palette dialog and can also happen 
            //    outside the dialog, for example: user could open the
            //    tilemode dialog which goes beyond the scope of the dictionary
            //    modeless dialog scenario one, must not be conflict with 
            //    scenario 1.
            //  
            CreatePropertyPalatteNode();

            // a property dialog is still active; its value is recorded
            // when that dialog is dismissed
            if( Util.GetActiveNode() is IPropertyInspectorNode ) { 
                return;
            }


            RecordEventArgs ea = new RecordEventArgs();
            PropertyInspectorNode node = new PropertyInspectorNode(
                                                                e.Property,
                                                                e.Value);
            // A change with no value is dropped, but the palette node opened above stays open.
            if( node.Value  == null ) return;
            ea.Node = node;
            FireRecordItem(ea);
        }
        void m_propertyInspector_propertyDialogInvoked(
                                        object sender,
                                        PropertyInspectorEventArgs e) {
            if( !IsDesirableEvent() ) return;
            if( !CheckParent( e.ParentWindow ) ) {
                return;
            }
            CreatePropertyPalatteNode();

            RecordEventArgs ea = new RecordEventArgs();
            PropertyInspectorNode node = new PropertyInspectorNode( e.Property, 
                                                                    e.Value,
                                                                    e.OPMModeFlag);
            ea.Node = node;
            // Pushed so the matching dismissed event can pop it and close this recording step.
            m_nodeStack.Push(node);
            FireRecordStart(ea); 
        }
        void m_propertyInspector_propertyDialogDismissed( 
                                object sender, 
                                PropertyInspectorEventArgs e) {
            if( !IsDesirableEvent() ) return;
            if( !CheckParent( e.ParentWindow ) ) {
                return;
            }

            // A dismiss with no matching invoke is ignored.
            if( m_nodeStack.Count == 0 ) {
                //Should not get this event unless something bad happened.
                return;
            }

            PropertyInspectorNode node = m_nodeStack.Pop() as PropertyInspectorNode;

            DebugUtil.Assert( node != null );
            if( node == null ) {
                throw new System.InvalidOperationException( 
                            "No match property inspector dialog node found."); 
            }

            node.Value = e.Value;
            // e.Value must not be null here or ToString throws.
            node.ValueAsString = e.Value.ToString();

            RecordEventArgs ea = new RecordEventArgs();
            ea.Node = node;
            FireRecordEnd(ea); 
        }



        public override PeekEventStatus PeekEvent(IList<EventData> events) {
            if( m_ea.Count == 0 ) {
                return base.PeekEvent( events );
            }

            // skip the currect sender, if there is event fired after
            // then current one is finished, we need end record current
            // paltte item at current point because  following propertychange event
            // might not within current Property
            int i = 0;
            // Finds the first event sent by this source or the object filter source; the index
            // equals the count when there is none.
            foreach( EventData ed in events ) {
                if( ed.Sender is PropertyInspectorEventSource
                    || ed.Sender is OPMObjectFilterEventSource ) {
                    break;
                }
                i++;
            }
            // If such a sender is queued, the palette node stays open because more property events
            // will follow.
            if( i != events.Count ) {
                return base.PeekEvent( events );
            }
            
            // we are the current active event, let see any event active after 
            // us wanted to record
            INode node = Util.GetActiveNode();
            // No later property events, so the palette node is closed now, which keeps later
            // actions out of it.
            if( node is IPropertyPaletteNode && m_ea.Count >= 1 ) {
                // end record active PPODNode becasue no active event after us
                FireRecordEnd(m_ea.Pop());
                DebugUtil.Assert( m_ea.Count == 0);
            } 
            return base.PeekEvent( events );
        }


        void CreatePropertyPalatteNode() {
            INode node = Util.GetActiveNode();
            DebugUtil.Assert( node != null );
            if( node == null ) {
                return;
            }
            // Opens a palette node only when recording sits at macro level; otherwise an existing
            // palette node is reused.
            if( node is IMacroNode ) {

                // An implied selection that is not OK counts as zero selection, and then no
                // pickfirst node is kept.
                bool bZeroSelection = 
                                Util.curDoc().Editor.SelectImplied().Status 
                                            == PromptStatus.OK ? false : true; 
                
                PickFirstNode pickfirst  = 
                                (PickFirstNode)Util.FindLastRecordedNode <IPickfirstNode> (node);
                RecordEventArgs ea = new RecordEventArgs();
                PropertyPaletteNode pIN = new PropertyPaletteNode();
                ea.Node = pIN;
                m_ea.Push(ea);
                    FireRecordStart(ea);
 
                pIN.IsZeroSelection = bZeroSelection;
                m_pickFirstNode = bZeroSelection ? null : pickfirst;
            }
        }
        
        public override void EnableLowLevelMonitor() {
            if( m_propertyInspector == null ) {
                m_propertyInspector = PropertyInspectorEventManager.Instance();
            }
            // Each call adds another handler; calling this twice without a disable would record
            // each event twice.
            m_propertyInspector.propertyWillChange +=
                        new PropertyInspectorEventHandler( 
                                this.m_propertyInspector_propertyWillChange );
            m_propertyInspector.propertyChanged +=
                        new PropertyInspectorEventHandler( 
                                    this.m_propertyInspector_propertyChanged );
            m_propertyInspector.propertyDialogInvoked +=
                        new PropertyInspectorEventHandler( 
                            this.m_propertyInspector_propertyDialogInvoked );
            m_propertyInspector.propertyDialogDismissed +=
                        new PropertyInspectorEventHandler( 
                            this.m_propertyInspector_propertyDialogDismissed );
        }

        public override void DisableLowLevelMonitor() {
            if( m_propertyInspector == null ) return;
            
            m_propertyInspector.propertyWillChange -=
                        new PropertyInspectorEventHandler( 
                            this.m_propertyInspector_propertyWillChange );
            m_propertyInspector.propertyChanged -=
                        new PropertyInspectorEventHandler( 
                            this.m_propertyInspector_propertyChanged );
            m_propertyInspector.propertyDialogInvoked -=
                        new PropertyInspectorEventHandler( 
                            this.m_propertyInspector_propertyDialogInvoked );
            m_propertyInspector.propertyDialogDismissed -=
                        new PropertyInspectorEventHandler( 
                            this.m_propertyInspector_propertyDialogDismissed );
            // Releasing the manager lets the next enable fetch the instance again; a leftover
            // start event is dropped.
            m_propertyInspector = null;
            DebugUtil.Assert( m_ea.Count == 0 );
            if( m_ea.Count != 0 ) {
                m_ea.Clear();
            }
            
        }
    }
}
