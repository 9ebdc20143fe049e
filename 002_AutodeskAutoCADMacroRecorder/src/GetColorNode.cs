using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Internal.PreviousInput;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Colors;

using System;

namespace Autodesk.AutoCAD.MacroRecorder
{
	/// <summary>
	/// The color can come back nulls, strings and Colors
	/// </summary>
	[Serializable]
	class GetColorNode : GetInputNode
	{
		public GetColorNode(CommandLineMonitor monitor, GetInputEventArgs ea) : base(monitor, ea)
		{
		}
		
		protected GetColorNode(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context)
		{
		}

		protected override void BagExchangeData(bool bSave)
		{
			base.BagExchangeData(bSave);
		}

		/// <summary>
		/// Strings, Enter, Cancel and paused input replay through the base class. Named colours go
		/// through _CO, true colours through _T as "R,G,B", and ACI colours as their index.
		/// </summary>
		protected override InvokeStatus InvokeImp()
		{
			InvokeStatus status = CheckCanInvoke();
			if (status != InvokeStatus.OK)
				return status;

			InvokeStatus ret = InvokeStatus.OK;
			if (IsEnter || IsCancel || m_data is string || Paused)
				return base.InvokeImp();
			
			// Safe to make the jump
			Color c = m_data as Color;
			
            if (c.HasColorName)
            {
                CmdUtil.RunCommand("_CO", c.BookName, c.ColorName);
            }
            else if (c.ColorMethod == ColorMethod.ByColor)
            {
                String tColor = c.Red.ToString() + "," + c.Green.ToString() + "," + c.Blue.ToString();

                // Color is a transparent command so use the _ form of the command
                CmdUtil.RunCommand("_T", tColor);

            }
            else
            {
                DebugUtil.Assert(c.ColorMethod == ColorMethod.ByAci);
                
                CmdUtil.RunCommand(c.ColorIndex.ToString());
            }

            return ret;
		}

		public override string GetValueAsString(bool bForDisplay)
		{
			// A paused node sends its placeholder during playback but still shows the real colour
			// in the editor.
			bool bPausedForPlay = this.Paused && !bForDisplay;
			if (IsEnter || IsCancel || m_data is string || bPausedForPlay)
				return base.GetValueAsString(bForDisplay);
				
			Color c = m_data as Color;
			if (c == null)
				throw new ArgumentNullException("color");
					
			// Send back color name, if it exists
			if (c.HasColorName)
				return c.ColorName;
				
			// True color is sent back as R,G,B
			if (c.ColorMethod == ColorMethod.ByColor)
			{
				return c.Red.ToString() + "," + c.Green.ToString() + "," + c.Blue.ToString();
			}
			
			if (c.ColorMethod == ColorMethod.ByAci)
				return c.ColorIndex.ToString();
				
			// We shouldn't fall through here
			return c.ToString();
		}

		/// <summary>
		/// A value of the same type is stored as is. Anything else is parsed with ColorConverter,
		/// and a null result throws. The node raises its modified event even on failure.
		/// </summary>
		public override void SetValue(object newValue)
		{
			try
			{
				if (newValue == null)
					throw new System.ArgumentNullException("newValue");

				// Simple case (string wins even if the old data is a Color)
				if (m_data == null || m_data.GetType() == newValue.GetType())
				{
					m_data = newValue;
				}
				else
				{
					// Most-likely a string we'll get
					string str = newValue.ToString().Trim();

					ColorConverter c = new ColorConverter();
				
					// Should return a Color
					Color clr = (Color)c.ConvertFromString(str);
					if (clr == null)
						throw new System.InvalidCastException();
					
					// Set our data
					m_data = clr;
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
