/*
 * Receives the geometry primitives that drawing entities emit through WorldDraw and turns them
 * into world-space lines, arcs, circles, ellipses and text, which it hands to mMainDraw.Adder.
 * Draw is the entry point for each drawable. It applies the region filter, pushes naming and
 * component context on the adder and dispatches by entity kind. It then lets the entity's own
 * WorldDraw call back into the primitive overrides here, with ViewportDraw on mVpDraw as the
 * fallback. Push/PopModelTransform build a model-to-world matrix that most primitives apply after
 * dropping Z, and PushClipBoundary keeps a stack of world-space clip polygons that the filters
 * read. Both stacks tag their entries with the handle that Draw stores in mCurHandle before the
 * entity draws, so the entries of an entity that fails partway through can be unwound.
 */
using Dwg2Ugm.Src.Comm;
using Dwg2Ugm.Src.Log;
using Dwg2Ugm.Src.Support;
using Dwg2Ugm.Src.UgmSdk;
using Gssoft.Gscad.Colors;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.GraphicsInterface;
using Gssoft.Gscad.Runtime;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Forms;
using Solid = Gssoft.Gscad.DatabaseServices.Solid;
using Ellipse = Gssoft.Gscad.DatabaseServices.Ellipse;

namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
public class ResolverMainGeometry : WorldGeometry
{
	/// <summary>
	/// Shared draw context: Adder receives all output, and Schedule, FilterComm, Traits, Impx and
	/// the recognizers used in Draw are reached through it.
	/// </summary>
	private ResolverMainDraw mMainDraw;

	/// <summary>
	/// Target for ViewportDraw when an entity's WorldDraw returns false.
	/// </summary>
	private ResolverVpDraw mVpDraw;

	/// <summary>
	/// Handle of the DBObject most recently entered by Draw; PushModelTransform and
	/// PushClipBoundary tag their stack entries with it.
	/// </summary>
	private string mCurHandle;

	/// <summary>
	/// Product of every matrix currently on mHandle2TransformKv_Stack, starting from identity;
	/// applied to model points to get world points.
	/// </summary>
	private Matrix3d mModelToWorldTransform;

	/// <summary>
	/// Each pushed matrix paired with the handle current at the push, so PopModelTransform can undo
	/// it and the exception path can unwind one entity's pushes.
	/// </summary>
	private Stack<KeyValuePair<string, Matrix3d>> mHandle2TransformKv_Stack;

	/// <summary>
	/// Clip info read from the group codes of the last BlockReference entered by Draw;
	/// PushClipBoundary reads it but does not clear it, so it stays until another block reference
	/// replaces it.
	/// </summary>
	private ClipBdInfo mCurClipBdInfo_ByBrGroupCodes;

	/// <summary>
	/// World-space clip polygons with the innermost on top; Draw passes a snapshot array of it to
	/// the filters.
	/// </summary>
	public Stack<ClipBdInfo> mClipBdInfo_Stack;

	private static int mPolyVertices_MaxQtyLim = 100;

	private static double mPolyExt_MinLenLim = 1000.0;

	public ResolverMainGeometry(ResolverMainDraw _mainDraw, ResolverVpDraw _vpDraw)
	{
		this.mMainDraw = _mainDraw;
		this.mVpDraw = _vpDraw;
		this.mCurHandle = "";
		this.mModelToWorldTransform = Matrix3d.Identity;
		this.mHandle2TransformKv_Stack = new Stack<KeyValuePair<string, Matrix3d>>();
		this.mCurClipBdInfo_ByBrGroupCodes = null;
		this.mClipBdInfo_Stack = new Stack<ClipBdInfo>();
	}

	public string CurHandle
	{
		get
		{
			return this.mCurHandle;
		}
		set
		{
			this.mCurHandle = value;
		}
	}

	public override Matrix3d ModelToWorldTransform
	{
		get
		{
			return this.mModelToWorldTransform;
		}
	}

	public override Matrix3d WorldToModelTransform
	{
		get
		{
			return this.mModelToWorldTransform.Inverse();
		}
	}

	public override bool Circle(Point3d firstPoint, Point3d secondPoint, Point3d thirdPoint)
	{
		// Only the center and radius of the arc through the three points are used, since the other
		// overload ignores the normal.
		CircularArc3d circularArc3d = new CircularArc3d(firstPoint, secondPoint, thirdPoint);
		this.Circle(circularArc3d.Center, circularArc3d.Radius, circularArc3d.Normal);
		return true;
	}

	public override bool Circle(Point3d center, double radius, Vector3d normal)
	{
		// Z is dropped before the transform is applied.
		Point3d flatCenter = new Point3d(center.X, center.Y, 0.0);
		Point3d worldCenter = this.ModelToWorldTransform * flatCenter;
		double worldRadius = radius;
		double scale = this.ModelToWorldTransform.GetScale();
		// Radius is scaled only when the transform scale differs from 1 by more than 0.001: scale
		// 2 turns radius 5 into 10, while scale 1.0005 keeps 5.
		if (Math.Abs(scale - 1.0) > 0.001)
		{
			worldRadius = radius * scale;
		}
		Layer ugmLayer = this.mMainDraw.Adder.GetUgmLayer(null);
		RenderMaterial ugmMaterial = this.mMainDraw.Adder.GetUgmMaterial();
		this.mMainDraw.Adder.AddValid2Ugm_Circle(ugmLayer, ugmMaterial, worldCenter, worldRadius);
		return true;
	}

	public override bool CircularArc(Point3d startPoint, Point3d pointOnArc, Point3d endPoint, ArcType arcType)
	{
		CircularArc3d geoArc_PosZ_ByParamsMat = SupportGeoSpace.GetGeoArc_PosZ_ByParamsMat(startPoint, pointOnArc, endPoint, this.ModelToWorldTransform);
		Layer ugmLayer = this.mMainDraw.Adder.GetUgmLayer(null);
		RenderMaterial ugmMaterial = this.mMainDraw.Adder.GetUgmMaterial();
		this.mMainDraw.Adder.AddValid2Ugm_Arc(ugmLayer, ugmMaterial, geoArc_PosZ_ByParamsMat);
		// ArcSimple adds only the arc; ArcSector also adds two radii from the center to the ends
		// and ArcChord the line joining the ends, all taken from the transformed arc.
		switch (arcType)
		{
		case ArcType.ArcSector:
			this.mMainDraw.Adder.AddValid2Ugm_Line(ugmLayer, ugmMaterial, geoArc_PosZ_ByParamsMat.Center, geoArc_PosZ_ByParamsMat.StartPoint);
			this.mMainDraw.Adder.AddValid2Ugm_Line(ugmLayer, ugmMaterial, geoArc_PosZ_ByParamsMat.Center, geoArc_PosZ_ByParamsMat.EndPoint);
			break;
		case ArcType.ArcChord:
			this.mMainDraw.Adder.AddValid2Ugm_Line(ugmLayer, ugmMaterial, geoArc_PosZ_ByParamsMat.StartPoint, geoArc_PosZ_ByParamsMat.EndPoint);
			break;
		}
		return true;
	}

	public override bool CircularArc(Point3d center, double radius, Vector3d normal, Vector3d startVector, double sweepAngle, ArcType arcType)
	{
		// Converts to the three-point form, where the midpoint fixes which side the arc runs on.
		// With sweep π/2 the end is the unit start direction turned 90° about the normal and the
		// midpoint turned 45°, both at the given radius.
		Vector3d startDirection = startVector.GetNormal();
		Point3d startPoint = center + startDirection * radius;
		Point3d endPoint = center + startDirection.RotateBy(sweepAngle, normal) * radius;
		Point3d midPoint = center + startDirection.RotateBy(sweepAngle / 2.0, normal) * radius;
		return this.CircularArc(startPoint, midPoint, endPoint, arcType);
	}

	public override bool Draw(Drawable value)
	{
		DBObject dbobject = value as DBObject;
		Entity entity = value as Entity;
		BlockReference blockReference = value as BlockReference;
		Hatch hatch = value as Hatch;
		Ellipse ellipse = value as Ellipse;
		Solid solid = value as Solid;
		Gssoft.Gscad.DatabaseServices.Viewport viewport = value as Gssoft.Gscad.DatabaseServices.Viewport;
		bool result = false;
		// Progress is updated before filtering, so filtered drawables are counted too; entity is
		// null for drawables that are not entities.
		this.mMainDraw.Schedule.UpdateSch(entity);
		// A filtered drawable returns true before any push, so nothing has to be popped for it.
		if (ResolverFilterComm.IsFlt_Drawable(value, this.ModelToWorldTransform, this.mMainDraw.FilterComm.mRectROI, this.mClipBdInfo_Stack.ToArray(), this.mMainDraw.Ps))
		{
			return true;
		}
		if (dbobject != null)
		{
			// Set before the entity draws, so the transforms and clips it pushes are tagged with
			// its handle.
			this.mCurHandle = dbobject.Handle.ToString();
		}
		if (blockReference != null)
		{
			this.mCurClipBdInfo_ByBrGroupCodes = SupportUniversal.GetClipBdInfo_ByBrGroupCodes(blockReference);
		}
		// These pushes and StartComponent are undone in reverse order at the end; every branch
		// below, including the exception path, falls through to those pops.
		this.mMainDraw.Adder.PushBtrName_LnpS(value);
		this.mMainDraw.Adder.PushImpRxClassName_LnpS(value);
		this.mMainDraw.Adder.PushBr_BrS(value);
		this.mMainDraw.Impx.PushRxClassName_RcnS(value);
		this.mMainDraw.Adder.StartComponent(value);
		// Lets the drawable set its traits on the shared Traits object before its geometry is
		// emitted.
		value.SetAttributes(this.mMainDraw.Traits);
		// Axis grid, compass and auto-recognition inspect the entity with the current transform
		// before its geometry is dispatched.
		this.mMainDraw.AxisGrid.ResovleAxes4UgmAdd(entity, this.ModelToWorldTransform, this.mMainDraw.FilterComm.mRectROI != null, this.mMainDraw.FilterComm.mIsTangent);
		this.mMainDraw.CompassCollec.ResovleComp4UgmAdd(entity, this.ModelToWorldTransform, this.mMainDraw.FilterComm.mRectROI != null, this.mMainDraw.FilterComm.mIsTangent);
		this.mMainDraw.AutoRecogDrawing.AutoRecog4Add(value, this.mMainDraw.Adder.mLayerNamePrefix_Stack, this.ModelToWorldTransform, this.mClipBdInfo_Stack.ToArray(), this.mMainDraw.FilterComm.mRectROI, this.mMainDraw.FilterComm.mIsTangent, this.mMainDraw.Ps);
		if (ellipse != null)
		{
			// Tilt is the angle from the reference axis to the major axis, measured about the
			// ellipse normal; the X axis is negated when the normal's Z is zero or negative.
			Vector3d refAxis = ellipse.Normal.Z > 0.0 ? Vector3d.XAxis : Vector3d.XAxis.Negate();
			double tiltAngle = refAxis.GetAngleTo(ellipse.MajorAxis, ellipse.Normal);
			this.EllipticalArc(ellipse.Center, ellipse.Normal, ellipse.MajorRadius, ellipse.MinorRadius, ellipse.StartParam, ellipse.EndParam, tiltAngle, ArcType.ArcSimple);
		}
		else if (hatch != null)
		{
			this.mMainDraw.Adder.AddValid2Ugm_Hatch(hatch, this.mModelToWorldTransform);
		}
		else if (solid != null)
		{
			this.mMainDraw.Adder.ClassifySolid4Merge_ByLayerNameNew(solid, this.ModelToWorldTransform);
		}
		else if (viewport != null)
		{
			this.mMainDraw.Adder.AddVpPs(viewport, this.WorldToModelTransform);
		}
		else
		{
			if (blockReference != null)
			{
				// Attribute references are drawn first, each through Draw, before the block's own
				// geometry.
				this.ResolveAttrRef(blockReference);
			}
			// Entities whose implementation holds a hatch are exploded and their pieces drawn one
			// by one instead of calling WorldDraw.
			if (ResolverImpx.IfImpxContainsHatch(value))
			{
				this.ExploDbObjsMainDraw(value);
			}
			else
			{
				try
				{
					// WorldDraw calls back into the primitive overrides here. Its result is what
					// Draw returns; the ellipse, hatch, solid, viewport and explode branches
					// return false.
					result = value.WorldDraw(this.mMainDraw);
					if (!result)
					{
						value.ViewportDraw(this.mVpDraw);
					}
				}
				catch (System.Exception ex)
				{
					// The failure is logged with thread id and stack trace, and the entity is then
					// exploded so its pieces can still be drawn.
					UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>
					{
						string.Format("ThreadId: {0}", Thread.CurrentThread.ManagedThreadId),
						string.Format("StackTrace:{0}\nMessage:{1}\n", ex.StackTrace, ex.Message)
					});
					this.ExploDbObjsMainDraw_WhenExcep(value);
				}
			}
		}
		this.mMainDraw.Adder.EndComponent(value);
		this.mMainDraw.Impx.PopRxClassName_RcnS(value);
		this.mMainDraw.Adder.PopBr_BrS(value);
		this.mMainDraw.Adder.PopImpRxClassName_LnpS(value);
		this.mMainDraw.Adder.PopBtrName_LnpS(value);
		return result;
	}

	public void ResolveAttrRef(BlockReference br)
	{
		// Does nothing when the reference has no attributes.
		if (br != null && br.AttributeCollection != null && br.AttributeCollection.Count > 0)
		{
			// References are opened read-only in one transaction that is committed after all of
			// them are drawn; null ids are skipped, and objects that are not AttributeReference
			// are ignored.
			using (Transaction transaction = this.mMainDraw.Context.Database.TransactionManager.StartTransaction())
			{
				for (int i = 0; i < br.AttributeCollection.Count; i++)
				{
					if (!(br.AttributeCollection[i] == ObjectId.Null))
					{
						AttributeReference attributeReference = transaction.GetObject(br.AttributeCollection[i], OpenMode.ForRead) as AttributeReference;
						if (attributeReference != null)
						{
							this.Draw(attributeReference);
						}
					}
				}
				transaction.Commit();
			}
		}
	}

	public void ExploDbObjsMainDraw(Drawable value)
	{
		Entity entity = value as Entity;
		if (entity != null)
		{
			DBObjectCollection dboc = new DBObjectCollection();
			// Explode fills dboc with new pieces. Each Entity piece goes through Draw, so it gets
			// filtering and component handling like any other drawable; non-entity pieces are
			// skipped, and a drawable that is not an Entity adds nothing.
			entity.Explode(dboc);
			for (int i = 0; i < dboc.Count; i++)
			{
				Entity explodedEntity = dboc[i] as Entity;
				if (explodedEntity != null)
				{
					this.Draw(explodedEntity);
				}
			}
		}
	}

	public void ExploDbObjsMainDraw_WhenExcep(Drawable value)
	{
		DBObject dbobject = value as DBObject;
		if (dbobject != null)
		{
			// WorldDraw threw partway through, so pushes made for this object may never have been
			// popped. Matching entries are unwound by handle: transforms before the exploded pieces,
			// which are already in the owner's space, are drawn, clip entries after them, so the
			// stacks are balanced before the caller's EndComponent and Pop calls.
			while (this.mHandle2TransformKv_Stack.Count != 0 && dbobject.Handle.ToString() == this.mHandle2TransformKv_Stack.Peek().Key)
			{
				this.PopModelTransform();
			}
			this.ExploDbObjsMainDraw(value);
			while (this.mClipBdInfo_Stack.Count != 0 && dbobject.Handle.ToString() == this.mClipBdInfo_Stack.Peek().mHandle)
			{
				this.PopClipBoundary();
			}
		}
	}

	public override bool EllipticalArc(Point3d center, Vector3d normal, double majorAxisLength, double minorAxisLength, double startDegreeInRads, double endDegreeInRads, double tiltDegreeInRads, ArcType arcType)
	{
		// The frame is rebuilt from the normal: a unit vector perpendicular to it, turned by the
		// tilt about the normal, gives the major direction, and normal × major gives the minor
		// one.
		Vector3d majorDirection = normal.GetPerpendicularVector().GetNormal();
		majorDirection = Matrix3d.Rotation(tiltDegreeInRads, normal, Point3d.Origin) * majorDirection;
		Vector3d minorDirection = normal.CrossProduct(majorDirection).GetNormal();
		// Tolerance is 1% of the major axis length, e.g. 2 for length 200. The same value is used
		// for the circularity test and for the closed-arc test below.
		Tolerance tolerance = new Tolerance(majorAxisLength / 100.0, majorAxisLength / 100.0);
		EllipticalArc3d ellipticalArc3d = new EllipticalArc3d(center, majorDirection, minorDirection, majorAxisLength, minorAxisLength, startDegreeInRads, endDegreeInRads);
		// Near-circular arcs go to the circle and arc primitives, which apply the model-to-world
		// transform themselves.
		if (ellipticalArc3d.IsCircular(tolerance))
		{
			// Ends closer than 1% of the major length count as a full circle. GetSamplePoints(4)
			// gives start, one third, two thirds and end, and the start plus the two inner samples
			// define the circle.
			if (ellipticalArc3d.StartPoint.DistanceTo(ellipticalArc3d.EndPoint) < majorAxisLength / 100.0)
			{
				PointOnCurve3d[] samplePoints = ellipticalArc3d.GetSamplePoints(4);
				return this.Circle(ellipticalArc3d.StartPoint, samplePoints[1].GetPoint(), samplePoints[2].GetPoint());
			}
			// Otherwise the middle of three samples fixes which side the arc runs on.
			return this.CircularArc(ellipticalArc3d.StartPoint, ellipticalArc3d.GetSamplePoints(3)[1].GetPoint(), ellipticalArc3d.EndPoint, arcType);
		}
		else
		{
			// Non-circular arcs are transformed to world space by the helper, and its center and
			// ends feed the sector and chord lines.
			EllipticalArc3d geoElArc_ByGeoElArcMat = SupportGeoSpace.GetGeoElArc_ByGeoElArcMat(ellipticalArc3d, this.ModelToWorldTransform);
			Layer ugmLayer = this.mMainDraw.Adder.GetUgmLayer(null);
			RenderMaterial ugmMaterial = this.mMainDraw.Adder.GetUgmMaterial();
			// The elliptical arc is added only when layer and material are both non-null, while
			// the sector and chord lines below are added in any case.
			if (ugmLayer != null && ugmMaterial != null)
			{
				this.mMainDraw.Adder.AddValid2Ugm_EllipticalArc(ugmLayer, ugmMaterial, geoElArc_ByGeoElArcMat);
			}
			Point3d worldCenter = geoElArc_ByGeoElArcMat.Center;
			Point3d startPoint = geoElArc_ByGeoElArcMat.StartPoint;
			Point3d endPoint = geoElArc_ByGeoElArcMat.EndPoint;
			switch (arcType)
			{
			case ArcType.ArcSector:
				this.mMainDraw.Adder.AddValid2Ugm_Line(ugmLayer, ugmMaterial, worldCenter, startPoint);
				this.mMainDraw.Adder.AddValid2Ugm_Line(ugmLayer, ugmMaterial, worldCenter, endPoint);
				break;
			case ArcType.ArcChord:
				this.mMainDraw.Adder.AddValid2Ugm_Line(ugmLayer, ugmMaterial, startPoint, endPoint);
				break;
			}
			return true;
		}
	}

	public override bool Image(ImageBGRA32 imageSource, Point3d position, Vector3d u, Vector3d v, TransparencyMode transparencyMode)
	{
		// Images are discarded; nothing is added.
		return true;
	}

	public override bool Image(ImageBGRA32 imageSource, Point3d position, Vector3d u, Vector3d v)
	{
		return true;
	}

	public override bool Mesh(int rows, int columns, Point3dCollection points, EdgeData edgeData, FaceData faceData, VertexData vertexData, bool bAutoGenerateNormals)
	{
		// Meshes are discarded; nothing is added.
		return true;
	}

	public override bool OwnerDraw(GdiDrawObject gdiDrawObject, Point3d position, Vector3d u, Vector3d v)
	{
		// GDI owner-draw content is discarded.
		return true;
	}

	public override bool Polygon(Point3dCollection points)
	{
		bool result;
		// The whole polygon is tested against the region once; when it is filtered, nothing is
		// added.
		if (this.mMainDraw.FilterComm.IsPolyFlt_ROI(points, this.mModelToWorldTransform, this.mMainDraw.Ps, this.mMainDraw.FilterComm.mRectROI))
		{
			result = true;
		}
		else
		{
			List<Point3d> worldPoints = new List<Point3d>();
			for (int i = 0; i < points.Count; i++)
			{
				Point3d flatPoint = new Point3d(points[i].X, points[i].Y, 0.0);
				worldPoints.Add(this.ModelToWorldTransform * flatPoint);
			}
			// Consecutive points are joined and the last is joined back to the first, so points A,
			// B, C give AB, BC and CA.
			for (int j = 0; j < worldPoints.Count - 1; j++)
			{
				this.WorldLine(worldPoints[j], worldPoints[j + 1]);
			}
			this.WorldLine(worldPoints[worldPoints.Count - 1], worldPoints[0]);
			result = true;
		}
		return result;
	}

	public override bool Polyline(Point3dCollection points, Vector3d normal, IntPtr subEntityMarker)
	{
		bool result;
		if (this.mMainDraw.FilterComm.IsPolyFlt_ROI(points, this.mModelToWorldTransform, this.mMainDraw.Ps, this.mMainDraw.FilterComm.mRectROI))
		{
			result = true;
		}
		else
		{
			List<Point3d> worldPoints = new List<Point3d>();
			foreach (Point3d point in points)
			{
				Point3d flatPoint = new Point3d(point.X, point.Y, 0.0);
				worldPoints.Add(this.ModelToWorldTransform * flatPoint);
			}
			// Open chain: n points give n−1 lines and no closing edge; a single point adds
			// nothing.
			for (int i = 0; i < worldPoints.Count - 1; i++)
			{
				this.WorldLine(worldPoints[i], worldPoints[i + 1]);
			}
			result = true;
		}
		return result;
	}

	public override bool Polyline(Gssoft.Gscad.DatabaseServices.Polyline value, int fromIndex, int segments)
	{
		// Zero segments means the whole polyline. Only then is the region filter applied, and
		// segments becomes the vertex count.
		if (segments == 0)
		{
			if (this.mMainDraw.FilterComm.IsPolyFlt_ROI(value, this.mModelToWorldTransform, this.mMainDraw.Ps, this.mMainDraw.FilterComm.mRectROI))
			{
				return true;
			}
			segments = value.NumberOfVertices;
		}
		// segments works as the exclusive end index, not as a count from fromIndex: fromIndex 2
		// with segments 3 draws only segment 2. The loop stops at the first Empty segment, which
		// adds nothing.
		for (int i = fromIndex; i < segments; i++)
		{
			SegmentType segmentType = value.GetSegmentType(i);
			if (segmentType != SegmentType.Line)
			{
				if (segmentType == SegmentType.Arc)
				{
					this.AddArcSegment(value, i);
				}
			}
			else
			{
				this.AddLineSegment(value, i);
			}
			if (segmentType == SegmentType.Empty)
			{
				break;
			}
		}
		if (fromIndex == 0 && segments == 0 && value.Closed)
		{
			Point3d firstVertex = value.GetPoint3dAt(0);
			Point3d lastVertex = value.GetPoint3dAt(value.NumberOfVertices - 1);
			Point3d flatFirst = new Point3d(firstVertex.X, firstVertex.Y, 0.0);
			Point3d flatLast = new Point3d(lastVertex.X, lastVertex.Y, 0.0);
			if (flatFirst != flatLast)
			{
				Point3d worldFirst = this.ModelToWorldTransform * flatFirst;
				Point3d worldLast = this.ModelToWorldTransform * flatLast;
				this.WorldLine(worldLast, worldFirst);
			}
		}
		return true;
	}

	public void AddLineSegment(Gssoft.Gscad.DatabaseServices.Polyline value, int index)
	{
		// Only Line segments are added; any other segment type adds nothing.
		SegmentType segmentType = value.GetSegmentType(index);
		if (segmentType == SegmentType.Line)
		{
			Point3d startPoint = Point3d.Origin;
			Point3d endPoint = Point3d.Origin;
			try
			{
				// The 3D segment is tried first and the 2D segment is the fallback; either way Z
				// is set to 0 before the transform. When both fail, a warning box is shown and the
				// segment is skipped.
				LineSegment3d lineSegment3d = value.GetLineSegmentAt(index);
				startPoint = new Point3d(lineSegment3d.StartPoint.X, lineSegment3d.StartPoint.Y, 0.0);
				endPoint = new Point3d(lineSegment3d.EndPoint.X, lineSegment3d.EndPoint.Y, 0.0);
			}
			catch (System.Exception)
			{
				try
				{
					LineSegment2d lineSegment2d = value.GetLineSegment2dAt(index);
					startPoint = new Point3d(lineSegment2d.StartPoint.X, lineSegment2d.StartPoint.Y, 0.0);
					endPoint = new Point3d(lineSegment2d.EndPoint.X, lineSegment2d.EndPoint.Y, 0.0);
				}
				catch (System.Exception)
				{
					MessageBox.Show("Regenerate line failed!", "Warning!");
					return;
				}
			}
			Point3d worldStart = this.ModelToWorldTransform * startPoint;
			Point3d worldEnd = this.ModelToWorldTransform * endPoint;
			this.WorldLine(worldStart, worldEnd);
		}
	}

	public void AddArcSegment(Gssoft.Gscad.DatabaseServices.Polyline value, int index)
	{
		SegmentType segmentType = value.GetSegmentType(index);
		if (segmentType == SegmentType.Arc)
		{
			try
			{
				// The arc is passed as start, middle sample and end, and CircularArc applies the
				// transform. The 2D query is the fallback, and a warning box ends the attempt when
				// both fail.
				CircularArc3d arc3d = value.GetArcSegmentAt(index);
				this.CircularArc(arc3d.StartPoint, arc3d.GetSamplePoints(3)[1].GetPoint(), arc3d.EndPoint, ArcType.ArcSimple);
			}
			catch (System.Exception)
			{
				try
				{
					CircularArc2d arc2d = value.GetArcSegment2dAt(index);
					Point3d startPoint = new Point3d(arc2d.StartPoint.X, arc2d.StartPoint.Y, 0.0);
					Point2d midPoint2d = arc2d.GetSamplePoints(3)[1];
					Point3d midPoint = new Point3d(midPoint2d.X, midPoint2d.Y, 0.0);
					Point3d endPoint = new Point3d(arc2d.EndPoint.X, arc2d.EndPoint.Y, 0.0);
					this.CircularArc(startPoint, midPoint, endPoint, ArcType.ArcSimple);
				}
				catch (System.Exception)
				{
					MessageBox.Show("Regenerate arc failed!", "Warning!");
					return;
				}
			}
		}
	}

	public override bool Polyline(Gssoft.Gscad.GraphicsInterface.Polyline polyline)
	{
		bool result;
		// Same as the point-collection overload, but returns false once lines are added and true
		// only when the polyline is filtered.
		if (this.mMainDraw.FilterComm.IsPolyFlt_ROI(polyline.Points, this.mModelToWorldTransform, this.mMainDraw.Ps, this.mMainDraw.FilterComm.mRectROI))
		{
			result = true;
		}
		else
		{
			List<Point3d> worldPoints = new List<Point3d>();
			foreach (Point3d point in polyline.Points)
			{
				Point3d flatPoint = new Point3d(point.X, point.Y, 0.0);
				worldPoints.Add(this.ModelToWorldTransform * flatPoint);
			}
			for (int i = 0; i < worldPoints.Count - 1; i++)
			{
				this.WorldLine(worldPoints[i], worldPoints[i + 1]);
			}
			result = false;
		}
		return result;
	}

	public override bool Polypoint(Point3dCollection points, Vector3dCollection normals, IntPtrCollection subentityMarkers)
	{
		return true;
	}

	public override bool PolyPolygon(UInt32Collection numPolygonPositions, Point3dCollection polygonPositions, UInt32Collection numPolygonPoints, Point3dCollection polygonPoints, EntityColorCollection outlineColors, LinetypeCollection outlineTypes, EntityColorCollection fillColors, TransparencyCollection fillOpacities)
	{
		return true;
	}

	public override bool PolyPolyline(PolylineCollection polylineCollection)
	{
		// Each polyline is drawn through the graphics-interface Polyline overload; its return
		// value is ignored.
		for (int i = 0; i < polylineCollection.Count; i++)
		{
			Gssoft.Gscad.GraphicsInterface.Polyline polyline = polylineCollection[i];
			this.Polyline(polyline);
		}
		return true;
	}

	public override void PopClipBoundary()
	{
		// Removes the top clip polygon; pushes and pops must balance, since Stack.Pop throws on an
		// empty stack.
		this.mClipBdInfo_Stack.Pop();
	}

	public override bool PopModelTransform()
	{
		// Undoes the latest push by multiplying by the inverse of the stored matrix: after pushes
		// T1 then T2 the transform is T1·T2, and one pop leaves T1. Popping an empty stack does
		// nothing.
		if (this.mHandle2TransformKv_Stack.Count > 0)
		{
			Matrix3d value = this.mHandle2TransformKv_Stack.Pop().Value;
			this.mModelToWorldTransform *= value.Inverse();
		}
		return true;
	}

	public override bool PushClipBoundary(ClipBoundary boundary)
	{
		// The entry is tagged with the current handle and uses the group-code info captured from
		// the last block reference.
		string currentHandle = this.mCurHandle;
		ClipBdInfo clipBdInfo_ByBrGroupCodes = this.mCurClipBdInfo_ByBrGroupCodes;
		List<Point2d> boundaryPoly = new List<Point2d>();
		List<Point2d> groupCodePoly = new List<Point2d>();
		bool inverted = false;
		Matrix3d clipToWorld = Matrix3d.Identity;
		if (boundary != null)
		{
			boundaryPoly = new List<Point2d>(boundary.GetAptPoints().ToArray());
			// One matrix maps both polygons to world space: it undoes clip space, then the block
			// reference transform, then applies the current model-to-world transform. With a null
			// boundary the matrix is identity and the boundary list stays empty.
			clipToWorld = this.ModelToWorldTransform * boundary.TransformInverseBlockRefXForm * boundary.TransformToClipSpace.Inverse();
		}
		if (clipBdInfo_ByBrGroupCodes != null)
		{
			groupCodePoly = clipBdInfo_ByBrGroupCodes.mPoly;
			inverted = clipBdInfo_ByBrGroupCodes.mInvertedFlag;
		}
		// A two-point list is expanded by GetPolyFromLdru before transforming.
		if (boundaryPoly.Count == 2)
		{
			boundaryPoly = SupportGeoPlane.GetPolyFromLdru(boundaryPoly);
		}
		if (groupCodePoly.Count == 2)
		{
			groupCodePoly = SupportGeoPlane.GetPolyFromLdru(groupCodePoly);
		}
		List<Point2d> worldBoundaryPoly = SupportGeoPlane.TransPoly(boundaryPoly, clipToWorld);
		List<Point2d> worldGroupCodePoly = SupportGeoPlane.TransPoly(groupCodePoly, clipToWorld);
		List<Point2d> clipPoly = new List<Point2d>();
		// The group-code polygon is used when present and different from the boundary polygon;
		// when the two are equal, or no group-code polygon exists, the boundary polygon is used.
		if (worldGroupCodePoly != null && worldGroupCodePoly.Count != 0)
		{
			if (SupportGeoPlane.ArePolysSame(worldBoundaryPoly, worldGroupCodePoly))
			{
				clipPoly = worldBoundaryPoly;
			}
			else
			{
				clipPoly = worldGroupCodePoly;
			}
		}
		else
		{
			clipPoly = worldBoundaryPoly;
		}
		// The inverted flag comes only from group codes and is false otherwise.
		this.mClipBdInfo_Stack.Push(new ClipBdInfo(currentHandle, boundary, clipPoly, inverted));
		return true;
	}

	public override bool PushModelTransform(Vector3d normal)
	{
		// Plane-to-world matrix for the normal, pushed like any other matrix.
		Matrix3d matrix3d = Matrix3d.PlaneToWorld(normal);
		return this.PushModelTransform(matrix3d);
	}

	public override bool PushModelTransform(Matrix3d matrix)
	{
		Matrix3d flatMatrix = matrix;
		// A Z translation over 1 in magnitude is dropped: entries[11] is row 2, column 3 of the
		// row-major array, so a Z shift of 250 becomes 0 while 0.5 is kept.
		if (Math.Abs(matrix[2, 3]) > 1.0)
		{
			double[] entries = matrix.ToArray();
			entries[11] = 0.0;
			flatMatrix = new Matrix3d(entries);
		}
		// The stored matrix is exactly the one composed, so the inverse in PopModelTransform
		// cancels it.
		Matrix3d validMatrixWhenIncludeNaN = SupportGeoSpace.GetValidMatrixWhenIncludeNaN(flatMatrix);
		this.mHandle2TransformKv_Stack.Push(new KeyValuePair<string, Matrix3d>(this.mCurHandle, validMatrixWhenIncludeNaN));
		// Composed on the right, so the new matrix acts on model points before the earlier ones.
		this.mModelToWorldTransform *= validMatrixWhenIncludeNaN;
		return true;
	}

	public override Matrix3d PushOrientationTransform(OrientationBehavior behavior)
	{
		// Behavior-based transforms are not applied: identity is returned and nothing is pushed,
		// here and in the overloads below.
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
		// Rays are ignored.
		return true;
	}

	public override bool RowOfDots(int count, Point3d start, Vector3d step)
	{
		// Dot rows are ignored.
		return true;
	}

	public override bool Shell(Point3dCollection points, IntegerCollection faces, EdgeData edgeData, FaceData faceData, VertexData vertexData, bool bAutoGenerateNormals)
	{
		// Points are flattened, transformed and deduplicated by HashablePoint key built with 1.0;
		// each new key gets the next index in first-seen order.
		Dictionary<HashablePoint, int> pointIndices = new Dictionary<HashablePoint, int>();
		for (int i = 0; i < points.Count; i++)
		{
			Point3d flatPoint = new Point3d(points[i].X, points[i].Y, 0.0);
			Point3d worldPoint = this.ModelToWorldTransform * flatPoint;
			HashablePoint pointKey = new HashablePoint(worldPoint, 1.0);
			if (!pointIndices.ContainsKey(pointKey))
			{
				pointIndices.Add(pointKey, pointIndices.Count);
			}
		}
		// uniquePoints[i] holds the point whose key received index i.
		Point3d[] uniquePoints = new Point3d[pointIndices.Count];
		foreach (KeyValuePair<HashablePoint, int> pointIndex in pointIndices)
		{
			uniquePoints[pointIndex.Value] = pointIndex.Key.GetPoint();
		}
		// Counts how many times each FaceEdge key is produced across all faces.
		Dictionary<FaceEdge, int> edgeUseCounts = new Dictionary<FaceEdge, int>();
		for (int j = 0; j < faces.Count; j++)
		{
			// The face list is a count followed by that many vertex indices; a negative count is
			// read by its absolute value.
			int vertexCount = faces[j];
			if (vertexCount < 0)
			{
				vertexCount = -vertexCount;
			}
			int firstIndex;
			// Moves j onto the first index of the face and keeps firstIndex there, so the loop below can
			// close the face back to its first vertex.
			j = (firstIndex = j + 1);
			// For a face {3, a, b, c} this counts a–b and b–c with j ending on c; the closing c–a
			// edge is counted below, and the outer j++ moves to the next count.
			for (int k = 0; k < vertexCount - 1; k++)
			{
				Point3d edgeStart = new Point3d(points[faces[j]].X, points[faces[j]].Y, 0.0);
				Point3d edgeEnd = new Point3d(points[faces[j + 1]].X, points[faces[j + 1]].Y, 0.0);
				HashablePoint edgeStartKey = new HashablePoint(this.ModelToWorldTransform * edgeStart, 1.0);
				HashablePoint edgeEndKey = new HashablePoint(this.ModelToWorldTransform * edgeEnd, 1.0);
				// Keys are rebuilt with the same flattening and transform, so the lookups find the
				// entries added above.
				FaceEdge faceEdge = new FaceEdge(pointIndices[edgeStartKey], pointIndices[edgeEndKey]);
				if (edgeUseCounts.ContainsKey(faceEdge))
				{
					edgeUseCounts[faceEdge]++;
				}
				else
				{
					edgeUseCounts[faceEdge] = 1;
				}
				j++;
			}
			Point3d lastVertex = new Point3d(points[faces[j]].X, points[faces[j]].Y, 0.0);
			Point3d firstVertex = new Point3d(points[faces[firstIndex]].X, points[faces[firstIndex]].Y, 0.0);
			HashablePoint lastKey = new HashablePoint(this.ModelToWorldTransform * lastVertex, 1.0);
			HashablePoint firstKey = new HashablePoint(this.ModelToWorldTransform * firstVertex, 1.0);
			FaceEdge closingEdge = new FaceEdge(pointIndices[lastKey], pointIndices[firstKey]);
			if (edgeUseCounts.ContainsKey(closingEdge))
			{
				edgeUseCounts[closingEdge]++;
			}
			else
			{
				edgeUseCounts[closingEdge] = 1;
			}
		}
		// Only keys counted once are drawn. An edge that two faces produce with the same key, such
		// as a shared diagonal, is left out and the outline remains.
		foreach (FaceEdge edge in edgeUseCounts.Keys)
		{
			if (edgeUseCounts[edge] == 1)
			{
				this.WorldLine(uniquePoints[edge.from], uniquePoints[edge.to]);
			}
		}
		return true;
	}

	public override bool Text(Point3d position, Vector3d normal, Vector3d direction, string message, bool raw, TextStyle textStyle)
	{
		// Width comes from the extents box of the message in this style; the normal is not used.
		double textSize = textStyle.TextSize;
		Extents2d extents2d = textStyle.ExtentsBox(message, true, true, this.mMainDraw);
		double textWidth = extents2d.MaxPoint.X - extents2d.MinPoint.X;
		string text = SupportUniversal.UnBaseUnicode(message);
		TextInfo textInfo = SupportGeoSpace.GetTextInfo_PosZ_ByParamsMat(position, direction, textStyle.XScale, textWidth, textSize, text, this.ModelToWorldTransform);
		Layer ugmLayer = this.mMainDraw.Adder.GetUgmLayer(null);
		RenderMaterial ugmMaterial = this.mMainDraw.Adder.GetUgmMaterial();
		// Text is added with the fixed font name FangSong.
		this.mMainDraw.Adder.AddValid2Ugm_Text(ugmLayer, ugmMaterial, "FangSong", textInfo);
		return true;
	}

	public override bool Text(Point3d position, Vector3d normal, Vector3d direction, double height, double width, double oblique, string message)
	{
		string text = SupportUniversal.UnBaseUnicode(message);
		// X scale 1.0 and the given width and height are used; the normal and obliquing angle are
		// not.
		TextInfo textInfo = SupportGeoSpace.GetTextInfo_PosZ_ByParamsMat(position, direction, 1.0, width, height, text, this.ModelToWorldTransform);
		Layer ugmLayer = this.mMainDraw.Adder.GetUgmLayer(null);
		RenderMaterial ugmMaterial = this.mMainDraw.Adder.GetUgmMaterial();
		this.mMainDraw.Adder.AddValid2Ugm_Text(ugmLayer, ugmMaterial, "FangSong", textInfo);
		return true;
	}

	/// <summary>
	/// Points are expected already in world space and are added without a transform; Polygon, the
	/// Polyline overloads and Shell transform them before calling this.
	/// </summary>
	public override bool WorldLine(Point3d startPoint, Point3d endPoint)
	{
		Layer ugmLayer = this.mMainDraw.Adder.GetUgmLayer(null);
		RenderMaterial ugmMaterial = this.mMainDraw.Adder.GetUgmMaterial();
		this.mMainDraw.Adder.AddValid2Ugm_Line(ugmLayer, ugmMaterial, startPoint, endPoint);
		return true;
	}

	public override bool Xline(Point3d point1, Point3d point2)
	{
		// Infinite lines are ignored.
		return true;
	}

	public override bool Edge(Curve2dCollection e)
	{
		// Edge curves are ignored.
		return true;
	}

	/// <summary>
	/// Extents and attribute segments are ignored.
	/// </summary>
	public override void SetExtents(Extents3d extents)
	{
	}

	public override void StartAttributesSegment()
	{
	}
}
}
