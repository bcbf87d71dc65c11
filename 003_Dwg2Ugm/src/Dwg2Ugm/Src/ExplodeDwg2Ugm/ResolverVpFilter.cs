/*
 * Provides the host's viewport drawing objects, so an entity can draw itself for an explode while
 * each primitive it emits is passed on to a ResolverMainDraw. ResolverVpDraw bundles a geometry
 * sink, a context, traits and a viewport, and reports an explode regen with fixed deviation and
 * isoline values. ResolverVpGeometry forwards most primitives to the main draw's Geometry and
 * routes eye-space and point primitives through Polygon. It answers device-context calls and
 * orientation, position and scale pushes itself. ResolverVpGenerator adds a command that picks one
 * entity in the active document and walks its clip filter dictionaries inside transactions.
 */
using System;
using System.Windows;
using Gssoft.Gscad;
using Gssoft.Gscad.Colors;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.Runtime;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.DatabaseServices.Filters;
using Gssoft.Gscad.EditorInput;
using Gssoft.Gscad.GraphicsInterface;
using Gssoft.Gscad.ApplicationServices;
using WildcardMatch;

namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// Draw context given to entities: it reports plot generation, no boundary clipping and no
    /// PostScript output, and returns the database passed to the constructor.
    /// </summary>
    public class ResolverVpContext : Context
    {
        Database mDatabase;

        public ResolverVpContext(Database _db)
        {
            mDatabase = _db;
        }

        /// <summary>
        /// These getter-only auto-properties have no initializer and no setter, so each returns the
        /// default value of its type.
        /// </summary>
        public override bool SupportsTrueTypeText { get; }

        public override bool IsNesting { get; }

        public override EntityColor EffectiveColor { get; }

        public override ObjectId ByBlockPlotStyleNameId { get; }

        public override LineWeight ByBlockLineWeight { get; }

        public override bool IsBoundaryClipping
        {
            get
            {
                return false;
            }
        }

        public override bool IsPostScriptOut
        {
            get
            {
                return false;
            }
        }

        public override bool IsPlotGeneration
        {
            get
            {
                return true;
            }
        }

        public override Database Database
        {
            get
            {
                return mDatabase;
            }
        }

        /// <summary>
        /// Left empty; the owning draw object reports IsDragging as false.
        /// </summary>
        public override void DisableFastMoveDrag()
        {
            ;
        }
    }

    /// <summary>
    /// ViewportDraw passed to an entity's draw routines; it creates one instance of each helper in
    /// the constructor and returns the same instance on every read, so traits an entity sets
    /// through SubEntityTraits can be read back through Traits.
    /// </summary>
    public class ResolverVpDraw :ViewportDraw
    {
        ResolverVpGeometry mVpGeometry;
        ResolverVpContext mVpContext;
        ResolverVpTraits mVpTraits;
        ResolverVpViewport mVpViewport;

        /// <summary>
        /// _mainDraw goes only to the geometry object, which is where all drawing output is routed;
        /// _db only feeds the context's Database.
        /// </summary>
        public ResolverVpDraw(ResolverMainDraw _mainDraw, Database _db)
        {
            mVpGeometry = new ResolverVpGeometry(_mainDraw); 
            mVpContext = new ResolverVpContext(_db);
            mVpTraits = new ResolverVpTraits();
            mVpViewport = new ResolverVpViewport();
        }

        public ResolverVpTraits Traits
        {
            get
            {
                return mVpTraits;
            }
        }

        public override ObjectId ViewportObjectId
        {
            get
            {
                // Builds a new ObjectId from the viewport helper's id on each read.
                return new ObjectId(mVpViewport.ViewportId);
            }
        }

        public override int SequenceNumber
        {
            get
            {
                return 0;
            }
        }

        public override ViewportGeometry Geometry
        {
            get
            {
                return mVpGeometry;
            }
        }

        public override Gssoft.Gscad.GraphicsInterface.Viewport Viewport
        {
            get
            {
                return mVpViewport;
            }
        }
        public override SubEntityTraits SubEntityTraits
        {
            get
            {
                return mVpTraits;
            }
        }
        public override RegenType RegenType
        {
            get
            {
                // Reports an explode regen to the entity being drawn.
                return RegenType.ForExplode;
            }
        }
        public override bool RegenAbort
        {
            get
            {
                return false;
            }
        }
        public override Geometry RawGeometry
        {
            get
            {
                return mVpGeometry;
            }
        }
        public override int NumberOfIsolines
        {
            get
            {
                return 10;
            }
        }
        public override bool IsDragging
        {
            get
            {
                return false;
            }
        }
        public override Context Context
        {
            get
            {
                return mVpContext;
            }
        }
        /// <summary>
        /// Each deviation type falls through the empty switch and gets the same 10.0 tolerance,
        /// whatever point on the curve is given.
        /// </summary>
        public override double Deviation(DeviationType deviationType, Point3d pointOnCurve)
        {
            switch (deviationType)
            {
                case DeviationType.MaxDevForCircle:
                    break;

                case DeviationType.MaxDevForCurve:
                    break;

                case DeviationType.MaxDevForBoundary:
                    break;

                case DeviationType.MaxDevForIsoline:
                    break;

                case DeviationType.MaxDevForFacet:
                    break;
            }

            return 10.0;
        }
        /// <summary>
        /// Any id is accepted as valid.
        /// </summary>
        public override bool IsValidId(IntPtr id)
        {
            return true;
        }
    }

    /// <summary>
    /// Holds a session command that inspects the viewport table and the clip filter of a picked
    /// entity.
    /// </summary>
    public class ResolverVpGenerator
    {
        /// <summary>
        /// The Session flag makes the command run in the application context, so the document,
        /// database and editor are fetched from the active document at call time.
        /// </summary>
        [CommandMethod("TestVp", CommandFlags.Session)]
        public static void TestViewportDraw()
        {
            Document doc = Gssoft.Gscad.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Database db = doc.Database;
            Editor ed = doc.Editor;

            using (Transaction transaction = db.TransactionManager.StartTransaction())
            {
                ViewportTable viewportTable = transaction.GetObject(
                    db.ViewportTableId, OpenMode.ForRead) as ViewportTable;

                // Opens each viewport table record for read inside the outer transaction; null ids
                // are skipped.
                foreach (ObjectId objId in viewportTable)
                {
                    if (objId != ObjectId.Null)
                    {
                        ViewportTableRecord viewportTableRecord = transaction.GetObject(
                            objId, OpenMode.ForRead) as ViewportTableRecord;
                    }
                }

                // SingleOnly ends the prompt after one selection.
                PromptSelectionOptions promptSelectionOptions = new PromptSelectionOptions();
                promptSelectionOptions.SingleOnly = true;
                promptSelectionOptions.SinglePickInSpace = true;
                PromptSelectionResult promptSelectionResult = ed.GetSelection(
                    promptSelectionOptions);
                if (promptSelectionResult != null &&
                    promptSelectionResult.Status == PromptStatus.OK)
                {
                    SelectionSet selectionSet = promptSelectionResult.Value;
                    ObjectId[] SelectObjIdArray = selectionSet.GetObjectIds();
                    for (int i = 0; i < SelectObjIdArray.Length; i++)
                    {
                        if (SelectObjIdArray[i] != ObjectId.Null)
                        {
                            Entity entity = transaction.GetObject(SelectObjIdArray[i], OpenMode.ForRead) as Entity;
                            // Entities whose runtime class name contains IcDbAxisLabel are
                            // exploded into a fresh collection.
                            if (entity != null && entity.GetRXClass().Name.Contains("IcDbAxisLabel"))
                            {
                                DBObjectCollection dBObjectCollection = new DBObjectCollection();
                                entity.Explode(dBObjectCollection);
                            }

                            ResultBuffer resultBuffer = entity.XData;

                            // The clip-filter lookup starts its own transaction, nested inside
                            // this one.
                            GetClipBoundaryInvertedFlag(entity, db);                           
                        }
                    }
                }

                // Commit ends the outer transaction; every object in this method was opened for
                // read.
                transaction.Commit();
            }
        }

        /// <summary>
        /// Looks for a block reference's spatial clip filter by following the extension dictionary,
        /// then the ACAD_FILTER entry, then the SPATIAL entry; a non-block entity, a missing
        /// extension dictionary or a missing key at any level ends the walk without error.
        /// </summary>
        public static bool GetClipBoundaryInvertedFlag(Entity entity, Database db)
        {
            bool boRet = false;
            // Starts its own transaction, which nests under any already open, so everything opened
            // here is read through it and released when it commits.
            using (Transaction transaction = db.TransactionManager.StartTransaction())
            {
                BlockReference br = entity as BlockReference;
                if (br != null && br.ExtensionDictionary != ObjectId.Null)
                {
                    DBDictionary extensionDict = transaction.GetObject(
                         br.ExtensionDictionary, OpenMode.ForRead) as DBDictionary;
                    if (extensionDict != null && extensionDict.Contains("ACAD_FILTER"))
                    {
                        DBDictionary filtrDict = transaction.GetObject(
                            extensionDict.GetAt("ACAD_FILTER"), OpenMode.ForRead) as DBDictionary;
                        if (filtrDict != null && filtrDict.Contains("SPATIAL"))
                        {
                            SpatialFilter spatialFilter = transaction.GetObject(
                                filtrDict.GetAt("SPATIAL"), OpenMode.ForRead) as SpatialFilter;
                            if (spatialFilter != null)
                            {
                                ResultBuffer rb = spatialFilter.XData;
                            }
                        }
                    }
                }

                transaction.Commit();
            }

            return boRet;
        }
    }

    /// <summary>
    /// Geometry sink that relays the entity's primitives to mMainDraw.Geometry; primitive calls
    /// return false whatever the main geometry answers, while the clip-boundary and model-transform
    /// push and pop calls return its result.
    /// </summary>
    public class ResolverVpGeometry : ViewportGeometry
    {
        ResolverMainDraw mMainDraw;
        /// <summary>
        /// Starts as identity and is not reassigned in this class, so both transform properties
        /// yield identity.
        /// </summary>
        Matrix3d mModelToWorldTransform = Matrix3d.Identity;

        public ResolverVpGeometry(ResolverMainDraw _mainDraw)
        {
            mMainDraw = _mainDraw;
        }

        public override Matrix3d WorldToModelTransform
        {
            get
            {
                return mModelToWorldTransform;
            }
        }

        public override Matrix3d ModelToWorldTransform
        {
            get
            {
                return mModelToWorldTransform.Inverse();
            }
        }

        /// <summary>
        /// Device-context primitives are dropped here and nothing is forwarded.
        /// </summary>
        public override bool DeviceContextPolygon(Point3dCollection points)
        {
            return false;
        }

        public override bool DeviceContextPolyline(Point3dCollection points)
        {
            return false;
        }
        public override bool DeviceContextRasterImage(Point3d origin, Vector3d u, 
            Vector3d v, Matrix2d pixel, ObjectId entityId, ImageOrg imageOrg, int imageWidth, int imageHeight, 
            short imageColorDepth, bool transparency, ImageSource source, Vector3d unRotated, ImageOrg originalImage, 
            Matrix2d unRotatedPixel, int unRotatedImageWidth, int unRotatedImageHeight)
        {
            return false;
        }

        /// <summary>
        /// Eye-space polygons are sent on through Polygon with the same points.
        /// </summary>
        public override bool PolygonEye(Point3dCollection points)
        {
            this.Polygon(points);
            return false;
        }
        /// <summary>
        /// PolylineEye also goes through Polygon, so these points reach the main draw as a polygon
        /// rather than a polyline.
        /// </summary>
        public override bool PolylineEye(Point3dCollection points)
        {
            this.Polygon(points);
            return false;
        }

        public override bool Circle(Point3d center, double radius, Vector3d normal)
        {
            mMainDraw.Geometry.Circle(center, radius, normal);
            return false;
        }

        public override bool Circle(Point3d firstPoint, Point3d secondPoint, Point3d thirdPoint)
        {
            mMainDraw.Geometry.Circle(firstPoint, secondPoint, thirdPoint);
            return false;
        }
        public override bool CircularArc(Point3d center, double radius, Vector3d normal, 
            Vector3d startVector, double sweepAngle, ArcType arcType)
        {
            mMainDraw.Geometry.CircularArc(center, radius, normal, 
                startVector, sweepAngle, arcType);
            return false;
        }
        public override bool CircularArc(Point3d start, Point3d point, Point3d endingPoint, ArcType arcType)
        {
            mMainDraw.Geometry.CircularArc(start, point, endingPoint, arcType);
            return false;
        }
        /// <summary>
        /// A nested drawable is passed on whole to the main draw rather than drawn here.
        /// </summary>
        public override bool Draw(Drawable value)
        {
            mMainDraw.Geometry.Draw(value);
            return false;
        }
        public override bool EllipticalArc(Point3d center, Vector3d normal, double majorAxisLength,
            double minorAxisLength, double startDegreeInRads, double endDegreeInRads,
            double tiltDegreeInRads, ArcType arType)
        {
            mMainDraw.Geometry.EllipticalArc(center, normal, majorAxisLength, minorAxisLength, 
                startDegreeInRads, endDegreeInRads, tiltDegreeInRads, arType);
            return false;
        }
        public override bool Image(ImageBGRA32 imageSource, Point3d position, Vector3d u, 
            Vector3d v, TransparencyMode transparencyMode)
        {
            mMainDraw.Geometry.Image(imageSource, position, u, v, transparencyMode);
            return false;
        }
        public override bool Image(ImageBGRA32 imageSource, Point3d position, Vector3d u, Vector3d v)
        {
            mMainDraw.Geometry.Image(imageSource, position, u, v);
            return false;
        }
        public override bool Mesh(int rows, int columns, Point3dCollection points, 
            EdgeData edgeData, FaceData faceData, VertexData vertexData, bool bAutoGenerateNormals)
        {
            mMainDraw.Geometry.Mesh(rows, columns, points, edgeData, faceData, vertexData, bAutoGenerateNormals);
            return false;
        }
        public override bool OwnerDraw(GdiDrawObject gdiDrawObject, Point3d position, Vector3d u, Vector3d v)
        {
            mMainDraw.Geometry.OwnerDraw(gdiDrawObject, position, u, v);
            return false;
        }
        public override bool Polygon(Point3dCollection points)
        {
            mMainDraw.Geometry.Polygon(points);
            return false;
        }
        public override bool Polyline(Point3dCollection points, Vector3d normal, IntPtr subEntityMarker)
        {
            mMainDraw.Geometry.Polyline(points, normal, subEntityMarker);
            return false;
        }
        public override bool Polyline(Gssoft.Gscad.DatabaseServices.Polyline value, int fromIndex, int segments)
        {
            mMainDraw.Geometry.Polyline(value, fromIndex, segments);
            return false;
        }
        public override bool Polyline(Gssoft.Gscad.GraphicsInterface.Polyline polylineObj)
        {
            mMainDraw.Geometry.Polyline(polylineObj);
            return false;
        }
        /// <summary>
        /// A point list reaches the main draw as one polygon through the points; normals and
        /// subentity markers are not passed on.
        /// </summary>
        public override bool Polypoint(Point3dCollection points, Vector3dCollection normals, IntPtrCollection subentityMarkers)
        {
            this.Polygon(points);
            return false;
        }
        public override bool PolyPolygon(UInt32Collection numPolygonPositions, Point3dCollection polygonPositions,
            UInt32Collection numPolygonPoints, Point3dCollection polygonPoints, 
            EntityColorCollection outlineColors, LinetypeCollection outlineTypes, 
            EntityColorCollection fillColors, TransparencyCollection fillOpacities)
        {
            mMainDraw.Geometry.PolyPolygon(numPolygonPositions, polygonPositions, numPolygonPoints, polygonPoints,
                outlineColors, outlineTypes, fillColors, fillOpacities);
            return false;
        }
        public override bool PolyPolyline(PolylineCollection polylineCollection)
        {
            mMainDraw.Geometry.PolyPolyline(polylineCollection);
            return false;
        }
        /// <summary>
        /// Clip and model-transform push and pop calls go straight to the main draw, so their
        /// pairing is kept there.
        /// </summary>
        public override void PopClipBoundary()
        {
            mMainDraw.Geometry.PopClipBoundary();
        }
        public override bool PopModelTransform()
        {
            return mMainDraw.Geometry.PopModelTransform();
        }
        public override bool PushClipBoundary(ClipBoundary boundary)
        {
            return mMainDraw.Geometry.PushClipBoundary(boundary);
        }
        public override bool PushModelTransform(Vector3d normal)
        {
            return mMainDraw.Geometry.PushModelTransform(normal);
        }
        public override bool PushModelTransform(Matrix3d matrix)
        {
            return mMainDraw.Geometry.PushModelTransform(matrix);
        }
        /// <summary>
        /// Orientation, position and scale pushes send nothing to the main draw and return
        /// identity.
        /// </summary>
        public override Matrix3d PushOrientationTransform(OrientationBehavior behavior)
        {
           return Matrix3d.Identity;
        }

        public override Matrix3d PushPositionTransform(PositionBehavior behavior, Point3d offset)
        {
            return Matrix3d.Identity;
        }

        public override Matrix3d PushPositionTransform(PositionBehavior behavior, Point2d offset)
        {
            return Matrix3d.Identity;
        }

        public override Matrix3d PushScaleTransform(ScaleBehavior behavior, Point3d extents)
        {
            return Matrix3d.Identity;
        }

        public override Matrix3d PushScaleTransform(ScaleBehavior behavior, Point2d extents)
        {
            return Matrix3d.Identity;
        }

        public override bool Ray(Point3d point1, Point3d point2)
        {
            mMainDraw.Geometry.Ray(point1, point2);
            return false;
        }
        public override bool RowOfDots(int count, Point3d start, Vector3d step)
        {
            mMainDraw.Geometry.RowOfDots(count, start, step);
            return false;
        }
        public override bool Shell(Point3dCollection points, IntegerCollection faces, 
            EdgeData edgeData, FaceData faceData, VertexData vertexData, bool bAutoGenerateNormals)
        {
            mMainDraw.Geometry.Shell(points, faces, edgeData, faceData, vertexData, bAutoGenerateNormals);
            return false;
        }
        public override bool Text(Point3d position, Vector3d normal, Vector3d direction, 
            double height, double width, double oblique, string message)
        {
            mMainDraw.Geometry.Text(position, normal, direction, height, width, oblique, message);
            return false;
        }
        public override bool Text(Point3d position, Vector3d normal, Vector3d direction, 
            string message, bool raw, TextStyle textStyle)
        {
            mMainDraw.Geometry.Text(position, normal, direction, message, raw, textStyle);
            return false;
        }
        public override bool WorldLine(Point3d startPoint, Point3d endPoint)
        {
            mMainDraw.Geometry.WorldLine(startPoint, endPoint);
            return false;
        }
        public override bool Xline(Point3d point1, Point3d point2)
        {
            mMainDraw.Geometry.Xline(point1, point2);
            return false;
        }
        /// <summary>
        /// Edge curves are neither forwarded nor drawn.
        /// </summary>
        public override bool Edge(Curve2dCollection e)
        {
            return false;
        }
    }
}
