// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: the drawing contexts handed to
// Drawable.WorldDraw/ViewportDraw. The project (the caller of WorldDraw) supplies the concrete contexts; the
// database's objects only read Geometry, SubEntityTraits, RegenType and Context from them.
using System;
using Gssoft.Gscad.Colors;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.Runtime;

namespace Gssoft.Gscad.GraphicsInterface
{
    public abstract class CommonDraw : RXObject
    {
        protected CommonDraw()
        {
        }

        public abstract Geometry RawGeometry { get; }
        public abstract SubEntityTraits SubEntityTraits { get; }
        public abstract Context Context { get; }
        public abstract RegenType RegenType { get; }
        public abstract bool RegenAbort { get; }
        public abstract bool IsDragging { get; }
        public abstract int NumberOfIsolines { get; }

        /// <summary>Largest allowed distance between a curve and its tessellation near pointOnCurve.</summary>
        public abstract double Deviation(DeviationType deviationType, Point3d pointOnCurve);
    }

    public abstract class WorldDraw : CommonDraw
    {
        protected WorldDraw()
        {
        }

        public abstract WorldGeometry Geometry { get; }
    }

    public abstract class ViewportDraw : CommonDraw
    {
        protected ViewportDraw()
        {
        }

        public abstract ViewportGeometry Geometry { get; }
        public abstract Viewport Viewport { get; }
        public abstract ObjectId ViewportObjectId { get; }
        public abstract int SequenceNumber { get; }
        public abstract bool IsValidId(IntPtr id);
    }

    /// <summary>What the drawing is for (database, plotting, clipping ...).</summary>
    public abstract class Context : RXObject
    {
        protected Context()
        {
        }

        public abstract Database Database { get; }
        public abstract bool IsPlotGeneration { get; }
        public abstract bool IsPostScriptOut { get; }
        public abstract bool IsBoundaryClipping { get; }

        /// <summary>
        /// IsNesting, SupportsTrueTypeText, EffectiveColor, ByBlockLineWeight and
        /// ByBlockPlotStyleNameId give fixed answers in this stub (false, true, defaults,
        /// ObjectId.Null) and DisableFastMoveDrag does nothing, while a context of the CAD answers
        /// for the drawing in progress.
        /// </summary>
        public virtual bool IsNesting
        {
            get { return false; }
        }

        public virtual bool SupportsTrueTypeText
        {
            get { return true; }
        }

        public virtual EntityColor EffectiveColor
        {
            get { return default(EntityColor); }
        }

        public virtual LineWeight ByBlockLineWeight
        {
            get { return default(LineWeight); }
        }

        public virtual ObjectId ByBlockPlotStyleNameId
        {
            get { return ObjectId.Null; }
        }

        public virtual void DisableFastMoveDrag()
        {
        }
    }

    /// <summary>The view a ViewportDraw draws for.</summary>
    public abstract class Viewport : RXObject
    {
        protected Viewport()
        {
        }

        public abstract Matrix3d ModelToEyeTransform { get; }
        public abstract Matrix3d EyeToModelTransform { get; }
        public abstract Matrix3d WorldToEyeTransform { get; }
        public abstract Matrix3d EyeToWorldTransform { get; }
        public abstract Point3d CameraLocation { get; }
        public abstract Point3d CameraTarget { get; }
        public abstract Vector3d CameraUpVector { get; }
        public abstract Vector3d ViewDirection { get; }
        public abstract bool IsPerspective { get; }
        public abstract FrontAndBackClipping FrontAndBackClipping { get; }
        public abstract Extents2d DeviceContextViewportCorners { get; }
        public abstract IntPtr ViewportId { get; }
        public abstract int AcadWindowId { get; }
        public abstract double LinetypeScaleMultiplier { get; }
        public abstract double LinetypeGenerationCriteria { get; }
        public abstract Point3d DoPerspective(Point3d point);
        public abstract Point3d DoInversePerspective(Point3d point);
        public abstract Point2d GetNumPixelsInUnitSquare(Point3d point);
        public abstract bool LayerVisible(ObjectId layerId);
    }
}
