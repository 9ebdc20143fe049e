/*
 * Holds a serializable snapshot of a ViewTableRecord's view settings: size, center, target,
 * direction, twist, lens, clipping, flags and render mode. Two snapshots can be compared within a
 * tolerance, subtracted into a SerializableViewDelta, or moved forward by adding a delta.
 * SetToView writes a snapshot back into a write-enabled record, touching only the fields that
 * differ, and then makes that record the editor's current view.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using System;
namespace Autodesk.AutoCAD.MacroRecorder {
    [Serializable]
    public class SerializableSlimView {
        double mHeight;
        double mWidth;
        SerializablePoint2d mCenterPoint;
        SerializablePoint3d mTarget;
        SerializableVector3d mViewDirection;

        double mViewTwist;
        double mLensLength;


        double mFrontClipDistance;
        double mBackClipDistance;

        bool mPerspectiveEnabled;
        bool mFrontClipEnabled;
        bool mBackClipEnabled;
        bool mFrontClipAtEye;

        ViewTableRecordRenderMode mRenderMode;

        bool mPaperSpaceView;
        /// <summary>
        /// Copies every setting out of the record at once; points and the vector are wrapped in
        /// their serializable types, so the snapshot keeps no reference to the record itself.
        /// </summary>
        public SerializableSlimView(ViewTableRecord o) {
            mHeight = o.Height;
            mWidth = o.Width;

            mCenterPoint = new SerializablePoint2d(o.CenterPoint);
            mTarget = new SerializablePoint3d(o.Target);
            mViewDirection = new SerializableVector3d(o.ViewDirection);

            mViewTwist = o.ViewTwist;
            mLensLength = o.LensLength;

            mFrontClipDistance = o.FrontClipDistance;
            mBackClipDistance = o.BackClipDistance;

            mPerspectiveEnabled = o.PerspectiveEnabled;
            mFrontClipEnabled = o.FrontClipEnabled;
            mBackClipEnabled = o.BackClipEnabled;
            mFrontClipAtEye = o.FrontClipAtEye;

            mRenderMode = o.RenderMode;

            mPaperSpaceView = o.IsPaperspaceView;
        }






        public override int GetHashCode() {
            return base.GetHashCode();
        }
        /// <summary>
        /// A SerializableSlimView argument goes to the field-by-field comparison; any other object,
        /// null included, falls back to reference equality, which is false for it.
        /// </summary>
        public override bool Equals(object obj) {
            if (obj != null && obj is SerializableSlimView) {
                return Equals(obj as SerializableSlimView);
            }
            return base.Equals(obj);
        }
        /// <summary>
        /// Doubles match within Util.FuzzEqual's tolerance, the points and vector through their own
        /// Equals, and the flags and render mode exactly; a single differing field makes the views
        /// unequal.
        /// </summary>
        public bool Equals(SerializableSlimView o) {
            if (!(Util.FuzzEqual(mHeight, o.mHeight)
                && Util.FuzzEqual(mWidth, o.mWidth)
                    && mCenterPoint.Equals(o.mCenterPoint)
                    && mTarget.Equals(o.mTarget)
                    && mViewDirection.Equals(o.mViewDirection)
                    && Util.FuzzEqual(mViewTwist, o.mViewTwist)
                    && Util.FuzzEqual(mLensLength, o.mLensLength)
                    && Util.FuzzEqual(mFrontClipDistance, o.mFrontClipDistance)
                    && Util.FuzzEqual(mBackClipDistance, o.mBackClipDistance)
                    && mPerspectiveEnabled.Equals(o.mPerspectiveEnabled)
                    && mFrontClipEnabled.Equals(o.mFrontClipEnabled)
                    && mBackClipEnabled.Equals(o.mBackClipEnabled)
                    && mFrontClipAtEye.Equals(o.mFrontClipAtEye)
                    && mRenderMode.Equals(o.mRenderMode)
                    && mPaperSpaceView.Equals(o.mPaperSpaceView)
                    ))
                return false;
            return true;

        }
        /// <summary>
        /// a - b yields the delta that turns b into a, because the delta constructor subtracts its
        /// first argument from its second. Example: a.Height 10 and b.Height 4 store a height delta
        /// of 6, and b + (a - b) gives 4 + 6 = 10.
        /// </summary>
        public static SerializableViewDelta operator -(SerializableSlimView a,
                                    SerializableSlimView b) {
            return new SerializableViewDelta(b, a);
        }
        /// <summary>
        /// Adding a delta changes the left operand in place through ApplyToView and returns that
        /// same instance, so the snapshot as it was before the addition is not kept.
        /// </summary>
        public static SerializableSlimView operator +(SerializableSlimView a,
                                            SerializableViewDelta d) {
            d.ApplyToView(ref a);
            return a;
        }


        public void SetToView(ViewTableRecord vtr) {
            // A null or read-only record is left alone, so the caller has to open it for write
            // before calling.
            if (vtr == null || !vtr.IsWriteEnabled) 
                return;
            // Comparing against a fresh snapshot of the record skips both the writes and the
            // SetCurrentView call when nothing differs by more than the tolerance.
            SerializableSlimView csv = new SerializableSlimView(vtr);
            if (Equals(csv))
                return;

            // Each setting is assigned only when it differs, so a value already equal within
            // tolerance keeps the record's exact value.
            if (!Util.FuzzEqual(mHeight, vtr.Height))
                vtr.Height = mHeight;
            if (!Util.FuzzEqual(mWidth, vtr.Width))
                vtr.Width = mWidth;
            if (!mCenterPoint.Data.IsEqualTo(vtr.CenterPoint))
                vtr.CenterPoint = mCenterPoint.Data;
            if (!mTarget.Data.IsEqualTo(vtr.Target))
                vtr.Target = mTarget.Data;
            if (!mViewDirection.Data.IsEqualTo(vtr.ViewDirection))
                vtr.ViewDirection = mViewDirection.Data;
            if (!Util.FuzzEqual(mViewTwist, vtr.ViewTwist))
                vtr.ViewTwist = mViewTwist;
            if (!Util.FuzzEqual(mLensLength, vtr.LensLength))
                vtr.LensLength = mLensLength;
            if (!Util.FuzzEqual(mFrontClipDistance, vtr.FrontClipDistance))
                vtr.FrontClipDistance = mFrontClipDistance;
            if (!Util.FuzzEqual(mBackClipDistance, vtr.BackClipDistance))
                vtr.BackClipDistance = mBackClipDistance;

            if (!mPerspectiveEnabled.Equals(vtr.PerspectiveEnabled))
                vtr.PerspectiveEnabled = mPerspectiveEnabled;
            if (!mFrontClipEnabled.Equals(vtr.FrontClipEnabled))
                vtr.FrontClipEnabled = mFrontClipEnabled;
            if (!mBackClipEnabled.Equals(vtr.BackClipEnabled))
                vtr.BackClipEnabled = mBackClipEnabled;
            if (!mFrontClipAtEye.Equals(vtr.FrontClipAtEye))
                vtr.FrontClipAtEye = mFrontClipAtEye;
            if (!mRenderMode.Equals(vtr.RenderMode))
                vtr.RenderMode = mRenderMode;
            if (!mPaperSpaceView.Equals(vtr.IsPaperspaceView))
                vtr.IsPaperspaceView = mPaperSpaceView;
            // workaround for .16  and one solver issue
            try {
                // The updated record is passed to the active document's editor so it becomes the
                // displayed view.
                Application.DocumentManager.MdiActiveDocument.Editor.SetCurrentView(
                            vtr);
            } catch (Autodesk.AutoCAD.Runtime.Exception ex) {
                // NoDeviceHit is ignored silently, any other AutoCAD runtime error is only traced,
                // and exceptions of other types are not caught here.
                if (ex.ErrorStatus != Autodesk.AutoCAD.Runtime.ErrorStatus.NoDeviceHit) {
                    Util.Trace("ErrorStatus is " + ex.ErrorStatus.ToString());
                }
            }

        }


        /// <summary>
        /// These internal accessors let SerializableViewDelta read and adjust each setting field by
        /// field.
        /// </summary>
        internal double Height {
            get { return mHeight; } 
            set { mHeight = value; }
        }

        internal double Width {
            get { return mWidth; } 
            set { mWidth = value; }
        }

        internal SerializablePoint2d CenterPoint {
            get { return mCenterPoint; } 
            set { mCenterPoint = value; }
        }

        internal SerializablePoint3d Target {
            get { return mTarget; } 
            set { mTarget = value; }
        }

        internal SerializableVector3d ViewDirection {
            get { return mViewDirection; } 
            set { mViewDirection = value; }
        }

        internal double ViewTwist {
            get { return mViewTwist; } 
            set { mViewTwist = value; }
        }

        internal double LensLength {
            get { return mLensLength; } 
            set { mLensLength = value; }
        }

        internal double FrontClipDistance {
            get { return mFrontClipDistance; } 
            set { mFrontClipDistance = value; }
        }

        internal double BackClipDistance {
            get { return mBackClipDistance; } 
            set { mBackClipDistance = value; }
        }

        internal bool PerspectiveEnabled {
            get { return mPerspectiveEnabled; } 
            set { mPerspectiveEnabled = value; }
        }

        internal bool FrontClipEnabled {
            get { return mFrontClipEnabled; } 
            set { mFrontClipEnabled = value; }
        }

        internal bool BackClipEnabled {
            get { return mBackClipEnabled; } 
            set { mBackClipEnabled = value; }
        }

        internal bool FrontClipAtEye {
            get { return mFrontClipAtEye; } 
            set { mFrontClipAtEye = value; }
        }

        internal ViewTableRecordRenderMode RenderMode {
            get { return mRenderMode; } 
            set { mRenderMode = value; }
        }

        internal bool IsPaperspaceView {
            get { return mPaperSpaceView; } 
            set { mPaperSpaceView = value; }
        }

    }

}
