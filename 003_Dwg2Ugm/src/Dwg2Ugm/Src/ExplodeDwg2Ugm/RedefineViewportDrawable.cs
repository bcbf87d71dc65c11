/*
 * Supplies two fixed implementations of the CAD graphics interfaces. One is a traits object that
 * keeps whatever values the graphics system assigns. The other is a viewport whose model, world
 * and eye transforms are all identity, so coordinates pass through unchanged. The viewport reports
 * a camera at the origin looking along +Z with +Y up, no perspective, and a linetype scale
 * multiplier of 1. Layer visibility is the only viewport answer that depends on the drawing; it is
 * delegated to SupportUniversal.IsLayerValid.
 */
using System;
using Gssoft.Gscad.Colors;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.EditorInput;
using Gssoft.Gscad.GraphicsInterface;
using Gssoft.Gscad.Runtime;
using Gssoft.Gscad.Geometry;
using GiDrawable = Gssoft.Gscad.GraphicsInterface.Drawable;
using GiDrawableFlags = Gssoft.Gscad.GraphicsInterface.DrawableFlags;
using GiMetafileType = Gssoft.Gscad.GraphicsInterface.MetafileType;

namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// Every trait is a plain auto-property, so setting a color, layer or linetype only stores it.
    /// Nothing is drawn or validated, and values remain readable afterwards.
    /// </summary>
    public class ResolverVpTraits : SubEntityTraits
    {
        public ResolverVpTraits()
        {
        }
        public override Transparency Transparency { get; set; }

        public override ObjectId VisualStyle { get; set; }

        public override EntityColor TrueColor { get; set; }

        public override double Thickness { get; set; }

        public override ShadowFlags ShadowFlags { get; set; }

        public override bool SelectionOnlyGeometry { get; set; }

        public override bool Sectionable { get; set; }

        public override PlotStyleDescriptor PlotStyleDescriptor { get; set; }

        public override ObjectId Material { get; set; }

        public override Mapper Mapper { get; set; }

        public override LineWeight LineWeight { get; set; }

        public override double LineTypeScale { get; set; }

        public override ObjectId LineType { get; set; }

        public override ObjectId Layer { get; set; }

        public override FillType FillType { get; set; }

        public override int DrawFlags { get; set; }

        public override Fill Fill { get; set; }

        public override short Color { get; set; }

        /// <summary>
        /// Selection markers are accepted and discarded.
        /// </summary>
        public override void SetSelectionMarker(IntPtr markerId)
        {

        }
    }

    /// <summary>
    /// Every property returns a constant, so repeated queries always give the same answer
    /// regardless of which entity is being drawn.
    /// </summary>
    public class ResolverVpViewport : global::Gssoft.Gscad.GraphicsInterface.Viewport
    {
        public override Matrix3d WorldToEyeTransform
        {
            get
            {
                return Matrix3d.Identity;
            }
        }

        public override IntPtr ViewportId
        {
            get
            {
                return IntPtr.Zero;
            }
        }

        public override Vector3d ViewDirection
        {
            get
            {
                return Vector3d.ZAxis;
            }
        }

        public override Matrix3d ModelToEyeTransform
        {
            get
            {
                return Matrix3d.Identity;
            }
        }

        public override double LinetypeScaleMultiplier
        {
            get
            {
                return 1.0;
            }
        }

        public override double LinetypeGenerationCriteria
        {
            get
            {
                return 0.0;
            }
        }

        public override bool IsPerspective
        {
            get
            {
                return false;
            }
        }

        public override FrontAndBackClipping FrontAndBackClipping
        {
            get
            {
                return new FrontAndBackClipping();
            }
        }

        public override Matrix3d EyeToWorldTransform
        {
            get
            {
                return Matrix3d.Identity;
            }
        }

        public override Matrix3d EyeToModelTransform
        {
            get
            {
                return Matrix3d.Identity;
            }
        }

        public override Extents2d DeviceContextViewportCorners
        {
            get
            {
                // Fixed corners built from constants, not taken from any real window.
                return new Extents2d(0, 100, 0, 100);
            }
        }

        public override Vector3d CameraUpVector
        {
            get
            {
                return Vector3d.YAxis;
            }
        }

        /// <summary>
        /// One unit along +Z from CameraLocation, which matches ViewDirection.
        /// </summary>
        public override Point3d CameraTarget
        {
            get
            {
                return Point3d.Origin + Vector3d.ZAxis;
            }
        }

        public override Point3d CameraLocation
        {
            get
            {
                return Point3d.Origin;
            }
        }

        public override int AcadWindowId
        {
            get
            {
                return 0;
            }
        }

        /// <summary>
        /// Both perspective conversions return their input, consistent with IsPerspective being
        /// false.
        /// </summary>
        public override Point3d DoInversePerspective(Point3d value)
        {
            return value;
        }

        public override Point3d DoPerspective(Point3d value)
        {
            return value;
        }

        /// <summary>
        /// Reports zero pixels per unit in both directions for any point.
        /// </summary>
        public override Point2d GetNumPixelsInUnitSquare(Point3d givenWorldPoint)
        {
            return Point2d.Origin;
        }


        /// <summary>
        /// A null id short-circuits to false without opening anything. Otherwise the record is
        /// opened read-only, and the result rests entirely on IsLayerValid. An id that is not a
        /// layer reaches that check as null through the "as" cast.
        /// </summary>
        public override bool LayerVisible(ObjectId idLayer)
        {
            bool bVisible = false;
            if (idLayer != ObjectId.Null)
            {
                LayerTableRecord ltr = idLayer.GetObject(OpenMode.ForRead) as LayerTableRecord;
                if (Support.SupportUniversal.IsLayerValid(ltr))
                {
                    bVisible = true;
                }
            }
            return bVisible;
        }
    }
}
