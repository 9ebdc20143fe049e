/*
 * Replays a recorded distance prompt, either as a typed value or by replaying its child point
 * input, and keeps that child point in step when the distance is edited. SetValue stores the new
 * distance through the base class. It then rescales the last child's relative point so that its
 * offset from its base point matches the new length. It records in m_bPlaybackChildren whether the
 * children can still be replayed, and InvokeImp reads that flag to choose between the base replay
 * and InvokeChildren.
 */
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Internal.PreviousInput;
using Autodesk.AutoCAD.Runtime;
using System;


namespace Autodesk.AutoCAD.MacroRecorder
{
	[Serializable]
	class GetDistanceNode : GetInputNode, IGetDistanceNode
	{		
		/// <summary>
		/// Stays true until SetValue finds the children can't be adjusted. It is saved and restored
		/// with the node, so playback makes the same choice after loading.
		/// </summary>
		private bool m_bPlaybackChildren = true;

		//
		// Public methods
		//
		public GetDistanceNode(CommandLineMonitor monitor, GetInputEventArgs e) : base(monitor, e)
		{
		}
		
		#region Serializable impelementation
		
		protected GetDistanceNode(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context)
		{
		}

		protected override void BagExchangeData(bool bSave)
		{
			base.BagExchangeData(bSave);
			BagExchangeDataHelper("m_bPlaybackChildren", ref m_bPlaybackChildren, bSave);
		}
		
		#endregion

		protected override InvokeStatus InvokeImp()
		{
			InvokeStatus status = CheckCanInvoke();
			if (status != InvokeStatus.OK)
				return status;

			InvokeStatus ret = InvokeStatus.OK;

			if (IsEnter || IsCancel || Paused)
				return base.InvokeImp();
			
			// With no children, or with children that no longer match the edited distance, the
			// stored distance itself is replayed.
			if (Children.Count == 0 || !m_bPlaybackChildren)
				return base.InvokeImp();
	
			// Now, our children do the actual input (point, keyboard)
			if (Children.Count > 0)
				return base.InvokeChildren();
				
			return ret;
		}
		
		public override object Data
		{
			set 
			{ 
				base.Data = value;
				
				NodeModifiedEventArgs newE = new NodeModifiedEventArgs(this, NodeModifiedEventArgs.EventId.Modified);
				FireNodeModified(newE);
			}
		}
		
		public override void SetValue(object newValue)
		{
			try
			{
				if (newValue == null)
					throw new System.ArgumentNullException("newValue");

				object oldValue = m_data;
				
				base.SetValue(newValue);
				
				// If we have any children, then tweak the pointInput child accordingly
				if (Children.Count > 0)
				{
					if (m_data == null)
					{
						// They cancelled, so skip any children w/ values + distance of zero (bug 254508)
                        DebugUtil.Assert(ReturnStatus == PromptStatus.None || ReturnStatus == PromptStatus.Cancel);
						m_bPlaybackChildren = false;
					}
					else
					{
						// A node with no earlier value counts as zero, which makes the scaling
						// below fall back to the vector length.
						double old = oldValue == null ? 0 : (double)oldValue;
						double @new = (double)m_data;
						
						DebugUtil.Assert(Children.Count <= 2, "Expected up to two child nodes under GetDistanceNode");
						// Only the last child is adjusted, and only when it is a point entered
						// relative to a base point.
						GetPointNode child = Children[Children.Count - 1] as GetPointNode;
						if (child != null && child.Relative)
						{
							IGetPointNode basePoint = child.GetRelativeBasePoint(bInvoking: false);
							Point3d basePt = (Point3d)basePoint.Data;
							Point3d pointInput = (Point3d)child.Data;
							Vector3d v = pointInput - basePt;
							
							// If we did anything other than keyboard input, set this flag false (we can't adjust that)
							if (InputMode == InputModes.kNUM || InputMode == InputModes.kARRAY)
								m_bPlaybackChildren = false;
							else if (Util.FuzzZero(@new))
								m_bPlaybackChildren = false;
							else
							{
								// Compute the increased %
								if (Util.FuzzZero(old))
									old = v.Length;
									
								// Scales the offset by new/old, and the vector ignores the
								// translation part of the scaling matrix. Example: base (0,0,0),
								// point (3,4,0), old 5 and new 10 give factor 2 and a new point of
								// (6,8,0).
								child.SetValue(basePt + v.TransformBy(Matrix3d.Scaling(@new/old, basePt)));
								
								m_bPlaybackChildren = true;
							}
						}
					}
				}
				
			}
			finally
			{
				NodeModifiedEventArgs e = new NodeModifiedEventArgs(this, NodeModifiedEventArgs.EventId.Modified);
				FireNodeModified(e);
			}
		}		
	}	
}
