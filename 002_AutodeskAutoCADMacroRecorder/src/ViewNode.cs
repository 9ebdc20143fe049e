/*
 * Records and replays a view change. On creation a node captures the current editor view and its
 * difference from the view last recorded by the enclosing macro, then becomes that macro's last
 * view. On playback it runs its children and then sets either the recorded view or the current
 * view shifted by the stored difference. Which one depends on the relative flag, whose default
 * comes from a registry setting.
 */
using System;
using System.Runtime.Serialization;

using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.MacroRecorder;
using Autodesk.AutoCAD.Internal.Reactors;

using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;

using Microsoft.Win32;
using Autodesk.AutoCAD.Internal;

namespace Autodesk.AutoCAD.MacroRecorder
{
	[Serializable]
	class ViewNode : CommonNode, ISessionNode
	{
		protected SerializableSlimView mView;
		// a change from the default node's last view to set it to default
		protected SerializableViewDelta m_Delta;
		// change activation to be absolute or relative
		protected bool m_relative;
		/// <summary>
		/// Default for m_relative on new nodes; set by SetDefaultViewChangeIsRelative.
		/// </summary>
		private static bool mbDefaultViewChangeIsRelative;

		public ViewNode()
		{
                        mView = new SerializableSlimView( Application.DocumentManager.MdiActiveDocument.Editor.GetCurrentView() );		// default node 
                        MacroNode macroNode = Util.GetMacroNode(Util.GetActiveNode()) as MacroNode;
			if( DebugUtil.Verify( macroNode != null ) )
			{
				// If no macro node is found the delta stays null, which makes relative playback
				// leave the view untouched.
				m_Delta = mView-macroNode.LastView;
				macroNode.LastView = mView;
			}
			m_relative = mbDefaultViewChangeIsRelative;
		}

		protected ViewNode(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{
			// Falls back to the current view when the loaded bag held no stored view.
			if( mView == null )
        	                mView = new SerializableSlimView( Application.DocumentManager.MdiActiveDocument.Editor.GetCurrentView() );		// default node 
		}

		protected override void BagExchangeData(bool bSave)
		{
			base.BagExchangeData( bSave );
			BagExchangeDataHelper<SerializableSlimView>( "mView", ref mView, bSave );
			BagExchangeDataHelper<SerializableViewDelta>( "m_Delta", ref m_Delta, bSave );
			BagExchangeDataHelper<bool>( "m_relative", ref m_relative, bSave );
		}

		/// <summary>
		/// Reads DefaultViewChangeIsRelative under HKLM at MacroManager.RegRoot. A value of 1 means
		/// relative; any other value, or a missing key or value, means absolute.
		/// </summary>
		internal static void SetDefaultViewChangeIsRelative()
		{
			using (RegistryKey regRoot = Registry.LocalMachine.OpenSubKey(MacroManager.RegRoot))
			{
				if (regRoot != null)
				{
					object oVal = regRoot.GetValue("DefaultViewChangeIsRelative");
					if (oVal != null)
					{
						mbDefaultViewChangeIsRelative = Convert.ToInt32(oVal) == 1;
						return;
					}
				}
			}
			mbDefaultViewChangeIsRelative = false;
		}

		protected override InvokeStatus InvokeImp()
		{
			// CVPORT 1 means paper space is active. A view recorded in the other space is skipped
			// with a message, and playback continues with OK.
			bool bPaperSpace = (short)Application.GetSystemVariable("CVPORT") == 1;
			if( mView.IsPaperspaceView != bPaperSpace )
			{
				if (bPaperSpace)
				{
					Util.print(LocalResources.CANNOT_PLAY_MODEL_SPACE + "\n");
				}
				else
				{
					Util.print(LocalResources.CANNOT_PLAY_PAPER_SPACE + "\n");
				}

				return InvokeStatus.OK;
			}

			InvokeStatus status=InvokeStatus.OK;
        		if (!CanInvokeImp)
        		{
            				RecorderServices.Instance().TaskDialogUtilities.Error(true, LocalResources.CANNOT_CONTINUE_PLAYBACK);
			        return InvokeStatus.Cancel;
       			}

	        	// Children run before the view is set, and the view is still applied when they
	        	// fail; their status is what gets returned.
	        	status = base.InvokeImp();

			// This does not change the view if the view is the same, this is important for non-dragmode zooms in big exclusion
			// zones since the mouse will be reset in the wrong place.
			
			SerializableSlimView view = null;
			if (m_relative)
			{
				// Relative mode adds the stored difference to whatever view is current now, so
				// replay follows from where the user is rather than where recording was.
				if (m_Delta != null && !m_Delta.IsNull())
				{
					view = new SerializableSlimView(Application.DocumentManager.MdiActiveDocument.Editor.GetCurrentView());
					view += m_Delta;
				}
			}
			else
				view = mView;
			
			if(view != null)
				view.SetToView(Application.DocumentManager.MdiActiveDocument.Editor.GetCurrentView());

			return status;
		}

		/// <summary>
		/// Hidden under pickfirst and select-objects ancestors; a node without a parent is always
		/// visible.
		/// </summary>
		public override bool Visible
		{
			get
			{
				if (Parent == null) return true;

				IPickfirstNode pickfirstNode = Util.FindParentNode<IPickfirstNode>(this);
				if (pickfirstNode != null)
					return false;
				ISelectObjectsNode selectObjectsNode = Util.FindParentNode<ISelectObjectsNode>(this);
				if (selectObjectsNode != null)
					return false;
				return true;
			}
		}

		internal SerializableViewDelta Delta
		{
			get
			{
				return m_Delta;
			}
			set
			{
				m_Delta = value;
			}
		}

		public bool Relative
		{
			get
			{
				return m_relative;
			}
			set
			{
				// The change event fires only when the value actually changes.
				if (m_relative == value)
					return;
				m_relative = value;
				FireNodeModified();
			}
		}

	}
}
