/*
 * Gathers candidate compass parts from a drawing, turns them into ResolverCompass objects, and
 * returns one value from the largest one. Callers pass circles, short texts and line segments
 * through the AddValid_* methods, which keep only parts within size or content limits. They pass
 * block-like entities through ResovleComp4UgmAdd, which explodes them into a circle and a single
 * line. ResolveAllComps_FromModelSpace_Scatter must run after all of that: it pairs each circle
 * with one text at ring distance and one or two segments lying on the circle, then merges in the
 * exploded results. GetOnlyCompDirAngle reads the merged list last. Every threshold is a static
 * field set once from a JSON file and shared by all instances.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;
using System.IO;
using System.Net.Http;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.EditorInput;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.Colors;
using Gssoft.Gscad.Runtime;
using Exception = System.Exception;
using System.Threading;
using Dwg2Ugm.Src.Comm;
using Dwg2Ugm.Src.Log;
using Dwg2Ugm.Src.Support;
using static Dwg2Ugm.Src.Support.SupportUniversal;


namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    public class ResolverCompassCollec
    {
        /// <summary>
        /// Raw circles accepted by AddValid_CompCircle_Scatter; read only when
        /// ResolveAllComps_FromModelSpace_Scatter runs.
        /// </summary>
        public List<Circle> mCompCircles_Scatter;

        /// <summary>
        /// Raw texts accepted by AddValid_CompText_Scatter, kept as content plus insertion point.
        /// </summary>
        public List<SimpleText> mCompTexts_Scatter;

        /// <summary>
        /// Raw segments accepted by AddValid_CompLineSeg_Scatter, in the coordinates the caller
        /// passed.
        /// </summary>
        public List<LineSegment3d> mCompLineSegs_Scatter;

        /// <summary>
        /// Replaced on each call of ResolveAllComps_FromModelSpace_Scatter with the compasses built
        /// from the scattered parts.
        /// </summary>
        public List<ResolverCompass> mComps_Resolved_Scatter;

        /// <summary>
        /// Filled by the exploded-entity path with an empty text;
        /// ResolveAllComps_FromModelSpace_Scatter later fills in the text where exactly one
        /// candidate is found.
        /// </summary>
        public List<ResolverCompass> mComps_Resolved_Tangent;

        /// <summary>
        /// Merged result read by GetOnlyCompDirAngle; it is only appended to here, never cleared.
        /// </summary>
        public List<ResolverCompass> mComps_Resolved;


        /// <summary>
        /// Runs once, before the first use of the type. With a null or empty path, the JSON object
        /// stays null, every threshold stays 0 and mNorth_IncLib stays null. A path to a missing
        /// file makes ReadAllText throw, which surfaces as a TypeInitializationException on first
        /// use.
        /// </summary>
        static ResolverCompassCollec()
        {
            mCompassConfig_JObj = null;
            if (GlobalFixedConfig.mCompassConfigJson_FilePath != null
               && GlobalFixedConfig.mCompassConfigJson_FilePath != ""
               && mCompassConfig_JObj == null)
            {
                var tJsonContents = System.IO.File.ReadAllText(GlobalFixedConfig.mCompassConfigJson_FilePath);
                mCompassConfig_JObj = JObject.Parse(tJsonContents);
            }
            if (mCompassConfig_JObj != null)
            {
                // Every key read below must be present: a missing key gives a null token, and
                // calling ToString on it throws. Values are parsed with the current culture's
                // number format.
                mCompCircle_MidRad_MinRadLim_Scatter = double.Parse(mCompassConfig_JObj["CompCircle_MidRad_MinRadLim_Scatter"].ToString());
                mCompCircle_MidRad_MaxRadLim_Scatter = double.Parse(mCompassConfig_JObj["CompCircle_MidRad_MaxRadLim_Scatter"].ToString());
                mCompLineSeg_MidLen_MinLenLim_Scatter = double.Parse(mCompassConfig_JObj["CompLineSeg_MidLen_MinLenLim_Scatter"].ToString());
                mCompLineSeg_MidLen_MaxLenLim_Scatter = double.Parse(mCompassConfig_JObj["CompLineSeg_MidLen_MaxLenLim_Scatter"].ToString());

                // Builds the string set that AddValid_CompText_Scatter checks texts against with
                // ContainAnyone.
                mNorth_IncLib = SupportUniversal.InitConfig(mCompassConfig_JObj["North_IncLib"] as JArray);
                mCompLineSeg_MidLenRatio_MinLenRatioLim_Comp = double.Parse(mCompassConfig_JObj["CompLineSeg_MidLenRatio_MinLenRatioLim_Comp"].ToString());
                mCompLineSeg_MidLenRatio_MaxLenRatioLim_Comp = double.Parse(mCompassConfig_JObj["CompLineSeg_MidLenRatio_MaxLenRatioLim_Comp"].ToString());
                mSamePoint_NearDis_MaxDisLim_Comp = double.Parse(mCompassConfig_JObj["SamePoint_NearDis_MaxDisLim_Comp"].ToString());
                mSameCircle_SmallRadDiff_MaxRadDiffLim_Comp = double.Parse(mCompassConfig_JObj["SameCircle_SmallRadDiff_MaxRadDiffLim_Comp"].ToString());
                mPointOnCircleExact_NearDisRatio_MaxDisRatioLim_Comp = double.Parse(mCompassConfig_JObj["PointOnCircleExact_NearDisRatio_MaxDisRatioLim_Comp"].ToString());
                mPointOnCircleRough_NearDisRatio_MaxDisRatioLim_Comp = double.Parse(mCompassConfig_JObj["PointOnCircleRough_NearDisRatio_MaxDisRatioLim_Comp"].ToString());
                mTextNearCircle_NearDisRatio_MinDisRatioLim_Comp = double.Parse(mCompassConfig_JObj["TextNearCircle_NearDisRatio_MinDisRatioLim_Comp"].ToString());
                mTextNearCircle_NearDisRatio_MaxDisRatioLim_Comp = double.Parse(mCompassConfig_JObj["TextNearCircle_NearDisRatio_MaxDisRatioLim_Comp"].ToString());
                mNearPoint_NearDisRatio_MaxDisRatioLim_Comp = double.Parse(mCompassConfig_JObj["NearPoint_NearDisRatio_MaxDisRatioLim_Comp"].ToString());
            }
        }
        /// <summary>
        /// All of these stay 0 when no config is loaded. A range such as radius &gt;= 0 &amp;&amp;
        /// radius &lt;= 0 then admits only zero-size parts.
        /// </summary>
        public static JObject mCompassConfig_JObj;
        public static double mCompCircle_MidRad_MinRadLim_Scatter;
        public static double mCompCircle_MidRad_MaxRadLim_Scatter;
        public static double mCompLineSeg_MidLen_MinLenLim_Scatter;
        public static double mCompLineSeg_MidLen_MaxLenLim_Scatter;
        public static HashSet<string> mNorth_IncLib;                                       
        public static double mCompLineSeg_MidLenRatio_MinLenRatioLim_Comp;
        public static double mCompLineSeg_MidLenRatio_MaxLenRatioLim_Comp;
        public static double mSamePoint_NearDis_MaxDisLim_Comp;
        public static double mSameCircle_SmallRadDiff_MaxRadDiffLim_Comp;
        public static double mTextNearCircle_NearDisRatio_MinDisRatioLim_Comp;
        public static double mTextNearCircle_NearDisRatio_MaxDisRatioLim_Comp;
        public static double mPointOnCircleExact_NearDisRatio_MaxDisRatioLim_Comp;
        public static double mPointOnCircleRough_NearDisRatio_MaxDisRatioLim_Comp;
        public static double mNearPoint_NearDisRatio_MaxDisRatioLim_Comp;

        /// <summary>
        /// Starts with empty lists, so the resolve step works even when nothing was added.
        /// </summary>
        public ResolverCompassCollec()
        {
            mCompCircles_Scatter = new List<Circle>();
            mCompTexts_Scatter = new List<SimpleText>();
            mCompLineSegs_Scatter = new List<LineSegment3d>();
            mComps_Resolved_Scatter = new List<ResolverCompass>();
            mComps_Resolved_Tangent = new List<ResolverCompass>();
            mComps_Resolved = new List<ResolverCompass>();
        }
        /// <summary>
        /// Only the case where both isROI and isTangent are true does anything; every other
        /// combination is ignored. The non-short-circuit &amp; gives the same result as &amp;&amp;
        /// for these bools.
        /// </summary>
        public void ResovleComp4UgmAdd(Entity entity,
       Matrix3d mat,
       bool isROI,
       bool isTangent)
        {
            if (isROI & isTangent)
            {
                ResolveComp4UgmAdd_FromImpx_Tangent(entity, mat);
            }
        }

        /// <summary>
        /// Returns true only when a compass was built and added to mComps_Resolved_Tangent. The
        /// start and complete log lines are written only for entities whose class name
        /// GetCompRxClassName_Tangent recognises.
        /// </summary>
        private bool ResolveComp4UgmAdd_FromImpx_Tangent(Entity entity,
            Matrix3d mat)
        {
            bool bRes = false;

            if (entity != null)
            {
                string tangetType = ResolverImpx.GetCompRxClassName_Tangent(entity);
                if (tangetType != null)
                {
                    UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                     new List<string>
                     {
                            $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                            $"ResolveComp4UgmAdd_FromImpx_Tangent: Start",
                     });

                    var tComp = GetComp_FromImpx_Tangent(entity, mat);
                    if (tComp != null)
                    {
                        this.mComps_Resolved_Tangent.Add(tComp);
                        bRes = true;
                    }
                    UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                    new List<string>
                    {
                          $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                          $"ResolveComp4UgmAdd_FromImpx_Tangent: Complete",
                    });
                }
            }

            return bRes;
        }

        /// <summary>
        /// Explodes the entity and accepts only exactly two parts, one Circle and one Polyline, in
        /// either order. The Polyline must itself explode to exactly one Line. Any explode
        /// exception is swallowed, which leaves the collection empty, so the result is null. The
        /// returned compass is in transformed coordinates.
        /// </summary>
        private ResolverCompass GetComp_FromImpx_Tangent(Entity entity,
            Matrix3d mat)
        {
            DBObjectCollection tParts_Exp = new DBObjectCollection();
            try
            {

                entity.Explode(tParts_Exp);
            }
            catch (Exception)
            {
            }

            ResolverCompass resolvedComp = null;

            if (tParts_Exp.Count == 2)
            {
                Circle t_Circle_Part = null;
                Polyline t_Polyline_Part = null;

                var tCi = tParts_Exp[0] as Circle;
                var tPo = tParts_Exp[1] as Polyline;
                var t_Circle_Part2 = tParts_Exp[1] as Circle;
                var tPo2 = tParts_Exp[0] as Polyline;
                if (tCi != null && tPo != null)
                {
                    t_Circle_Part = tCi;
                    t_Polyline_Part = tPo;
                }
                else if (t_Circle_Part2 != null && tPo2 != null)
                {
                    t_Circle_Part = t_Circle_Part2;
                    t_Polyline_Part = tPo2;
                }

                if (t_Circle_Part != null && t_Polyline_Part != null)
                {
                    DBObjectCollection t_PolyLine_ExpParts = new DBObjectCollection();
                    try
                    {

                        t_Polyline_Part.Explode(t_PolyLine_ExpParts);
                    }
                    catch (Exception)
                    {
                    }
                    if (t_PolyLine_ExpParts.Count == 1)
                    {
                        Line line = t_PolyLine_ExpParts[0] as Line;

                        if (line != null)
                        {
                            // The center and line ends are moved by mat, the radius is multiplied
                            // by mat.GetScale(), and the normal is forced to Z. Example: radius 5
                            // under a transform with scale 2 becomes radius 10.
                            var tCircle = new Circle(mat * t_Circle_Part.Center, Vector3d.ZAxis, mat.GetScale() * t_Circle_Part.Radius);
                            // Empty content marks the text as not yet found;
                            // ResolveAllComps_FromModelSpace_Scatter tests for "" to fill it or to
                            // leave the compass out of the merge. The NaN location keeps the
                            // placeholder from matching any distance test.
                            SimpleText tText = new SimpleText("", new Point3d(Double.NaN, Double.NaN, Double.NaN));
                            var tLineSeg = new LineSegment3d(mat * line.StartPoint, mat * line.EndPoint);
                            resolvedComp = new ResolverCompass(tCircle, tText, tLineSeg);
                        }
                    }
                }
            }

            return resolvedComp;
        }
        /// <summary>
        /// Does nothing unless isROI is true. It runs the three raw lists through the
        /// SupportGeoSpace Flt_* helpers with the same-point and same-radius limits, builds the
        /// scattered compasses, attaches a text to the exploded compasses, and merges both sets
        /// into mComps_Resolved.
        /// </summary>
        public void ResolveAllComps_FromModelSpace_Scatter(bool isROI)
        {
            if (isROI)
            {
                List<Circle> flt_Circles = SupportGeoSpace.Flt_Circles(this.mCompCircles_Scatter,
                        mSamePoint_NearDis_MaxDisLim_Comp,
                        mSameCircle_SmallRadDiff_MaxRadDiffLim_Comp);
                List<SimpleText> flt_SimpleTexts = SupportGeoSpace.Flt_SimpleTexts(this.mCompTexts_Scatter,
                    mSamePoint_NearDis_MaxDisLim_Comp);
                List<LineSegment3d> flt_LineSegs = SupportGeoSpace.Flt_LineSegs(this.mCompLineSegs_Scatter,
                    mSamePoint_NearDis_MaxDisLim_Comp);
                mComps_Resolved_Scatter = GetComps_FromModelSpace_Scatter(flt_Circles,
                    flt_SimpleTexts, flt_LineSegs);

                // The filtered scattered texts are used here, so an exploded compass gets a text
                // only if exactly one of them lies in its ring; with zero or several texts it
                // stays empty.
                for (int i = 0; i < mComps_Resolved_Tangent.Count; i++)
                {
                    if (mComps_Resolved_Tangent[i].mText.mContent == "")
                    {
                        var txts = SearchTextsNearCircle(mComps_Resolved_Tangent[i].mCircle,
                            flt_SimpleTexts);
                        if (txts.Count == 1)
                        {
                            // The compass is changed in place, so the entry in
                            // mComps_Resolved_Tangent itself gains the text.
                            mComps_Resolved_Tangent[i].mText = new SimpleText(txts[0].mContent, txts[0].mLoc);
                        }
                    }
                }
                // Every scattered compass goes into the merged list first. An exploded compass is
                // added only if it has text and no scattered compass matches it under
                // AreCompassesEqual with the same-point and same-radius limits.
                mComps_Resolved.AddRange(mComps_Resolved_Scatter);
                for (int i = 0, j = mComps_Resolved_Tangent.Count; i < j; ++i)
                {
                    if (mComps_Resolved_Tangent[i].mText.mContent != "")
                    {
                        bool bFound = false;
                        for (int k = 0, l = mComps_Resolved_Scatter.Count; k < l; ++k)
                        {
                            if (ResolverCompass.AreCompassesEqual(mComps_Resolved_Tangent[i], mComps_Resolved_Scatter[k],
                                 mSamePoint_NearDis_MaxDisLim_Comp,
                                 mSameCircle_SmallRadDiff_MaxRadDiffLim_Comp))
                            {
                                bFound = true;
                                break;
                            }
                        }

                        if (!bFound)
                        {
                            mComps_Resolved.Add(mComps_Resolved_Tangent[i]);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// For each circle that has exactly one text in its ring, collects segments whose length
        /// lies between radius times the min and max ratios. Example: with radius 10 and ratios 1.8
        /// and 2.2, lengths 18 to 22 pass. A segment counts as exact or rough when both its ends
        /// lie on the circle within radius times the matching tolerance ratio. A segment can land
        /// in both lists.
        /// </summary>
        private List<ResolverCompass> GetComps_FromModelSpace_Scatter(
            List<Circle> circles,
            List<SimpleText> texts,
            List<LineSegment3d> lineSegs)
        {
            var resultCompasses = new List<ResolverCompass>();

            for (int i = 0; i < circles.Count; i++)
            {
                List<SimpleText> tTextsNearCircle = this.SearchTextsNearCircle(circles[i], texts);

                if (tTextsNearCircle.Count == 1)
                {
                    var tMidLegnFlt_MinLenLim = circles[i].Radius * mCompLineSeg_MidLenRatio_MinLenRatioLim_Comp;
                    var tMidLegnFlt_MaxLenLim = circles[i].Radius * mCompLineSeg_MidLenRatio_MaxLenRatioLim_Comp;
                    var tPointOnCircleExact_NearDis_MaxDisLim = circles[i].Radius * mPointOnCircleExact_NearDisRatio_MaxDisRatioLim_Comp;
                    var tPointOnCircleRough_NearDis_MaxDisLim = circles[i].Radius * mPointOnCircleRough_NearDisRatio_MaxDisRatioLim_Comp;
                    List<LineSegment3d> tLineSegsNearCircle_Exact = new List<LineSegment3d>();
                    List<LineSegment3d> tLineSegsNearCircle_Rough = new List<LineSegment3d>();

                    for (int j = 0; j < lineSegs.Count; j++)
                    {
                        if (lineSegs[j].Length >= tMidLegnFlt_MinLenLim
                            && lineSegs[j].Length <= tMidLegnFlt_MaxLenLim)
                        {
                            if (SupportGeoSpace.IsPointOnCircle(
                                lineSegs[j].StartPoint,
                                circles[i].Center,
                                circles[i].Radius,
                                tPointOnCircleExact_NearDis_MaxDisLim)
                                && SupportGeoSpace.IsPointOnCircle(
                                lineSegs[j].EndPoint,
                                circles[i].Center,
                                circles[i].Radius,
                                tPointOnCircleExact_NearDis_MaxDisLim))
                            {
                                tLineSegsNearCircle_Exact.Add(lineSegs[j]);
                            }
                            if (SupportGeoSpace.IsPointOnCircle(
                               lineSegs[j].StartPoint,
                               circles[i].Center,
                               circles[i].Radius,
                               tPointOnCircleRough_NearDis_MaxDisLim)
                               && SupportGeoSpace.IsPointOnCircle(
                               lineSegs[j].EndPoint,
                               circles[i].Center,
                               circles[i].Radius,
                               tPointOnCircleRough_NearDis_MaxDisLim))
                            {
                                tLineSegsNearCircle_Rough.Add(lineSegs[j]);
                            }
                        }
                    }

                    List<LineSegment3d> tResults = new List<LineSegment3d>();
                    // Exact matches win when there are one or two of them. Otherwise rough matches
                    // are used only when there are exactly two. Any other count leaves tResults
                    // empty, and the circle yields no compass.
                    if (tLineSegsNearCircle_Exact.Count == 1 ||
                        tLineSegsNearCircle_Exact.Count == 2)
                    {
                        tResults = tLineSegsNearCircle_Exact;
                    }
                    else if (tLineSegsNearCircle_Rough.Count == 2)
                    {
                        tResults = tLineSegsNearCircle_Rough;
                    }

                    if (tResults.Count == 1)
                    {
                        resultCompasses.Add(new ResolverCompass(
                            circles[i],
                            tTextsNearCircle[0],
                            tResults[0]));
                    }
                    else if (tResults.Count == 2)
                    {
                        // Two segments are combined by GetLineSegAvg with a tolerance of radius
                        // times the near-point ratio. A null result drops this circle.
                        var nearDis = circles[i].Radius * mNearPoint_NearDisRatio_MaxDisRatioLim_Comp;
                        var s2line = SupportGeoSpace.GetLineSegAvg(tResults[0],
                            tResults[1],
                            nearDis);

                        if (s2line != null)
                        {
                            resultCompasses.Add(new ResolverCompass(
                                circles[i],
                                tTextsNearCircle[0],
                                s2line));
                        }
                    }
                }
            }

            return resultCompasses;
        }
        /// <summary>
        /// Both bounds are inclusive; the circle is rebuilt flat with a Z normal.
        /// </summary>
        public void AddValid_CompCircle_Scatter(
            Point3d center,
            double radius)
        {
            if (radius >= mCompCircle_MidRad_MinRadLim_Scatter
                && radius <= mCompCircle_MidRad_MaxRadLim_Scatter)
            {
                var circleScatter = new Circle(center, Vector3d.ZAxis, radius);
                mCompCircles_Scatter.Add(circleScatter);
            }
        }
        /// <summary>
        /// Keeps a text only if it is at most two characters long and contains at least one entry
        /// of mNorth_IncLib. Content must not be null.
        /// </summary>
        public void AddValid_CompText_Scatter(Point3d loc, string content, double height)
        {
            if (content.Length <= 2)
            {
                if (SupportUniversal.ContainAnyone(content, mNorth_IncLib))
                {
                    mCompTexts_Scatter.Add(new SimpleText(content, loc));
                }
            }
        }
        /// <summary>
        /// Keeps the segment only if its length lies inclusively between the two scatter limits.
        /// </summary>
        public void AddValid_CompLineSeg_Scatter(Point3d start, Point3d end)
        {
            var tLineSeg = new LineSegment3d(start, end);
            if (tLineSeg.Length >= mCompLineSeg_MidLen_MinLenLim_Scatter
                && tLineSeg.Length <= mCompLineSeg_MidLen_MaxLenLim_Scatter)
            {
                mCompLineSegs_Scatter.Add(tLineSeg);
            }
        }
        /// <summary>
        /// Returns the texts whose insertion point lies in a ring around the circle center, with
        /// both bounds inclusive. Example: radius 10 with ratios 1.2 and 2 keeps distances from 12
        /// to 20. Callers accept a circle only when exactly one text comes back.
        /// </summary>
        private List<SimpleText> SearchTextsNearCircle(
            Circle curCircle,
            List<SimpleText> texts)
        {
            var tNearDis_MinDisLim = curCircle.Radius * mTextNearCircle_NearDisRatio_MinDisRatioLim_Comp;
            var tNearDis_MaxDisLim = curCircle.Radius * mTextNearCircle_NearDisRatio_MaxDisRatioLim_Comp;
            List<SimpleText> resTexts = new List<SimpleText>();

            for (int i = 0; i < texts.Count; i++)
            {
                var distane = texts[i].mLoc.DistanceTo(curCircle.Center);
                if (distane <= tNearDis_MaxDisLim
                    && distane >= tNearDis_MinDisLim)
                {
                    resTexts.Add(texts[i]);
                }
            }

            return resTexts;
        }

        /// <summary>
        /// Picks the compass with the largest radius; because the test is strict &gt;, the earliest
        /// one wins a tie. It returns the second element of CalcCompDirAngle, or 361 when
        /// mComps_Resolved is empty. It logs both elements and the three list counts either way.
        /// </summary>
        public double GetOnlyCompDirAngle()
        {
            ResolverCompass bestComp = null;
            for (int i = 0, j = this.mComps_Resolved.Count; i < j; ++i)
            {
                if (bestComp == null)
                {
                    bestComp = this.mComps_Resolved[i];
                }
                else
                {
                    if (this.mComps_Resolved[i].mCircle.Radius
                        > bestComp.mCircle.Radius)
                    {
                        bestComp = this.mComps_Resolved[i];
                    }
                }
            }

            double d = 361d;
            string tDescContents = "null";
            if (bestComp != null)
            {
                (var x1, var x2) = bestComp.CalcCompDirAngle();
                d = x2;

                tDescContents = $"2X: {x1.ToString()};2Y: {x2.ToString()}";
            }

            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                   new List<string>
                   {
                    $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                    $"GetOnlyCompDirAngle complete!",
                    $"mComps_Resolved_Scatter.Count: {mComps_Resolved_Scatter.Count}",
                    $"mComps_Resolved_Tangent.Count: {mComps_Resolved_Tangent.Count}",
                    $"mComps_Resolved.Count: {mComps_Resolved.Count}",
                    $"CompDirAngle: {tDescContents}"
                   });

            return d;
        }
    }
}
