using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Internal.PreviousInput;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices.Filters;

using System;

using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace Autodesk.AutoCAD.MacroRecorder
{
	/// <summary>
	/// The data of a GetPointNode is a Point3d. In general data of a GetInputNode must be decoratable 
	///  -- there has to be a reverse conversion back to the original type.
	/// </summary>
	[Serializable]
	class GetPointNode : GetInputNode, IGetPointNode
	{
        protected int   m_cvport;

		protected bool	m_relative = true;
		
		//
		// Public methods
		//
		public GetPointNode(CommandLineMonitor monitor, GetInputEventArgs ea) : base(monitor, ea)
		{
			// It may come from sources like ed.GetPoint(...) or ed.GetPointWithDistance(...)
			//  Ignore the later because GetPointWithDistance will lead to a GetDistanceNode anyway
			if (ea.Value is Point3d)
		        CommonCreation((Point3d)ea.Value, transform: true);
		}

		public GetPointNode()
		{
		}
        
		public GetPointNode(Point3d pt, bool transform)
		{
            CommonCreation(pt, transform);

			ReturnStatus = PromptStatus.OK;
			m_mode = InputModes.kRANDOM;
		}

        /// <summary>
        /// Sets m_cvport and m_data for every point node. A pending dynamic-UCS origin replaces the
        /// point with 0,0,0 and clears the flag, so no UCS transform is applied to it.
        /// </summary>
        void CommonCreation(Point3d pt, bool transform)
        {
            m_cvport = Convert.ToInt32(Application.GetSystemVariable("CVPORT"));
            m_data = pt;
            
			// DynamicOriginHappened will get reset later, so check it now
			if (UcsEventSource.DynamicOriginHappened)
			{
				Point3d origin = new Point3d(0, 0, 0);
				m_data = origin;
				UcsEventSource.DynamicOriginHappened = false;
                return;
            }

            if (transform)
                ConvertFromWorld();
        }

		/// <summary>
		/// Turns the world point in m_data into current UCS coordinates. It skips the transform
		/// while entity selection is active, and drops Z unless the input is flagged 3D.
		/// </summary>
		public void ConvertFromWorld()
		{
			Point3d pt = (Point3d)m_data;
			if (!Util.IsEntSelActive)
			{
				// Use the most recent ucs if there is one being defined
				Matrix3d ucs = Application.DocumentManager.MdiActiveDocument.Editor.CurrentUserCoordinateSystem;
				Document doc = Util.curDoc();
				// While the UCS command runs, the editor's UCS may still be the old one, so the
				// UCS being defined (UcsNode.lastUcs) is used instead.
				if (doc != null && doc.CommandInProgress == "UCS")
				{
					ucs = UcsNode.lastUcs;
				}
				pt = pt.TransformBy(ucs.Inverse());
			}
			
			if (DiscardZ())
				pt = new Point3d(pt.X, pt.Y, 0);
			
			m_data = pt;
        }
        
		/// <summary>
		/// Z is dropped only when the monitor's flags do not mark the point as 3D and no selection
		/// is active. With no document, Monitor returns null and this line throws.
		/// </summary>
		protected virtual bool DiscardZ()
		{
			return (Monitor.CurrentInputControlFlags & MonitorInputFlags.kPointIs3d) == 0 
                && !Util.IsSelectionActive;
		}

        #region Serializable implementation
        
		protected GetPointNode(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context)		
		{
		}

		protected override void BagExchangeData(bool bSave)
		{
			base.BagExchangeData(bSave);
			BagExchangeDataHelper("m_relative", ref m_relative, bSave);
			BagExchangeDataHelper("m_cvport", ref m_cvport, bSave);
		}

		#endregion

		protected CommandLineMonitor Monitor
		{
			get
			{
				Document doc = Util.curDoc();
				if (doc == null)
					return null;

				return CommandLineMonitorServices.Instance().GetCommandLineMonitor(doc);
			}
		}
		
		public virtual bool CanBeRelative
		{
			get
			{
				return m_data != null && m_data is Point3d && GetRelativeBasePoint(bInvoking: false) != null;
			}
		}

		/// <summary>
		///  Checks if the this node, or the previous recorded point node, is a XXXGetBasePointNode
		/// </summary>
		/// <param name="basePointNode"></param>
		/// <returns></returns>
		internal bool PreviousPointNodeIsBasePointNode(out IGetBasePointNode basePointNode)
		{
			basePointNode = null;

			// Get rid of any GetPointWithDistance:Keyboard and GetDistanceNodes
			IGetPointNode pntNode = this;
			do
			{
				pntNode = Util.FindPreviousRecordedNode<IGetPointNode>(pntNode);
				if (pntNode == null)
					return false;

				// See if the node is a base-point node
				if (pntNode is GetBasePointNode)
                {
					basePointNode = pntNode as IGetBasePointNode;
					return true;
				}
                else if (pntNode is GetPointNode)
                {
                    GetPointNode pt = pntNode as GetPointNode;
                    if (pt.Data is Point3d)
                    {
                        return false;
                    }
                }
            } while (true);
		}

		/// <summary>
		/// Returns the node this point is relative to, or null. With bInvoking set, a node whose
		/// m_relative is off gets no base. A base-point node found first always wins.
		/// </summary>
		internal IGetPointNode GetRelativeBasePoint(bool bInvoking)
		{
			if (bInvoking && !m_relative)
				return null;
			
			IGetBasePointNode basePt;
			if (PreviousPointNodeIsBasePointNode(out basePt))
			{
				DebugUtil.Assert(basePt != null);
				return basePt;
			}

			INode node = this;
			while (true)
			{
				node = Util.FindPreviousRecordedNode<INode>(node);
				if (node == null)
					return null;

				// A UCS change or layout switch between the two points breaks the chain, since the
				// earlier coordinates are in a different frame.
				if (node is UcsNode || node is LayoutEventNode)
					return null;

				if (node is GetPointNode)
				{
					GetPointNode prevPointNode = node as GetPointNode;
					if (prevPointNode.Data is Point3d)
						break;
				}
			}

			// If the previous node is NOT relative, use it (i.e. don't build up a whole chain of relative points)
			GetPointNode prevPointNode2 = node as GetPointNode;
			// A non-relative predecessor stops the chain, so each relative point resolves through
			// at most one absolute anchor.
			if (!prevPointNode2.m_relative)
				return prevPointNode2;

            // If both nodes were executed have different cvports, return null
            bool isPaperSpace = m_cvport == 1;
            bool wasPaperSpace = prevPointNode2.m_cvport == 1;
            if (isPaperSpace != wasPaperSpace)
                return null;
            
			// Otherwise, use the previous node as our base point
			return prevPointNode2;
		}
		
		/// <summary>
		/// Rebuilds the absolute point from the recorded offset and the point the user gave at the
		/// last pause. For example, recorded 5,5,0 after a paused 1,1,0, with a new pick at 10,10,0
		/// (shown in UCS), gives 14,14,0.
		/// </summary>
		internal Point3d RelativePoint
		{
			get
			{
				if (m_data == null)
                    throw new NullReferenceException("GetPointNode.Data is null");
                
                    Point3d pt = (Point3d)m_data;

                    // Get the two points associated with the relative point
                    MacroNode macro = Util.FindParentNode<MacroNode>(this);

                    // Used only when this node chains back to the last paused node through
                    // relative links. Otherwise the recorded point is replayed unchanged.
                    if (macro == null || macro.LastPausedPointNode == null || !CanBeRelativeTo(macro.LastPausedPointNode))
                        return pt;

                    Point3d lastPausedPt = (Point3d)macro.LastPausedPointNode.Data;

                    // The relative vector
                    Vector3d vec = pt - lastPausedPt;

                    // The base point must be transformed by the active ucs
                    Matrix3d ucs = Application.DocumentManager.MdiActiveDocument.Editor.CurrentUserCoordinateSystem;
                    return macro.LastPausedPoint.TransformBy(ucs.Inverse()) + vec;
                
			}
		}

		/// <summary>
		/// Reads true only while relative replay is still possible, even if m_relative is set.
		/// Setting true throws when no base point exists.
		/// </summary>
		public bool Relative
		{
			get
			{
				return m_relative && CanBeRelative;
			}
			set
			{
				if (value && !CanBeRelative)
					throw new InvalidOperationException("Cannot be relative");

				if (m_relative == value)
					return;

				m_relative = value;

				FireNodeModified();
			}
		}

		/// <summary>
		/// Follows the base-point chain from this node and reports whether it reaches pntNode
		/// before an absolute link ends it.
		/// </summary>
		protected bool CanBeRelativeTo(IGetPointNode pntNode)
		{
			GetPointNode pt = this;

			do
			{
				if (!pt.CanBeRelative)
					return false;

                pt = pt.GetRelativeBasePoint(bInvoking: false) as GetPointNode;
				if (pt == null)
					return false;
				else if (pt == pntNode)
					return true;

				DebugUtil.Assert(pt.Data is Point3d);
			} while (pt.m_relative);


			return false;
		}

        public override bool Visible
        {
            get
            {
                // Don't show up for GetDistanceNode:Keyboard
                return Parent != null && !(Parent is IGetDistanceNode);
            }
        }

        public override string GetValueAsString(bool bForDisplay)
		{
			if (!Relative)
				return base.GetValueAsString(bForDisplay);

			if (!(Data is Point3d))
				throw new InvalidOperationException();
			
			if (bForDisplay)
			{
				IGetPointNode basept = GetRelativeBasePoint(bInvoking: false);
                if (!DebugUtil.Verify(basept != null))
                    throw new InvalidOperationException();

				Point3d pt1 = (Point3d)basept.Data;
				Point3d pt2 = (Point3d)Data;

				Vector3d vec = pt2 - pt1;

				// @ mode
				InputModes mode = InputModes.kDISPLACEMENT;
				return base.GetValueAsString(vec, mode, bForDisplay);
			}
			else
			{
				// Since the value will always key off entities that will be re-input,
				//  we have to compute the absolute point each time
				return base.GetValueAsString(RelativePoint, m_mode, bForDisplay);
			}
		}
		
		/// <summary>
		/// The point hooks let a paused point record where the user actually picked, so later
		/// relative nodes can be shifted from it. They are removed in finally even when input
		/// fails.
		/// </summary>
		protected override InvokeStatus InvokeInteractive()
		{
			Document doc = Util.curDoc();
			Editor ed = DebugUtil.Verify(doc != null) ? doc.Editor : null;
			if (!DebugUtil.Verify(ed != null))
				return InvokeStatus.Cancel;

			// We only need to hook these two callbacks if the data is a Point3d
			if (!(m_data is Point3d))
				return base.InvokeInteractive();
				
			try
			{
				ed.PromptedForPoint += ed_PromptedForPoint;
				ed.PromptedForCorner += ed_PromptedForCorner;
				return base.InvokeInteractive();
			}
			finally
			{
				ed.PromptedForPoint -= ed_PromptedForPoint;
				ed.PromptedForCorner -= ed_PromptedForCorner;
			}
		}
		
		void ed_PromptedForCorner(object sender, PromptPointResultEventArgs e)
		{
			ed_PromptedForPoint(sender, e);
		}

		void ed_PromptedForPoint(object sender, PromptPointResultEventArgs e)
		{
			// Only interested in success here
			if (e.Result.Status != PromptStatus.OK)
				return;

			MacroNode node = Util.FindParentNode<MacroNode>(this);
			if (node == null)
				return;

			node.LastPausedPoint = e.Result.Value;
			node.LastPausedPointNode = this;
		}

		#region IEditable Members

		public override bool IsEditable
		{
			get 
			{ 
				return m_data != null && m_data.GetType() == typeof(Point3d); 
			}
		}

		public override void SetValue(object newValue)
		{
			try
			{
				if (newValue == null)
					throw new ArgumentNullException("newValue");

				// Simple case (string wins even if the old data is a Point3d)
				if (m_data == null || m_data.GetType() == newValue.GetType())
				{
					m_data = newValue;
				}
				else
				{
					// Most-likely a string we'll get
					string str = newValue.ToString().Trim();

					PointConverter3d c = new PointConverter3d();
				
					// Should return a Point3d
					Point3d pt = (Point3d)c.ConvertFromString(str);

					// Relative is set first so that GetRelativeBasePoint finds the base used for
					// the offset.
					if (str.StartsWith("@"))
					{
                        if (!CanBeRelative)
                            throw new InvalidOperationException("Point cannot be relative");

						Relative = true;

						// We already know by the string form that they want us to be relative.
						// From here, the conversion for the Data is entirely different
						IGetPointNode basePt = GetRelativeBasePoint(bInvoking: false);

						Point3d pt1 = (Point3d)basePt.Data;
						pt = new Point3d(pt1.X + pt.X, pt1.Y + pt.Y, pt1.Z + pt.Z);
					}
					else
						Relative = false;

					// Now tweak subsequent node(s)
					Vector3d vec = pt - (Point3d)m_data;
					
					// Set our data
					m_data = pt;

					IGetPointNode node = this;
					while (node != null)
					{
						node = Util.FindNextRecordedNode<IGetPointNode>(node);
						if (node != null)
						{
							// Point input ends with a base point
							// We don't want to monkey with it
							if (node is IGetBasePointNode)
								break;

							if (node.IsEditable)
							{
								node.SetValue((Point3d)node.Data + vec);
							}
						}
					}
				}
			}
			finally
			{
				// The node raises its modified event even when parsing or validation throws.
				NodeModifiedEventArgs e = new NodeModifiedEventArgs(this, NodeModifiedEventArgs.EventId.Modified);
				FireNodeModified(e);
			}
		}

		#endregion
	}	
	
	/// <summary>
	/// The Base Point node can't be relative.
	/// Also, it will handle executing the command itself. It will be the only one (keyboard entry or point can't happen without it).
	/// </summary>
	[Serializable]
	class GetBasePointNode : GetPointNode, IGetBasePointNode
	{
        // GetPointNode will be created and executed internally. Serialize the name so we can replay it
        static internal string AcMrBasePoint = "ACMRBASEPOINT";

		#region Serializable implementation
		
		public GetBasePointNode(CommandLineMonitor monitor, GetInputEventArgs ea) : base(monitor, ea)
		{
			// It'll be an empty point
			m_prompt = LocalResources.SPECIFY_BASE_POINT;
			m_resturnStatus = PromptStatus.OK;
			m_mode = InputModes.kRANDOM;
			m_paused = true;
			m_relative = false;
		}

		public GetBasePointNode(Point3d pt)
		{
            m_data              = pt;
            m_prompt            = LocalResources.SPECIFY_BASE_POINT;
			m_resturnStatus		= PromptStatus.OK;
			m_mode				= InputModes.kRANDOM;
			m_paused			= true;
			m_relative			= false;
		}

		protected GetBasePointNode(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context)
		{
		}

		protected override void BagExchangeData(bool bSave)
		{
			base.BagExchangeData(bSave);
		}

		#endregion
		/// <summary>
		/// When paused, runs the base-point command so the user supplies the point live. That point
		/// is read back from LASTPOINT and stored as the macro's last paused point.
		/// </summary>
		protected override InvokeStatus InvokeImp()
		{
			if (Paused)
			{
				// Run the command -- we do it because the user needs to participate in it (key in a point or keyboard input).
				// That's several levels down, and we can't key off of the ScriptIn 
				//  event like with many nodes.

				string basePointCommand = "_." + AcMrBasePoint;
				CmdUtil.RunCommand(basePointCommand);

            	if (CmdUtil.PauseWhileCommandIsInProgress(this, AcMrBasePoint) != PromptStatus.OK)
                    return InvokeStatus.Cancel;

				// Store off the last input point for subsequent nodes (that get paused)
				MacroNode macro = Util.GetMacroNode(this) as MacroNode;

                if (!DebugUtil.Verify(macro != null))
                    return InvokeStatus.Cancel;

                Point3d pt = (Point3d) Application.GetSystemVariable("LASTPOINT");

                // In World coordinates, the point will go through and get transformed
                //  to the current Ucs -- we need to compensate for that
                Matrix3d currentUcs = Application.DocumentManager.MdiActiveDocument.Editor.CurrentUserCoordinateSystem;
                // LASTPOINT is in UCS coordinates. Turning it into world coordinates here matches
                // RelativePoint, which applies the inverse UCS.
                macro.LastPausedPoint = pt.TransformBy(currentUcs);

                macro.LastPausedPointNode = this;
			}
			else
			{
                // Execute ourselves

				Document doc = Application.DocumentManager.MdiActiveDocument;

                if (!DebugUtil.Verify(doc != null))
                    return InvokeStatus.Cancel;

				Editor ed = doc.Editor;

                ed.WriteMessage(Prompt + GetValueAsString(false) + "\n");

                // We don't pause while running this transparent command: it gets the recorded point
                CmdUtil.RunCommand("_." + AcMrBasePoint, BasePoint);

			}

			return InvokeStatus.OK;
		}

		public override bool CanBeRelative
		{
			get
			{
				return false;	// Cannot be relative
			}
		}

		public Point3d BasePoint
		{
			get
			{
				return (Point3d)m_data;	
			}
		}
	}
	
	class PointConverter3d : System.ComponentModel.TypeConverter
	{
		public override bool CanConvertFrom(System.ComponentModel.ITypeDescriptorContext context, Type sourceType)
		{
            // Accept strings as valid input
			if (sourceType == typeof(string))
				return true;
							
			return base.CanConvertFrom (context, sourceType);
		}

		public override bool CanConvertTo(System.ComponentModel.ITypeDescriptorContext context, Type destinationType)
		{
			if (destinationType == typeof(string))
				return true;
							
			return base.CanConvertTo(context, destinationType);
		}

		/// <summary>
		/// Accepts "x,y" or "x,y,z" with an optional leading @. A missing Z or an empty part
		/// becomes 0, and any other count of parts throws InvalidCastException. Each part goes
		/// through Converter.StringToDistance.
		/// </summary>
		public override object ConvertFrom(System.ComponentModel.ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value)
		{
			if (value.GetType() == typeof(string))
			{
				string str = (string)value;

                if (str.StartsWith("@"))
                    str = str.TrimStart('@');

				string[] coords = str.Split(',');
				if (coords.Length < 2 || coords.Length > 3)
					throw new InvalidCastException();
			
				double[] d = new double[3];
				for (int i = 0; i < coords.Length; i++)
				{
					if (!String.IsNullOrEmpty(coords[i]))
						d[i] = Converter.StringToDistance(coords[i].Trim());
				}
                
				return new Point3d(d);
			}
			
			// Otherwise, let the base class handle it
			return base.ConvertFrom(context, culture, value);
		}
		
		public override object ConvertTo(System.ComponentModel.ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, Type destinationType)
		{
			if (destinationType == typeof(string))
			{
				// It's a Point3d			
				return ((Point3d)value).ToString();
			}
			
			return base.ConvertTo(context, culture, value, destinationType);
		}
	}
}
