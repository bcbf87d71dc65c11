// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: the geometry sinks a drawable emits
// its primitives into. The project supplies the concrete sinks (it converts each primitive); the database's
// objects call them from WorldDraw: lines, polylines, circles, 3-point arcs, elliptical arcs, polygons, text,
// nested drawables (Draw) and model transforms / clip boundaries around block contents.
// What a primitive returns is the sink's own affair (the project's sinks answer true for "handled"): a drawable
// keeps emitting its remaining primitives whatever the answer.
using System;
using Gssoft.Gscad.Colors;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.Runtime;

namespace Gssoft.Gscad.GraphicsInterface
{
    public abstract class Geometry : RXObject
    {
        protected Geometry()
        {
        }

        /// <summary>Product of the model transforms pushed so far.</summary>
        public abstract Matrix3d ModelToWorldTransform { get; }
        public abstract Matrix3d WorldToModelTransform { get; }

        public abstract bool PushModelTransform(Matrix3d matrix);
        /// <summary>Pushes the plane-to-world transform of the plane with this normal (Matrix3d.PlaneToWorld).</summary>
        public abstract bool PushModelTransform(Vector3d normal);
        public abstract bool PopModelTransform();
        public abstract Matrix3d PushOrientationTransform(OrientationBehavior behavior);
        public abstract Matrix3d PushPositionTransform(PositionBehavior behavior, Point3d offset);
        public abstract Matrix3d PushPositionTransform(PositionBehavior behavior, Point2d offset);
        public abstract Matrix3d PushScaleTransform(ScaleBehavior behavior, Point3d extents);
        public abstract Matrix3d PushScaleTransform(ScaleBehavior behavior, Point2d extents);
        public abstract bool PushClipBoundary(ClipBoundary boundary);
        public abstract void PopClipBoundary();

        /// <summary>Draws a nested drawable (an entity of a block, an attribute, a block's record).</summary>
        public abstract bool Draw(Drawable value);

        public abstract bool WorldLine(Point3d startPoint, Point3d endPoint);
        public abstract bool Ray(Point3d point1, Point3d point2);
        public abstract bool Xline(Point3d point1, Point3d point2);
        public abstract bool Polyline(Point3dCollection points, Vector3d normal, IntPtr subEntityMarker);
        /// <summary>Segments fromIndex.. of a database polyline; segments 0 means the whole polyline.</summary>
        public abstract bool Polyline(DatabaseServices.Polyline value, int fromIndex, int segments);
        public abstract bool Polyline(Polyline polylineObj);
        public abstract bool PolyPolyline(PolylineCollection polylineCollection);
        public abstract bool Polygon(Point3dCollection points);
        public abstract bool PolyPolygon(UInt32Collection numPolygonPositions, Point3dCollection polygonPositions,
            UInt32Collection numPolygonPoints, Point3dCollection polygonPoints, EntityColorCollection outlineColors,
            LinetypeCollection outlineTypes, EntityColorCollection fillColors, TransparencyCollection fillOpacities);
        public abstract bool Polypoint(Point3dCollection points, Vector3dCollection normals, IntPtrCollection subentityMarkers);
        public abstract bool RowOfDots(int count, Point3d start, Vector3d step);
        public abstract bool Circle(Point3d center, double radius, Vector3d normal);
        public abstract bool Circle(Point3d firstPoint, Point3d secondPoint, Point3d thirdPoint);
        public abstract bool CircularArc(Point3d center, double radius, Vector3d normal, Vector3d startVector, double sweepAngle, ArcType arcType);
        public abstract bool CircularArc(Point3d startPoint, Point3d pointOnArc, Point3d endPoint, ArcType arcType);
        /// <summary>Major axis = normal.GetPerpendicularVector() turned by tiltDegreeInRads about normal; angles are ellipse parameters.</summary>
        public abstract bool EllipticalArc(Point3d center, Vector3d normal, double majorAxisLength, double minorAxisLength,
            double startDegreeInRads, double endDegreeInRads, double tiltDegreeInRads, ArcType arcType);
        public abstract bool Edge(Curve2dCollection e);
        public abstract bool Shell(Point3dCollection points, IntegerCollection faces, EdgeData edgeData, FaceData faceData,
            VertexData vertexData, bool bAutoGenerateNormals);
        public abstract bool Mesh(int rows, int columns, Point3dCollection points, EdgeData edgeData, FaceData faceData,
            VertexData vertexData, bool bAutoGenerateNormals);
        /// <summary>Text with a style (size, width factor); the box of the string comes from TextStyle.ExtentsBox.</summary>
        public abstract bool Text(Point3d position, Vector3d normal, Vector3d direction, string message, bool raw, TextStyle textStyle);
        public abstract bool Text(Point3d position, Vector3d normal, Vector3d direction, double height, double width,
            double oblique, string message);
        public abstract bool Image(ImageBGRA32 imageSource, Point3d position, Vector3d u, Vector3d v);
        public abstract bool Image(ImageBGRA32 imageSource, Point3d position, Vector3d u, Vector3d v, TransparencyMode transparencyMode);
        public abstract bool OwnerDraw(GdiDrawObject gdiDrawObject, Point3d position, Vector3d u, Vector3d v);
    }

    public abstract class WorldGeometry : Geometry
    {
        protected WorldGeometry()
        {
        }

        public abstract void SetExtents(Extents3d extents);
        public abstract void StartAttributesSegment();
    }

    public abstract class ViewportGeometry : Geometry
    {
        protected ViewportGeometry()
        {
        }

        public abstract bool PolylineEye(Point3dCollection points);
        public abstract bool PolygonEye(Point3dCollection points);
        public abstract bool DeviceContextPolyline(Point3dCollection points);
        public abstract bool DeviceContextPolygon(Point3dCollection points);
        public abstract bool DeviceContextRasterImage(Point3d origin, Vector3d u, Vector3d v, Matrix2d pixelToDc, ObjectId entityId,
            ImageOrg imageOrg, int imageWidth, int imageHeight, short imageColorDepth, bool transparency, ImageSource source,
            Vector3d unrotatedU, ImageOrg origionalImageOrg, Matrix2d unrotatedPixelToDc, int unrotatedImageWidth,
            int unrotatedImageHeight);
    }
}
