using System;
using System.Runtime.Serialization;

using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.MacroRecorder;

namespace Autodesk.AutoCAD.MacroRecorder
{
        [Serializable]
        public class CommonNode : BaseNode, IInvokable, IStateAware
        {
                
                static bool m_enableStateManagement = true;
                
                internal static bool EnableStateManagement
                {
                get { return m_enableStateManagement; }
     		set { m_enableStateManagement = value; }
                }
        
        	[NonSerialized]
	        protected State m_state;
	        
    		protected CommonNode() 
    		{
    			if ( !m_enableStateManagement )
    				return;
       			if ( GetType() != typeof(CommandNode) && !GetType().IsSubclassOf(typeof(CommandNode)))
				InitStates();
		}

    		internal CommonNode( ref INode node ) : base( ref node )
    		{
		}
		
		protected CommonNode(SerializationInfo info, StreamingContext context) : base( info, context)
        		{
            			if (m_state == null) {
                				m_state = new State();
           			 }
        		}

    		protected override void BagExchangeData( bool bSave )
    		{
			base.BagExchangeData (bSave);
			BagExchangeDataHelper<State>("m_state", ref m_state, bSave);
		}
    		protected InvokeStatus CheckCanInvoke()
   		{
			string s = LocalResources.COMMAND_FAILED + " ";
			string sCmdName = Util.GetNodeCommandNameDisplay(this);
            		if (!CanInvoke)
				return ErrorHandler(ErrorType.Skippable, s + sCmdName + "\n", true, false);
			return InvokeStatus.OK;
		}

		// user method to check if they should call Invoke
		public bool CanInvoke { get { return CanInvokeImp;} }

		// invokes the node. preinit is always called first
		public InvokeStatus Invoke()
		{
			bool bStateSetup = false;
			try
			{
				PreInvoke();
				FireNodeBeforeInvoked();
				if( m_enableStateManagement )
				{
					StateSetup();
					bStateSetup = true;
				}
				MacroNode macroNode = Util.GetRootNode(this) as MacroNode;
				if( macroNode != null )
					macroNode.CurrentPlaybackNode = this;
				return InvokeImp();
			}
			finally
			{
				FireNodeInvoked();
				// only a state that StateSetup pushed is popped
				if( bStateSetup )
					StateCleanup();
			}
		}

		// derived classes implement this
		public void PreInvoke()
		{
			PreInvokeImp();
		}

		public
                IState State
                {
			get { return m_state; }
		}


		protected void InitStates()
		{
			if(m_state==null) m_state = new State();
			object[] attribs = this.GetType().GetCustomAttributes( typeof(StateProvidersAttribute), true);
			if (attribs != null && attribs.Length > 0)
			{
				(attribs[0] as StateProvidersAttribute).Setup(this);
			}
			m_state.GetAt(StateFlag.Recording);
		}

		public void StateSetup()
		{
			StateSetupImp();
		}

		public void StateCleanup()
		{
			StateCleanupImp();
		}

		// derived classes can override this but they must call the base class method first
		protected virtual void StateSetupImp()
		{
			MacroNode macroNode = Util.GetMacroNode(this) as MacroNode;
			if( !DebugUtil.Verify( macroNode != null ) ) return;
			DebugUtil.Assert( macroNode.StatesStack != null && (Parent==null || macroNode.StatesStack.Count > 0) );

			// first capture the top item to the playback item in case it was one of the comparee's and got changed
        	        m_state.GetAt( StateFlag.Playback );

			// now copy to our saved area so we can track changes
			macroNode.StatesStack.Push( m_state );

			// copy the recorded slots to the current slot
			m_state.SetAs( StateFlag.Recording );
			// note: the PreInvokeImp has done any prep work for state management so we do not need to set it again here
		}

		protected virtual void StateCleanupImp()
		{
			MacroNode macroNode = Util.GetMacroNode(this) as MacroNode;
			if( !DebugUtil.Verify( macroNode != null ) ) return;
			foreach( IStateItem item in m_state )
			{
				if( item.HasChanged(StateFlag.Current, StateFlag.Recording) )
				{
					macroNode.StatesStack.SuspendState(item,true);
				}
			}

            		// the state item is now back completely in its original form
	        	// but before we pop the current state, capture the top item to the recording item
        		// because if we called suspend it would be the suspend cache
        		m_state.SetAs( StateFlag.Playback );

			// replace all the state settings with what they were when we start the node
			macroNode.StatesStack.Pop();
		}

	}
}
