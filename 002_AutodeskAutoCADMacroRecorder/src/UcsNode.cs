using System;
using System.Runtime.Serialization;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// A recorded change of the user coordinate system, replayed by setting the editor's UCS to
    /// the recorded matrix. Points recorded before it are never relative to points after it.
    /// </summary>
    [Serializable]
    class UcsNode : CommonNode, ISessionNode
    {
        /// <summary>
        /// The UCS recorded last (the one being defined while the UCS command runs).
        /// </summary>
        internal static Matrix3d lastUcs = Matrix3d.Identity;

        protected Matrix3d m_ucs;

        public UcsNode(Matrix3d ucs)
        {
            m_ucs = ucs;
        }

        protected UcsNode(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }

        protected override void BagExchangeData(bool bSave)
        {
            base.BagExchangeData(bSave);
            BagExchangeDataHelper<Matrix3d>("m_ucs", ref m_ucs, bSave);
        }

        public Matrix3d Ucs
        {
            get { return m_ucs; }
        }

        protected override InvokeStatus InvokeImp()
        {
            InvokeStatus status = CheckCanInvoke();
            if (status != InvokeStatus.OK)
                return status;

            Editor ed = Util.curDoc().Editor;
            if (!ed.CurrentUserCoordinateSystem.IsEqualTo(m_ucs))
                ed.CurrentUserCoordinateSystem = m_ucs;
            lastUcs = m_ucs;
            return InvokeChildren();
        }
    }
}
