/*
 * A hidden point node for selection prompts that also stores the current view's center and height,
 * captured when the node is constructed. All three constructors call CommonCreation to record the
 * view. BagExchangeData saves both values alongside the base point data.
 */
using System;
using System.Runtime.Serialization;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Internal.PreviousInput;
using Autodesk.AutoCAD.ApplicationServices;

namespace Autodesk.AutoCAD.MacroRecorder
{
    [Serializable]
    class SelectObjectsPointNode: GetPointNode
    {
        private Point2d m_viewCenter;
        private double m_viewHeight;

        public SelectObjectsPointNode(CommandLineMonitor monitor, GetInputEventArgs ea)
            : base(monitor, ea)
        {
            CommonCreation();
        }

        public SelectObjectsPointNode(CommandLineMonitor monitor, Point3d pt)
            : base(pt, true)
        {
            CommonCreation();
        }

        public SelectObjectsPointNode()
        {
            CommonCreation();
        }

        private void CommonCreation()
        {
            // Assumes a current document exists, since doc is dereferenced without a null check.
            Document doc = Util.curDoc();
            ViewTableRecord view = doc.Editor.GetCurrentView();

            m_viewHeight = view.Height;
            m_viewCenter = view.CenterPoint;
        }

        protected SelectObjectsPointNode(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {}

        protected override void BagExchangeData(bool bSave)
        {
            base.BagExchangeData(bSave);

            // The view values are stored under their own keys after the base data, so a loaded
            // node keeps the view from recording time rather than the current one.
            BagExchangeDataHelper<double>("m_viewHeight", ref m_viewHeight, bSave);
            BagExchangeDataHelper<Point2d>("m_viewCenter", ref m_viewCenter, bSave);
        }


        protected override bool DiscardZ()
        {
            return false;
        }

        public double ViewHeight
        {
            get { return m_viewHeight; }
        }

        public Point2d ViewCenter
        {
            get { return m_viewCenter; }
        }

        public override bool Visible
        {
            get
            {
                return false;
            }
        }
    }
}
