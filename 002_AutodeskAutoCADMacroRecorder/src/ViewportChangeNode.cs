/*
 * Records a viewport switch from a view change event and replays it. An mX of -2 calls
 * Utils.ViewportCycle; any other value passes the recorded X and Y to Utils.ViewportChange.
 */
using System;
using System.Runtime.Serialization;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Internal.Reactors;

namespace Autodesk.AutoCAD.MacroRecorder
{
	[Serializable]
	class ViewportChangeNode : CommonNode
	{
		protected int mX;
		protected int mY;

		public ViewportChangeNode(ViewChangeEventArgs e)
		{
			mX = e.UsedX;
			mY = e.UsedY;
		}

		protected ViewportChangeNode(SerializationInfo info, StreamingContext context) : base( info, context ) {}

		protected override void BagExchangeData( bool bSave )
		{
			base.BagExchangeData (bSave);
			BagExchangeDataHelper<int>( "mX", ref mX, bSave );
			BagExchangeDataHelper<int>( "mY", ref mY, bSave );
		}

		protected override InvokeStatus InvokeImp()
		{
			// Without a current document, playback stops with an error dialog and returns Cancel.
			if (!CanInvokeImp)
			{
				 RecorderServices.Instance().TaskDialogUtilities.Error( true, LocalResources.CANNOT_CONTINUE_PLAYBACK );
			        return InvokeStatus.Cancel;
			}

			if (mX == -2)
				Utils.ViewportCycle();
			else
				Utils.ViewportChange(mX, mY);
			return InvokeStatus.OK;
		}

	}
}
