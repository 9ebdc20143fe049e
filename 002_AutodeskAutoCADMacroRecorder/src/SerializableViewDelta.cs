/*
 * Describes the change between two SerializableSlimView snapshots, so a view can be replayed
 * relative to its current state rather than set absolutely. Numbers and geometry are kept as
 * differences, boolean settings as whether they flipped, and render mode as its before and after
 * values. Deltas can be chained with +, tested for having no effect with IsNull, and applied to a
 * snapshot with ApplyToView.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using System;
namespace Autodesk.AutoCAD.MacroRecorder {
    [Serializable]
    public class SerializableViewDelta {
        //only current difference is stored
        double md_Height;
        double md_Width;
        /// <summary>
        /// Center and target are held as vectors because the difference of two points is a
        /// displacement, which ApplyToView adds back onto a point.
        /// </summary>
        SerializableVector2d md_CenterPoint;
        SerializableVector3d md_Target;
        SerializableVector3d md_ViewDirection;

        double md_ViewTwist;
        double md_LensLength;


        double md_FrontClipDistance;
        double md_BackClipDistance;

        /// <summary>
        /// Each flag records only whether the setting changed, not its value, so applying the delta
        /// toggles the target's setting instead of forcing it.
        /// </summary>
        bool mPerspectiveEnabled_changed;
        bool mFrontClipEnabled_changed;
        bool mBackClipEnabled_changed;
        bool mFrontClipAtEye_changed;

        bool mPaperSpaceView_changed;

        
        /// <summary>
        /// Render mode is an enum with no meaningful difference, so both ends are stored and only
        /// the end state is applied.
        /// </summary>
        ViewTableRecordRenderMode mRenderMode_before;
        ViewTableRecordRenderMode mRenderMode_after;

        /// <summary>
        /// Used by operator + to fill in the fields directly.
        /// </summary>
        SerializableViewDelta() {}

        /// <summary>
        /// Every value is v2 minus v1, so the delta carries v1 to v2; a lens length of 50 in v1 and
        /// 35 in v2 stores -15.
        /// </summary>
        public SerializableViewDelta(SerializableSlimView v1,
            SerializableSlimView v2) {
            md_Height = v2.Height - v1.Height;
            md_Width = v2.Width - v1.Width;

            md_CenterPoint = new SerializableVector2d(
                v2.CenterPoint.Data - v1.CenterPoint.Data);
            md_Target = new SerializableVector3d(v2.Target.Data - v1.Target.Data);
            md_ViewDirection = new SerializableVector3d(
                    v2.ViewDirection.Data - v1.ViewDirection.Data);

            md_ViewTwist = v2.ViewTwist - v1.ViewTwist;
            md_LensLength = v2.LensLength - v1.LensLength;

            md_FrontClipDistance = v2.FrontClipDistance - v1.FrontClipDistance;
            md_BackClipDistance = v2.BackClipDistance - v1.BackClipDistance;

            mPerspectiveEnabled_changed = v2.PerspectiveEnabled !=
                    v1.PerspectiveEnabled;
            mFrontClipEnabled_changed = v2.FrontClipEnabled !=
                    v1.FrontClipEnabled;
            mBackClipEnabled_changed = v2.BackClipEnabled !=
                    v1.BackClipEnabled;
            mFrontClipAtEye_changed =  v2.FrontClipAtEye !=
                    v1.FrontClipAtEye;

            mPaperSpaceView_changed = v2.IsPaperspaceView !=
                    v1.IsPaperspaceView;


            mRenderMode_before = v1.RenderMode;
            mRenderMode_after = v2.RenderMode;
        }

        /// <summary>
        /// True only when every number and vector is within its zero tolerance, no flag flipped and
        /// render mode ended where it began, so a height change below Util.FuzzZero's tolerance
        /// counts as no change.
        /// </summary>
        public bool IsNull()  {
            if (Util.FuzzZero(md_Height)
                && Util.FuzzZero(md_Width)
                && md_CenterPoint.Data.IsZeroLength()
                && md_Target.Data.IsZeroLength()
                && md_ViewDirection.Data.IsZeroLength()
                && Util.FuzzZero(md_ViewTwist)
                && Util.FuzzZero(md_LensLength)
                && Util.FuzzZero(md_FrontClipDistance)
                && Util.FuzzZero(md_BackClipDistance)
                && !mPerspectiveEnabled_changed
                && !mFrontClipEnabled_changed
                && !mBackClipEnabled_changed
                && !mFrontClipAtEye_changed
                && mRenderMode_before.Equals(mRenderMode_after)
                && !mPaperSpaceView_changed)
                return true;
            return false;
        }

        /// <summary>
        /// Chains a then b: numbers add up, and render mode runs from a's start to b's end. Flip
        /// flags are XORed, so two flips of one flag cancel out.
        /// </summary>
        public static SerializableViewDelta operator +(SerializableViewDelta a,
                            SerializableViewDelta b) {
            // Example: height deltas of 3 and -1 chain to 2, and render modes A to B followed by B
            // to C chain to A to C.
            SerializableViewDelta d = new SerializableViewDelta();

            d.md_Height = a.md_Height + b.md_Height;
            d.md_Width = a.md_Width + b.md_Width;

            d.md_CenterPoint = new SerializableVector2d(
                    a.md_CenterPoint.Data + b.md_CenterPoint.Data);
            d.md_Target = new SerializableVector3d(a.md_Target.Data 
                            + b.md_Target.Data);
            d.md_ViewDirection = new SerializableVector3d(
                        a.md_ViewDirection.Data + b.md_ViewDirection.Data);

            d.md_ViewTwist = a.md_ViewTwist + b.md_ViewTwist;
            d.md_LensLength = a.md_LensLength + b.md_LensLength;

            d.md_FrontClipDistance = a.md_FrontClipDistance +
                                     b.md_FrontClipDistance;
            d.md_BackClipDistance = a.md_BackClipDistance +
                                     b.md_BackClipDistance;

            d.mPerspectiveEnabled_changed = a.mPerspectiveEnabled_changed
                                    != b.mPerspectiveEnabled_changed;
            d.mFrontClipEnabled_changed = a.mFrontClipEnabled_changed
                                    != b.mFrontClipEnabled_changed;
            d.mBackClipEnabled_changed = a.mBackClipEnabled_changed
                                    != b.mBackClipEnabled_changed;
            d.mFrontClipAtEye_changed = a.mFrontClipAtEye_changed
                                    != b.mFrontClipAtEye_changed;
            d.mPaperSpaceView_changed = a.mPaperSpaceView_changed
                                    != b.mPaperSpaceView_changed;

            d.mRenderMode_before = a.mRenderMode_before;
            d.mRenderMode_after = b.mRenderMode_after;

            return d;
        }

        /// <summary>
        /// A null view, or a delta for which IsNull holds, returns at once, so differences below
        /// tolerance are never added. Otherwise each number is shifted by its difference, so a
        /// height of 10 with a delta of -2 becomes 8.
        /// </summary>
        public void ApplyToView(ref SerializableSlimView v) {
            if (v == null)
                return;
            if (IsNull())
                return;
            v.Height += md_Height;
            v.Width += md_Width;
            v.CenterPoint.Data += md_CenterPoint.Data;
            v.Target.Data += md_Target.Data;
            v.ViewDirection.Data += md_ViewDirection.Data;

            v.ViewTwist += md_ViewTwist;
            v.LensLength += md_LensLength;

            v.FrontClipDistance += md_FrontClipDistance;
            v.BackClipDistance += md_BackClipDistance;

            // A flipped flag toggles the view's current value, so a perspective flip recorded as
            // off to on turns perspective off when applied to a view that already has it on.
            if (mPerspectiveEnabled_changed)
                v.PerspectiveEnabled = !v.PerspectiveEnabled;
            if (mFrontClipEnabled_changed)
                v.FrontClipEnabled = !v.FrontClipEnabled;
            if (mBackClipEnabled_changed)
                v.BackClipEnabled = !v.BackClipEnabled;
            if (mFrontClipAtEye_changed)
                v.FrontClipAtEye = !v.FrontClipAtEye;

            // Render mode is set to the after value only when the delta recorded a change,
            // whatever the view's current mode is.
            if (!mRenderMode_before.Equals(mRenderMode_after))
                v.RenderMode = mRenderMode_after;

            if (mPaperSpaceView_changed) {
                v.IsPaperspaceView = !v.IsPaperspaceView;
            }

        }


    }
}
