/*
 * Decides whether each drawing entity, or a piece split out of one, should be dropped: every test
 * returns true to drop and false to keep. The static constructor reads one JSON file into static
 * limits and builds dictionaries keyed by ParamTypeEnum from ResolverFilterMs and ResolverFilterPs
 * values. Each instance method first calls SupportUniversal.GetParamTypeEnumAndMat_4Flt to get
 * that key and a matrix, then compares transformed lengths, heights or counts against the matching
 * limit. Several _NotROI methods tally results in the per-instance ResolverStatistic. The static
 * drawable checks run in a fixed order: type, layer, size, content, region, clip, then viewport.
 */
using Dwg2Ugm.Src.Comm;
using Dwg2Ugm.Src.Support;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.Runtime;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Drawable = Gssoft.Gscad.GraphicsInterface.Drawable;

namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// Holds per-run state (region, tangent flag, counters); all thresholds are static and shared
    /// by every instance, so they are loaded once per process.
    /// </summary>
    public class ResolverFilterComm
    {
        /// <summary>
        /// Region of interest stored from the constructor; the filter methods take their own
        /// rectROI argument rather than reading this field.
        /// </summary>
        public List<Point3d> mRectROI = null;
        /// <summary>
        /// True when any entity in the database passed to the constructor was reported by
        /// ResolverImpx.IsTangent.
        /// </summary>
        public bool mIsTangent = false;
        /// <summary>
        /// Per-instance counters; only the _NotROI methods increment them, so totals reflect calls
        /// made on this instance.
        /// </summary>
        public ResolverStatistic mStatistic = null;

        // 通用过滤类 --- Json 数值
        public static JObject mCommFlt_JObj = null;

        /// <summary>
        /// These scalar limits stay at -1 when no JSON is loaded; a count compared with "&gt; -1"
        /// is then true for every non-negative count.
        /// </summary>
        public static int mSimpleVerticesPoly_LilQty_MaxQtyLim_ROI = -1;
        public static int mBigHeiText_ManyChar_MinCharLim_NotROI = -1;
        public static int mMidHeiText_ManyChar_MinCharLim_NotROI = -1;
        public static int mMidHeiText_MidChar_MinCharLim_NotROI = -1;
        /// <summary>
        /// Substring libraries read from the JSON; they stay null without it, and
        /// IsTextFlt_ContainLib would then fail on the null array.
        /// </summary>
        public static JArray mMidHeiText_MidChar_IncLib_NotROI = null;
        public static JArray mMidHeiText_LilChar_ExcLib_NotROI = null;
        public static JArray mSymb_IncLib_NotROI = null;
        public static JArray mInfo_IncLib_NotROI = null;
        public static double mClassifyTextsByRow_DisRatio_NotROI = -1;
        public static int mCharInRow_ManyChar_MaxCharLim_NotROI = -1;
        public static double mTextColInAll_MinRatioColLim_NotROI = -1;
        public static int mTextMidChar_MinCharLim_NotROI = -1;
        public static int mTotalCharInBr_ManyChar_MinCharLim_NotROI = -1;
        public static int mTotalCharInBr_MidChar_MinCharLim_NotROI = -1;
        public static int mTotalSymbInBr_ManyQtySymb_MinQtySymbLim_NotROI = -1;
        public static int mTotalSymbInBr_MidQtySymb_MinQtySymbLim_NotROI = -1;
        public static int mTotalInfoInBr_LilQtyInfo_MaxQtyInfoLim_NotROI = -1;
        public static double mAvgCharInN_ManyChar_MinCharLimLoose_NotROI = -1;
        public static double mAvgCharInN_ManyChar_MinCharLimStri_NotROI = -1;
        public static double mManyOrMidCharTextInBr_ManyRatioChar_MinRatioCharLimLoose_NotROI = -1;
        public static double mManyOrMidCharTextInBr_ManyRatioChar_MinRatioCharLimStri_NotROI = -1;
        public static int mNrInTangentText_ManyQtyNr_MinQtyNrLim_NotROI = -1;

        /// <summary>
        /// Each dictionary maps ParamTypeEnum.Ms and ParamTypeEnum.Ps to the value held by
        /// ResolverFilterMs or ResolverFilterPs when the static constructor ran; later changes to
        /// those fields are not seen here.
        /// </summary>
        public static Dictionary<ParamTypeEnum, double> mBigPoly_LongExt_MinExtLim_ROI_Dic = new Dictionary<ParamTypeEnum, double>();
        public static Dictionary<ParamTypeEnum, double> mLine_LongOrMidLen_MinLenLim_ROI_Dic = new Dictionary<ParamTypeEnum, double>();
        public static Dictionary<ParamTypeEnum, double> mLine_MidLen_MinLenLim_NotROI_Dic = new Dictionary<ParamTypeEnum, double>();
        public static Dictionary<ParamTypeEnum, double> mLine_MidLen_MaxLenLim_NotROI_Dic = new Dictionary<ParamTypeEnum, double>();
        public static Dictionary<ParamTypeEnum, double> mBBox_LongOrMidLen_MinLenLim_Dic = new Dictionary<ParamTypeEnum, double>();
        public static Dictionary<ParamTypeEnum, double> mBrBBox_LongOrMidLen_MinLenLim_NotROI_Dic = new Dictionary<ParamTypeEnum, double>();
        public static Dictionary<ParamTypeEnum, double> mText_BigHei_MinHeiLim_NotROI_Dic = new Dictionary<ParamTypeEnum, double>();
        public static Dictionary<ParamTypeEnum, double> mText_MidHei_MinHeiLim_NotROI_Dic = new Dictionary<ParamTypeEnum, double>();


        /// <summary>
        /// Runs once before first use of the class; any exception here (unreadable file, bad JSON,
        /// a missing key cast to int or double) surfaces as a TypeInitializationException on every
        /// later access.
        /// </summary>
        static ResolverFilterComm()
        {
            // An empty or null path skips loading, leaving every limit at -1 and every dictionary
            // empty, so later dictionary lookups throw KeyNotFoundException.
            if (GlobalFixedConfig.mCommFltJson_FilePath != null && GlobalFixedConfig.mCommFltJson_FilePath != "")
            {
                if (mCommFlt_JObj == null)
                {
                    string _jsonValue = File.ReadAllText(GlobalFixedConfig.mCommFltJson_FilePath);
                    mCommFlt_JObj = JObject.Parse(_jsonValue);
                }
            }
            if (mCommFlt_JObj != null)
            {
                // Each explicit cast converts the JToken to int or double; a key absent from the
                // JSON yields a null token and the cast throws.
                mSimpleVerticesPoly_LilQty_MaxQtyLim_ROI = (int)mCommFlt_JObj["SimpleVerticesPoly_LilQty_MaxQtyLim_ROI"];
                mBigHeiText_ManyChar_MinCharLim_NotROI = (int)mCommFlt_JObj["BigHeiText_ManyChar_MinCharLim_NotROI"];
                mMidHeiText_ManyChar_MinCharLim_NotROI = (int)mCommFlt_JObj["MidHeiText_ManyChar_MinCharLim_NotROI"];
                mMidHeiText_MidChar_MinCharLim_NotROI = (int)mCommFlt_JObj["MidHeiText_MidChar_MinCharLim_NotROI"];
                mMidHeiText_MidChar_IncLib_NotROI = (JArray)mCommFlt_JObj["MidHeiText_MidChar_IncLib_NotROI"];
                mMidHeiText_LilChar_ExcLib_NotROI = (JArray)mCommFlt_JObj["MidHeiText_LilChar_ExcLib_NotROI"];
                mSymb_IncLib_NotROI = (JArray)mCommFlt_JObj["Symb_IncLib_NotROI"];
                mInfo_IncLib_NotROI = (JArray)mCommFlt_JObj["Info_IncLib_NotROI"];
                mClassifyTextsByRow_DisRatio_NotROI = (double)mCommFlt_JObj["ClassifyTextsByRow_DisRatio_NotROI"];
                mCharInRow_ManyChar_MaxCharLim_NotROI = (int)mCommFlt_JObj["CharInRow_ManyChar_MaxCharLim_NotROI"];
                mTextColInAll_MinRatioColLim_NotROI = (double)mCommFlt_JObj["TextColInAll_MinRatioColLim_NotROI"];
                mTextMidChar_MinCharLim_NotROI = (int)mCommFlt_JObj["TextMidChar_MinCharLim_NotROI"];
                mTotalCharInBr_ManyChar_MinCharLim_NotROI = (int)mCommFlt_JObj["TotalCharInBr_ManyChar_MinCharLim_NotROI"];
                mTotalCharInBr_MidChar_MinCharLim_NotROI = (int)mCommFlt_JObj["TotalCharInBr_MidChar_MinCharLim_NotROI"];
                mTotalSymbInBr_ManyQtySymb_MinQtySymbLim_NotROI = (int)mCommFlt_JObj["TotalSymbInBr_ManyQtySymb_MinQtySymbLim_NotROI"];
                mTotalSymbInBr_MidQtySymb_MinQtySymbLim_NotROI = (int)mCommFlt_JObj["TotalSymbInBr_MidQtySymb_MinQtySymbLim_NotROI"];
                mTotalInfoInBr_LilQtyInfo_MaxQtyInfoLim_NotROI = (int)mCommFlt_JObj["TotalInfoInBr_LilQtyInfo_MaxQtyInfoLim_NotROI"];
                mAvgCharInN_ManyChar_MinCharLimLoose_NotROI = (double)mCommFlt_JObj["AvgCharInN_ManyChar_MinCharLimLoose_NotROI"];
                mAvgCharInN_ManyChar_MinCharLimStri_NotROI = (double)mCommFlt_JObj["AvgCharInN_ManyChar_MinCharLimStri_NotROI"];
                mManyOrMidCharTextInBr_ManyRatioChar_MinRatioCharLimLoose_NotROI = (double)mCommFlt_JObj["ManyOrMidCharTextInBr_ManyRatioChar_MinRatioCharLimLoose_NotROI"];
                mManyOrMidCharTextInBr_ManyRatioChar_MinRatioCharLimStri_NotROI = (double)mCommFlt_JObj["ManyOrMidCharTextInBr_ManyRatioChar_MinRatioCharLimStri_NotROI"];
                mNrInTangentText_ManyQtyNr_MinQtyNrLim_NotROI = (int)mCommFlt_JObj["NrInTangentText_ManyQtyNr_MinQtyNrLim_NotROI"];

                // Filled only when the JSON loaded; Add would throw on a repeated key, which
                // cannot happen because the static constructor runs once.
                mBigPoly_LongExt_MinExtLim_ROI_Dic.Add(ParamTypeEnum.Ms, ResolverFilterMs.mBigPoly_LongExt_MinExtLim_ROI);
                mBigPoly_LongExt_MinExtLim_ROI_Dic.Add(ParamTypeEnum.Ps, ResolverFilterPs.mBigPoly_LongExt_MinExtLim_ROI);
                mLine_LongOrMidLen_MinLenLim_ROI_Dic.Add(ParamTypeEnum.Ms, ResolverFilterMs.mLine_LongOrMidLen_MinLenLim_ROI);
                mLine_LongOrMidLen_MinLenLim_ROI_Dic.Add(ParamTypeEnum.Ps, ResolverFilterPs.mLine_LongOrMidLen_MinLenLim_ROI);
                mLine_MidLen_MinLenLim_NotROI_Dic.Add(ParamTypeEnum.Ms, ResolverFilterMs.mLine_MidLen_MinLenLim_NotROI);
                mLine_MidLen_MinLenLim_NotROI_Dic.Add(ParamTypeEnum.Ps, ResolverFilterPs.mLine_MidLen_MinLenLim_NotROI);
                mLine_MidLen_MaxLenLim_NotROI_Dic.Add(ParamTypeEnum.Ms, ResolverFilterMs.mLine_MidLen_MaxLenLim_NotROI);
                mLine_MidLen_MaxLenLim_NotROI_Dic.Add(ParamTypeEnum.Ps, ResolverFilterPs.mLine_MidLen_MaxLenLim_NotROI);
                mBBox_LongOrMidLen_MinLenLim_Dic.Add(ParamTypeEnum.Ms, ResolverFilterMs.mBBox_LongOrMidLen_MinLenLim);
                mBBox_LongOrMidLen_MinLenLim_Dic.Add(ParamTypeEnum.Ps, ResolverFilterPs.mBBox_LongOrMidLen_MinLenLim);
                mBrBBox_LongOrMidLen_MinLenLim_NotROI_Dic.Add(ParamTypeEnum.Ms, ResolverFilterMs.mBrBBox_LongOrMidLen_MinLenLim_NotROI);
                mBrBBox_LongOrMidLen_MinLenLim_NotROI_Dic.Add(ParamTypeEnum.Ps, ResolverFilterPs.mBrBBox_LongOrMidLen_MinLenLim_NotROI);
                mText_BigHei_MinHeiLim_NotROI_Dic.Add(ParamTypeEnum.Ms, ResolverFilterMs.mText_BigHei_MinHeiLim_NotROI);
                mText_BigHei_MinHeiLim_NotROI_Dic.Add(ParamTypeEnum.Ps, ResolverFilterPs.mText_BigHei_MinHeiLim_NotROI);
                mText_MidHei_MinHeiLim_NotROI_Dic.Add(ParamTypeEnum.Ms, ResolverFilterMs.mText_MidHei_MinHeiLim_NotROI);
                mText_MidHei_MinHeiLim_NotROI_Dic.Add(ParamTypeEnum.Ps, ResolverFilterPs.mText_MidHei_MinHeiLim_NotROI);
            }
        }


        /// <summary>
        /// Scans the whole database for tangent content before any filtering, so construction cost
        /// grows with the drawing size.
        /// </summary>
        public ResolverFilterComm(List<Point3d> _rectROI, Database _db)
        {
            this.mRectROI = _rectROI;
            this.mIsTangent = DetectTangent(_db);
            this.mStatistic = new ResolverStatistic();
        }
        /// <summary>
        /// Walks every block table record and every entity in it; the first entity for which
        /// ResolverImpx.IsTangent returns true ends both loops, and an empty database yields false.
        /// </summary>
        private static bool DetectTangent(Database dbWorking)
        {
            bool _isTangent = false;
            using (Transaction trans = dbWorking.TransactionManager.StartTransaction())
            {
                BlockTable bt = trans.GetObject(dbWorking.BlockTableId, OpenMode.ForRead) as BlockTable;
                foreach (ObjectId iBtrId in bt)
                {
                    if (iBtrId != ObjectId.Null)
                    {
                        BlockTableRecord btr = trans.GetObject(iBtrId, OpenMode.ForRead) as BlockTableRecord;
                        foreach (ObjectId iObjId in btr)
                        {
                            if (iObjId != ObjectId.Null)
                            {
                                // Each opened object is assigned to a Drawable and tested without
                                // a type check, so IsTangent receives whatever object the id
                                // resolves to.
                                Drawable value = trans.GetObject(iObjId, OpenMode.ForRead);
                                _isTangent = ResolverImpx.IsTangent(value);
                                if (_isTangent == true)
                                {
                                    // This break leaves only the inner loop; the check after it
                                    // stops the outer loop too, so _isTangent cannot be
                                    // overwritten by a later entity.
                                    break;
                                }
                            }
                        }
                        if (_isTangent == true)
                        {
                            break;
                        }
                    }
                }
                // The transaction only reads, so it is aborted rather than committed and nothing
                // in the database changes.
                trans.Abort();
            }
            return _isTangent;
        }



        #region 从 Transient 已经从复杂实体中分离出来的实体
        /// <summary> 从 Human 计数
        /// 统计当前 poly 的顶点TooMany,聚合判断该 poly 为道路的情况
        /// </summary>
        public bool IsPolyFlt_ROI(Polyline poly, Matrix3d mat, ResolverPs ps, List<Point3d> rectROI)
        {
            // Only Item1 is used here; the extents are transformed with the caller's mat, not with
            // the matrix returned by this call.
            var _res = SupportUniversal.GetParamTypeEnumAndMat_4Flt(ps, rectROI);
            double mBigPoly_LongExt_MinExtLim_ROI = mBigPoly_LongExt_MinExtLim_ROI_Dic[_res.Item1];
            // Polylines with vertices at or below the limit are kept outright; only vertex-heavy
            // ones go on to the size test. Example: limit 10, 40 vertices, transformed corner
            // distance 3 against a limit of 5 gives true.
            if (poly.NumberOfVertices > mSimpleVerticesPoly_LilQty_MaxQtyLim_ROI)
            {
                try
                {
                    // GeometricExtents can throw for degenerate geometry; the catch treats such a
                    // polyline as droppable.
                    Extents3d extents3d = poly.GeometricExtents;
                    // Only the two extent corners are transformed, and their distance (the box
                    // diagonal) is compared, not the polyline length.
                    Point3d _start = mat * extents3d.MinPoint;
                    Point3d _end = mat * extents3d.MaxPoint;
                    if (_start.DistanceTo(_end) < mBigPoly_LongExt_MinExtLim_ROI)
                        return true;
                }
                catch (System.Exception)
                {
                    return true;
                }
            }
            return false;
        }
        /// <summary> 从 Human 计数
        /// 统计当前 poly 的顶点TooMany,聚合判断该 poly 为道路的情况
        /// </summary>
        public bool IsPolyFlt_ROI(Point3dCollection vertices, Matrix3d mat, ResolverPs ps, List<Point3d> rectROI)
        {
            // Same rule as the Polyline overload, applied to a raw vertex list with the caller's
            // mat.
            var _res = SupportUniversal.GetParamTypeEnumAndMat_4Flt(ps, rectROI);
            double mBigPoly_LongExt_MinExtLim_ROI = mBigPoly_LongExt_MinExtLim_ROI_Dic[_res.Item1];
            if (vertices.Count > mSimpleVerticesPoly_LilQty_MaxQtyLim_ROI)
            {
                // The box starts at the first transformed vertex, so it covers only the vertices.
                Extents3d extents3d = new Extents3d();
                for (int i = 0; i < vertices.Count; i++)
                {
                    Point3d _pt = mat * vertices[i];
                    if (i == 0)
                        extents3d = new Extents3d(_pt, _pt);
                    else
                        extents3d.AddPoint(_pt);
                }
                // The diagonal of the box around the transformed vertices is compared; a diagonal
                // equal to the limit is kept because the test is strict.
                if (extents3d.MaxPoint.DistanceTo(extents3d.MinPoint) < mBigPoly_LongExt_MinExtLim_ROI)
                    return true;
            }
            return false;
        }
        /// <summary> 从 Human 计数
        /// 判断直线是否需要删除
        /// </summary>
        public bool IsLineFlt_ROI(Point3d start, Point3d end, ResolverPs ps, List<Point3d> rectROI)
        {
            // Item2 maps the endpoints into the space where the limit applies before the distance
            // is measured.
            var _res = SupportUniversal.GetParamTypeEnumAndMat_4Flt(ps, rectROI);
            double mLine_LongOrMidLen_MinLenLim_ROI = mLine_LongOrMidLen_MinLenLim_ROI_Dic[_res.Item1];
            Point3d _start = _res.Item2 * start;
            Point3d _end = _res.Item2 * end;
            bool _isFlt = false;
            // Drops lines shorter than the limit; for example limit 2 and transformed length 1.5
            // gives true, length 2 gives false.
            if (IsFlt_MinLenLim(_start, _end, mLine_LongOrMidLen_MinLenLim_ROI_Dic[_res.Item1]))
            {
                _isFlt = true;
            }
            return _isFlt;
        }
        /// <summary> 从 Human 计数
        /// 判断直线是否需要删除
        /// </summary>
        public bool IsLineFlt_NotROI(Point3d start, Point3d end, ResolverPs ps, List<Point3d> rectROI)
        {
            // Keeps a line only when its transformed length lies within [min, max], both ends
            // inclusive. Example: min 2, max 50, length 10 is kept and counted as saved; length 60
            // is dropped.
            var _res = SupportUniversal.GetParamTypeEnumAndMat_4Flt(ps, rectROI);
            double mLine_MidLen_MinLenLim_NotROI = mLine_MidLen_MinLenLim_NotROI_Dic[_res.Item1];
            double mLine_MidLen_MaxLenLim_NotROI = mLine_MidLen_MaxLenLim_NotROI_Dic[_res.Item1];
            Point3d _start = _res.Item2 * start;
            Point3d _end = _res.Item2 * end;
            bool _isFlt = false;
            if (IsFlt_MinLenLim(_start, _end, mLine_MidLen_MinLenLim_NotROI_Dic[_res.Item1]) ||
                IsFlt_MaxLenLim(_start, _end, mLine_MidLen_MaxLenLim_NotROI_Dic[_res.Item1]))
            {
                _isFlt = true;
            }
            else
            {
                // mCountLineAll is incremented on every call, so saved/all gives the fraction
                // kept.
                mStatistic.mCountLineSaved++;
            }
            mStatistic.mCountLineAll++;
            return _isFlt;
        }
        /// <summary> 从 Human 计数
        /// 判断圆弧是否需要删除
        /// </summary>
        public bool IsArcFlt_ROI(Point3d start, Point3d end, ResolverPs ps, List<Point3d> rectROI)
        {
            var _res = SupportUniversal.GetParamTypeEnumAndMat_4Flt(ps, rectROI);
            double mLine_LongOrMidLen_MinLenLim_ROI = mLine_LongOrMidLen_MinLenLim_ROI_Dic[_res.Item1];
            Point3d _start = _res.Item2 * start;
            Point3d _end = _res.Item2 * end;
            bool _isFlt = false;
            // The chord between the endpoints is measured, not the arc length, so a full arc whose
            // start equals its end has length 0 and is dropped by any positive limit.
            if (IsFlt_MinLenLim(_start, _end, mLine_LongOrMidLen_MinLenLim_ROI_Dic[_res.Item1]))
            {
                _isFlt = true;
            }
            return _isFlt;
        }
        /// <summary> 从 Human 计数
        /// 判断圆弧是否需要删除
        /// </summary>
        public bool IsArcFlt_NotROI(Point3d start, Point3d end, ResolverPs ps, List<Point3d> rectROI)
        {
            // Every arc outside the region is dropped; the call only counts it.
            mStatistic.mCountArcAll++;
            return true; //  直接删光
        }
        /// <summary> 从 Human 计数
        /// 判断椭圆弧是否需要删除
        /// </summary>
        public bool IsElArcFlt_ROI(Point3d start, Point3d end, ResolverPs ps, List<Point3d> rectROI)
        {
            var _res = SupportUniversal.GetParamTypeEnumAndMat_4Flt(ps, rectROI);
            double mLine_LongOrMidLen_MinLenLim_ROI = mLine_LongOrMidLen_MinLenLim_ROI_Dic[_res.Item1];
            Point3d _start = _res.Item2 * start;
            Point3d _end = _res.Item2 * end;
            bool _isFlt = false;
            // Uses the line length limit on the elliptical arc's chord, with the same zero-chord
            // outcome as IsArcFlt_ROI.
            if (IsFlt_MinLenLim(_start, _end, mLine_LongOrMidLen_MinLenLim_ROI_Dic[_res.Item1]))
            {
                _isFlt = true;
            }
            return _isFlt;
        }
        /// <summary> 从 Human 计数
        /// 判断椭圆弧是否需要删除
        /// </summary>
        public bool IsElArcFlt_NotROI()
        {
            // Takes no arguments and always drops, counting only.
            mStatistic.mCountElArcAll++;
            return true; //  直接删光
        }
        /// <summary> 从 Human 计数
        /// 判断圆形是否需要删除
        /// </summary>
        public bool IsCircleFlt_ROI(double radius, ResolverPs ps, List<Point3d> rectROI)
        {
            var _res = SupportUniversal.GetParamTypeEnumAndMat_4Flt(ps, rectROI);
            double mLine_LongOrMidLen_MinLenLim_ROI = mLine_LongOrMidLen_MinLenLim_ROI_Dic[_res.Item1];
            // GetScale gives one scale factor for the matrix, so the radius is scaled uniformly;
            // for example scale 2 and radius 1.5 gives 3, compared against the line length limit.
            double _radius = _res.Item2.GetScale() * radius;
            bool _isFlt = false;
            if (IsFlt_MinLenLim(_radius, mLine_LongOrMidLen_MinLenLim_ROI_Dic[_res.Item1]))
            {
                _isFlt = true;
            }
            return _isFlt;
        }
        /// <summary> 从 Human 计数
        /// 判断圆形是否需要删除
        /// </summary>
        public bool IsCircleFlt_NotROI(double radius, ResolverPs ps, List<Point3d> rectROI)
        {
            // Every circle outside the region is dropped after being counted.
            mStatistic.mCountCircleAll++;
            return true; //  直接删光
        }
        /// <summary>
        /// 判断连线长度是否低于下限
        /// </summary>
        /// <returns></returns>
        private static bool IsFlt_MinLenLim(Point3d start, Point3d end, double minLenLim)
        {
            // Reduces the point pair to its distance so both overloads share one strict "less
            // than" rule.
            return IsFlt_MinLenLim(start.DistanceTo(end), minLenLim);
        }
        /// <summary>
        /// 判断连线长度是否低于下限
        /// </summary>
        private static bool IsFlt_MinLenLim(double len, double minLenLim)
        {
            bool _isFlt = false;
            // A length exactly at the limit is kept.
            if (len < minLenLim)
            {
                _isFlt = true;
            }
            return _isFlt;
        }
        /// <summary>
        /// 判断连线长度是否大于上限
        /// </summary>
        private static bool IsFlt_MaxLenLim(Point3d start, Point3d end, double maxLenLim)
        {
            bool _isFlt = false;
            // Strict "greater than": a length exactly at the maximum is kept.
            if (start.DistanceTo(end) > maxLenLim)
            {
                _isFlt = true;
            }
            return _isFlt;
        }
        #endregion

        #region 从 Transient 转成简单图元中得到的文本
        /// <summary> 从 Human 计数
        /// 判断文本是否需要删除
        /// </summary>
        public bool IsTextFlt_ROI(string content, double height, ResolverPs ps, List<Point3d> rectROI)
        {
            var _res = SupportUniversal.GetParamTypeEnumAndMat_4Flt(ps, rectROI);
            double mLine_LongOrMidLen_MinLenLim_ROI = mLine_LongOrMidLen_MinLenLim_ROI_Dic[_res.Item1];
            bool _isFlt = false;
            // The height is compared as given, without the matrix, against the line length limit,
            // so texts shorter than that limit are dropped.
            if (IsFlt_MinLenLim(height, mLine_LongOrMidLen_MinLenLim_ROI_Dic[_res.Item1]))
            {
                _isFlt = true;
            }
            return _isFlt;
        }
        public bool IsTextFlt_NotROI(string content, double height, Stack<string> rxClassName_Stack, ResolverPs ps, List<Point3d> rectROI)
        {
            bool _isFlt = false;
            // Keeps a text only when there is an enclosing class name on the stack, the most
            // recently pushed one is not in the class list, and the height/length rules keep it;
            // an empty stack drops the text.
            if (rxClassName_Stack.Count > 0 && IsTextFlt_RxClassName4Tangent_NotROI(rxClassName_Stack.Peek()) == false
                && IsTextFlt_Comm_NotROI(content, height, ps, rectROI) == false)
            {
                mStatistic.mCountTextSaved++;
            }
            else
            {
                _isFlt = true;
            }
            // Counted on every call whether kept or dropped.
            mStatistic.mCountTextAll++;
            return _isFlt;
        }
        private static bool IsTextFlt_RxClassName4Tangent_NotROI(string rxClassName)
        {
            bool _isFlt = false;
            // Exact, case-sensitive matches against a fixed set of thirteen class names.
            if (rxClassName == "IcDbAlignedDimension" || rxClassName == "IcDbDimension" || rxClassName == "IcDbSymbIndexPointer" || rxClassName == "IcDbSymbArrow"
                || rxClassName == "IcDbSymbMultiLeader" || rxClassName == "IcDbSymbElevation" || rxClassName == "IcDbSymbDrawingIndex" || rxClassName == "IcDbSheet"
                || rxClassName == "IcDbLineStair" || rxClassName == "IcDbRectStair" || rxClassName == "IcDbAxisLabel" || rxClassName == "IcDbRadiusDim"
                || rxClassName == "IcDbSpace")
            {
                _isFlt = true;
            }
            return _isFlt;
        }
        private static bool IsTextFlt_Comm_NotROI(string content, double height, ResolverPs ps, List<Point3d> rectROI)
        {
            // Picks the big and mid height limits for the current key, then chooses one of three
            // height bands.
            var _res = SupportUniversal.GetParamTypeEnumAndMat_4Flt(ps, rectROI);
            double mText_BigHei_MinHeiLim_NotROI = mText_BigHei_MinHeiLim_NotROI_Dic[_res.Item1];
            double mText_MidHei_MinHeiLim_NotROI = mText_MidHei_MinHeiLim_NotROI_Dic[_res.Item1];
            bool _isFlt = false;
            // Band rules, all strict: above the big height, drop only if longer than the
            // big-height character limit; at or below the mid height, always drop.
            if (height > mText_BigHei_MinHeiLim_NotROI)
            {
                if (content.Length > mBigHeiText_ManyChar_MinCharLim_NotROI)
                {
                    _isFlt = true;
                }
                else
                {
                    _isFlt = false;
                }
            }
            else if (height > mText_MidHei_MinHeiLim_NotROI)
            {
                // Mid band example: many-char limit 10, mid-char limit 3; a 12-character text is
                // dropped, a 5-character text is kept only if it contains an include-library
                // entry, and a 2-character text goes to the short-text rules.
                if (content.Length > mMidHeiText_ManyChar_MinCharLim_NotROI)
                {
                    _isFlt = true;
                }
                else if (content.Length > mMidHeiText_MidChar_MinCharLim_NotROI)
                {
                    if (IsTextFlt_ContainLib(content, mMidHeiText_MidChar_IncLib_NotROI))
                    {
                        _isFlt = false;
                    }
                    else
                    {
                        _isFlt = true;
                    }
                }
                else
                {
                    // Among short mid-height texts the exact string "0" is always dropped, and
                    // otherwise any text containing an exclusion-library entry is dropped.
                    if (content == "0")
                    {
                        _isFlt = true;
                    }
                    else
                    {
                        if (IsTextFlt_ContainLib(content, mMidHeiText_LilChar_ExcLib_NotROI))
                        {
                            _isFlt = true;
                        }
                        else
                        {
                            _isFlt = false;
                        }
                    }
                }
            }
            else
            {
                _isFlt = true;
            }
            return _isFlt;
        }
        /// <summary>
        /// Returns true on the first library entry found as a substring of content; an empty array
        /// gives false.
        /// </summary>
        private static bool IsTextFlt_ContainLib(string content, JArray lib_JArr)
        {
            bool _contain = false;
            for (int i = 0; i < lib_JArr.Count; i++)
            {
                // Each entry is turned into text with JToken.ToString before the ordinal substring
                // check.
                string _namIncLib = lib_JArr[i].ToString();
                if (content.Contains(_namIncLib))
                {
                    _contain = true;
                    break;
                }
            }
            return _contain;
        }
        /// <summary>
        /// 列表内为暂时认为不是地形图元raster的分类
        /// </summary>
        /// <param name="rxClassName"></param>
        /// <returns></returns>
        public static bool IsAxCompScatterFlt_RxClassName4Comm_ROI(string rxClassName)
        {
            bool _isFlt = false;
            if (rxClassName == "IcDbAlignedDimension" || rxClassName == "IcDbDimension" || rxClassName == "IcDbSymbIndexPointer" || rxClassName == "IcDbSymbArrow"
              || rxClassName == "IcDbSymbMultiLeader" || rxClassName == "IcDbSymbElevation" || rxClassName == "IcDbSymbDrawingName"
               || rxClassName == "IcDbSymbDrawingIndex" || rxClassName == "IcDbSheet" || rxClassName == "IcDbLineStair" || rxClassName == "IcDbRectStair"
               || rxClassName == "IcDbRadiusDim" || rxClassName == "IcDbSpace")
            {
                _isFlt = true;
            }
            else if (rxClassName == "AcDbAlignedDimension")
            {
                _isFlt = true;
            }
            else
            {
                _isFlt = false;
            }
            return _isFlt;
        }
        #endregion

        #region 从 Transient 转成展开后的复合图元中得到的文本/图块/图案填充
        /// <summary> 从 Human 计数
        /// 判断 drawableValue 是否需要删除
        /// </summary>
        public static bool IsFlt_AddValid2Ugm(List<Point3d> ldRu_BBox_4Compare, List<Point3d> rectROI, ClipBdInfo[] clipBdInfo_Arr, ResolverPs ps)
        {
            // Three checks in order, each able to short-circuit: outside the region, excluded by
            // clip boundaries, outside a viewport.
            if (IsFlt_RectROI(ldRu_BBox_4Compare, rectROI, ps))
                return true;

            if (IsFlt_PolyClip(ldRu_BBox_4Compare, clipBdInfo_Arr))
                return true;

            // Only the flag of the viewport result is used; the index is ignored.
            if (IsFlt_PolyVp(ldRu_BBox_4Compare, ps).Item1)
                return true;

            return false;
        }
        /// <summary> 从 Human 计数
        /// 判断 drawableValue 是否需要删除
        /// </summary>
        public static bool IsFlt_Drawable(Drawable value, Matrix3d modelToWorldTransform, List<Point3d> rectROI, ClipBdInfo[] clipBdInfo_Arr, ResolverPs ps)
        {
            // Anything that is not an Entity skips every check and is kept.
            Entity _entity = value as Entity;
            if (_entity != null)
            {
                if (IsFlt_Type(value, ps))
                    return true;

                LayerTableRecord layer = _entity.LayerId.GetObject(OpenMode.ForRead) as LayerTableRecord;
                // Invalid entities and those whose layer SupportUniversal.CanLayerOperate rejects
                // are dropped before any geometry is computed.
                if (!SupportUniversal.IsEntityValid(_entity) || !SupportUniversal.CanLayerOperate(layer, _entity)) return true;


                // A null or empty box keeps the entity, since nothing can be compared; otherwise
                // index 0 and 1 are read as the lower-left and upper-right corners.
                List<Point3d> ldRu_BBox_4Compare = SupportUniversal.GetLdRu_BBox(_entity, modelToWorldTransform);
                // 存在 ldRu_BBox_4Compare == null
                if (ldRu_BBox_4Compare == null || ldRu_BBox_4Compare.Count == 0)
                    return false;


                var _res = SupportUniversal.GetParamTypeEnumAndMat_4Flt(ps, rectROI);
                double mBBox_LongOrMidLen_MinLenLim = mBBox_LongOrMidLen_MinLenLim_Dic[_res.Item1];
                double mBrBBox_LongOrMidLen_MinLenLim_NotROI = mBrBBox_LongOrMidLen_MinLenLim_NotROI_Dic[_res.Item1];
                // Drops only when both box sides are under the limit. Example: limit 1, box 0.5 by
                // 0.8 is dropped, box 0.5 by 3 continues.
                if (Math.Abs(ldRu_BBox_4Compare[0].X - ldRu_BBox_4Compare[1].X) < mBBox_LongOrMidLen_MinLenLim 
                    && Math.Abs(ldRu_BBox_4Compare[0].Y - ldRu_BBox_4Compare[1].Y) < mBBox_LongOrMidLen_MinLenLim) return true; 


                // These content tests run only when there is no region; with a region they are
                // skipped.
                if (rectROI == null)
                { // 非 界外
                    if (IsFlt_NotImportant4Comm_NotROI(value) || IsFlt_RxClassName4Tangent_NotROI(value))
                        return true;

                    if (IsFlt_Br4Comm_NotROI(value, mBrBBox_LongOrMidLen_MinLenLim_NotROI))
                        return true;
                }

                // 循环成图功能的优化方案 20230323
                if (IsFlt_RectROI(ldRu_BBox_4Compare, rectROI, ps))
                {
                    if (IsFlt_RectROI_BrRotNot90Times(value, modelToWorldTransform, ps))
                        return true;
                }

                // Clip and viewport tests apply whether or not a region was given.
                if (IsFlt_PolyClip(ldRu_BBox_4Compare, clipBdInfo_Arr))
                    return true;

                var _polyVpRes = IsFlt_PolyVp(ldRu_BBox_4Compare, ps);
                if (_polyVpRes.Item1)
                    return true;
            }
            return false;
        }
        
        /// <summary> 从 Human 计数
        /// 过滤 .NET 对象类型 不过滤对 文字图层 有影响的类型
        /// </summary>
        public static bool IsFlt_Type(Drawable value, ResolverPs ps)
        {
            // Non-entities are never dropped by type.
            Entity _entity = value as Entity;
            if (_entity != null)
            {
                // 直接过滤
                Spline spline = _entity as Spline;
                AttributeDefinition attDef = value as AttributeDefinition;
                BlockBegin begin = value as BlockBegin;
                BlockEnd end = value as BlockEnd;
                // Splines, attribute definitions and block begin/end markers are dropped in every
                // space stage.
                if (spline != null || attDef != null || begin != null || end != null)
                    return true;

                Viewport viewport = value as Viewport;
                // Ps 图纸 Vp 视口 静默图元刷出去
                // Ps_Space 不去掉
                if (ps.mSpaceStage == SpaceStage.Ps_Vp && viewport == null)
                    return true;
                // Ps_Ps 视口静默图元去掉 
                if (ps.mSpaceStage == SpaceStage.Ps_Ps && viewport != null)
                    return true;
            }
            return false;
        }
        /// <summary> 从 Human 计数
        /// 过滤 .NET 对象类型 过滤对 文字图层 有影响的类型
        /// </summary>
        public static bool IsFlt_NotImportant4Comm_NotROI(Drawable value)
        {
            // Marks hatches, solids, dimensions, multileaders and leaders, plus MText whose Text
            // is longer than the mid-height many-character limit; everything else is kept by this
            // test.
            bool _isNotImportant4Comm = false;
            Hatch hatch = value as Hatch;
            // 图案填充
            Solid solid = value as Solid;
            // 实心填充
            Gssoft.Gscad.DatabaseServices.Dimension dim = value as Gssoft.Gscad.DatabaseServices.Dimension;
            // 尺寸
            MLeader mLeader = value as MLeader;
            // 多引线
            Leader leader = value as Leader;
            // 引线
            MText mText = value as MText;
            // 容易被无法识别的标注文字

            if (hatch != null || solid != null || dim != null || mLeader != null || leader != null)
            {
                _isNotImportant4Comm = true;
            }
            else if (mText != null && mText.Text.Length > mMidHeiText_ManyChar_MinCharLim_NotROI)
            {
                _isNotImportant4Comm = true;
            }
            return _isNotImportant4Comm;
        }
        /// <summary> 从 Human 计数
        /// 过滤 .NET 对象类型 过滤对 文字图层 
        /// 判断 _impRxClassName 是否需要删除
        /// </summary>
        public static bool IsFlt_RxClassName4Tangent_NotROI(Drawable value)
        {
            // Resolves the class name through ResolverImpx.GetImpRxClassName, then drops twelve
            // fixed names; unlike the string overload, IcDbAxisLabel is not in this list.
            bool isFlt = false;
            string _impRxClassName = ResolverImpx.GetImpRxClassName(value);
            if (_impRxClassName == "IcDbAlignedDimension" || _impRxClassName == "IcDbDimension" || _impRxClassName == "IcDbSymbIndexPointer" || _impRxClassName == "IcDbSymbArrow"
                || _impRxClassName == "IcDbSymbMultiLeader" || _impRxClassName == "IcDbSymbElevation"
                || _impRxClassName == "IcDbSymbDrawingIndex" || _impRxClassName == "IcDbSheet" || _impRxClassName == "IcDbLineStair"
                || _impRxClassName == "IcDbRectStair" || _impRxClassName == "IcDbRadiusDim" || _impRxClassName == "IcDbSpace")
            {
                isFlt = true;
            }
            // IcDbMText IcDbText
            // 存疑 且 TooMany 
            else if (_impRxClassName == "IcDbMText" || _impRxClassName == "IcDbText")
            {
                // For text classes the sub-texts are counted and the text is dropped when
                // mCountNrc exceeds its limit or mCountChar exceeds the mid-height many-character
                // limit.
                List<TextInfo> textInfos = SupportUniversal.GetSubTextInfos(value as Entity);
                TextInfosCounter ins_TextInfosCounter = new TextInfosCounter(textInfos);
                if (ins_TextInfosCounter.mCountNrc > mNrInTangentText_ManyQtyNr_MinQtyNrLim_NotROI
                        || ins_TextInfosCounter.mCountChar > mMidHeiText_ManyChar_MinCharLim_NotROI)
                {
                    isFlt = true;
                }
            }
            return isFlt;
        }
        /// <summary> 从 Human 计数
        /// 过滤 .NET 对象类型 过滤对 文字图层 
        /// </summary>
        public static bool IsFlt_Br4Comm_NotROI(Drawable value, double brBBox_LongOrMidLen_MinLenLim_NotROI)
        {
            bool isFlt = false;
            // Only block references are tested, and only those for which
            // SupportUniversal.BrHasSubBrDimSheet returns false at the given box limit.
            BlockReference br = value as BlockReference;
            if (br != null && !SupportUniversal.BrHasSubBrDimSheet(br, brBBox_LongOrMidLen_MinLenLim_NotROI)) // 20240306 引用周边 界内图 不需要
            {
                List<TextInfo> textInfos = SupportUniversal.GetSubTextInfos(br);
                TextInfosCounter ins_TextInfosCounter = new TextInfosCounter(textInfos);
                // Both mCountNrc and mCountChar must be positive; a block with either count at
                // zero is kept.
                if (ins_TextInfosCounter.mCountNrc > 0 && ins_TextInfosCounter.mCountChar > 0)
                {
                    // 包装汇总出现许多文本
                    if (ins_TextInfosCounter.mCountChar > mTotalCharInBr_ManyChar_MinCharLim_NotROI)
                    {
                        isFlt = true;
                    }
                    else if (ins_TextInfosCounter.mCountChar > mTotalCharInBr_MidChar_MinCharLim_NotROI)
                    { // 根据周围状态判别
                        if (ins_TextInfosCounter.mCountSymb > mTotalSymbInBr_ManyQtySymb_MinQtySymbLim_NotROI)
                        { // 存在大量符号
                            isFlt = true;
                        }
                        else if (ins_TextInfosCounter.mCountSymb > mTotalSymbInBr_MidQtySymb_MinQtySymbLim_NotROI)
                        { // 存在较多符号
                            // Moderate symbol count uses the Loose limits; for example with a
                            // loose average limit of 4, mAvgCharInN of 6 passes here, and the
                            // block is dropped only if mCountInfo is under the info limit.
                            if (ins_TextInfosCounter.mAvgCharInN > mAvgCharInN_ManyChar_MinCharLimLoose_NotROI
                                || ins_TextInfosCounter.mManyOrMidCharTextInBr_RatioChar > mManyOrMidCharTextInBr_ManyRatioChar_MinRatioCharLimLoose_NotROI)
                            {
                                if (ins_TextInfosCounter.mCountInfo < mTotalInfoInBr_LilQtyInfo_MaxQtyInfoLim_NotROI)
                                { // 包含文本非常少的含义说明
                                    isFlt = true;
                                }
                            }
                        }
                        else
                        { // 符号 非常少
                            // Low symbol count applies the same shape of test with the Stri
                            // limits, still requiring mCountInfo under the info limit to drop.
                            if (ins_TextInfosCounter.mAvgCharInN > mAvgCharInN_ManyChar_MinCharLimStri_NotROI
                                || ins_TextInfosCounter.mManyOrMidCharTextInBr_RatioChar > mManyOrMidCharTextInBr_ManyRatioChar_MinRatioCharLimStri_NotROI)
                            {
                                if (ins_TextInfosCounter.mCountInfo < mTotalInfoInBr_LilQtyInfo_MaxQtyInfoLim_NotROI)
                                { // 包含文本很少的含义说明
                                    isFlt = true;
                                }
                            }
                        }
                    }
                }
            }
            return isFlt;
        }

        #region 关于视口是否剪切 比例缩放 旋转 镜像
        public static bool IsFlt_RectROI_BrRotNot90Times(Drawable value, Matrix3d modelToWorldTransform, ResolverPs ps)
        {
            // The rotation is tested on the product of the region matrix and the model-to-world
            // transform, so both rotations count.
            Matrix3d _matArb2World = SupportUniversal.GetMat_4RectROI(ps);
            bool rotAngleIsNot90Times = SupportGeoSpace.RotAngleIsNot90Times(_matArb2World * modelToWorldTransform);
            BlockReference br = value as BlockReference;
            // Returns false (keep) only for a block reference whose combined rotation is not a
            // multiple of 90 degrees; any other drawable returns true.
            if (br != null & rotAngleIsNot90Times)
            {
                return false;
            }
            else
            {
                return true;
            } // 否则 图框 和 图名栏 和 单独的变换的小块
        }
        /// <summary>
        /// 界外 判断 圈
        /// </summary>
        /// <param name="ldRu_4Compare">当前绘制对象的包围盒</param>
        /// <param name="rectROI">感兴趣区域</param>
        /// <returns></returns>
        public static bool IsFlt_RectROI(List<Point3d> ldRu_4Compare, List<Point3d> rectROI, ResolverPs ps)
        {
            // Both lists must hold exactly two corners; any other shape, or a null region, means
            // nothing is dropped here.
            if (ldRu_4Compare != null && ldRu_4Compare.Count == 2 && rectROI != null && rectROI.Count == 2)
            {
                Matrix3d _matArb2World = SupportUniversal.GetMat_4RectROI(ps); // 2024年1月10日
                // All four corners are built and transformed, then boxed again, so a rotation into
                // the region frame still yields a box that covers the whole entity.
                List<Point3d> ldRu_BBox_PolyWorld = SupportGeoSpace.GetPolyFromLdRu(ldRu_4Compare);
                List<Point3d> ldRu_BBox_PolyArb = SupportGeoSpace.TransformPoly(ldRu_BBox_PolyWorld, _matArb2World);
                List<Point3d> ldRu_BBox_ArbArb = SupportGeoSpace.GetLdRuFromPoly(ldRu_BBox_PolyArb);
                // Drops only when the re-boxed entity and the region box do not overlap at all;
                // partial overlap keeps the entity.
                if (!SupportGeoSpace.RectsHaveIntersection(ldRu_BBox_ArbArb[0], ldRu_BBox_ArbArb[1], rectROI[0], rectROI[1]))
                {
                    return true;
                }
            }
            return false;
        }
        public static bool IsFlt_PolyClip(List<Point3d> ldRu_BBox_4Compare, ClipBdInfo[] clipBdInfo_Arr) // 按PolyWorld判断 三界 X Y
        {
            bool _isFlt = false;
            if (ldRu_BBox_4Compare != null && ldRu_BBox_4Compare.Count == 2)
            {
                // Boundaries are checked from the last to the first and the first one that drops
                // ends the loop; an empty array drops nothing. Only X and Y of the corners are
                // used.
                for (var j = clipBdInfo_Arr.Length - 1; j >= 0; j--) // ResolverObjectInfo 中 已经有 ResolverConfigInfo 的 剪切 
                {
                    Point2d ldPt = new Point2d(ldRu_BBox_4Compare[0].X, ldRu_BBox_4Compare[0].Y);
                    Point2d ruPt = new Point2d(ldRu_BBox_4Compare[1].X, ldRu_BBox_4Compare[1].Y);
                    ClipBdInfo clipBdInfo = clipBdInfo_Arr[j];
                    // A normal boundary drops boxes that do not touch its polygon; an inverted
                    // boundary drops boxes lying fully inside it.
                    if (clipBdInfo.mInvertedFlag == false
                        && SupportGeoPlane.IsRectIntersectWithPoly(ldPt, ruPt, clipBdInfo.mPoly) == false)
                    {
                        _isFlt = true;
                        break;
                    }
                    else if (clipBdInfo.mInvertedFlag == true
                        && SupportGeoPlane.IsRectInsidePoly(ldPt, ruPt, clipBdInfo.mPoly) == true)
                    {
                        _isFlt = true;
                        break;
                    }
                }
            }
            return _isFlt;
        }
        public static (bool, int) IsFlt_PolyVp(List<Point3d> ldRu_BBox_4Compare, ResolverPs ps)
        {
            // Runs only in the Ps_Ms stage; in any other stage the result is (false, -1).
            if (ldRu_BBox_4Compare != null && ldRu_BBox_4Compare.Count == 2 && ps.mSpaceStage == SpaceStage.Ps_Ms)
            {
                List<VpInfo> vpInfos = ps.mVpInfos;
                for (int i = 0; i < vpInfos.Count; i++)
                {
                    List<Point2d> curPoly_Ms = new List<Point2d>();
                    for (int j = 0; j < vpInfos[i].mVpVer_Ps.Count; j++)
                    {
                        curPoly_Ms.Add(new Point2d(vpInfos[i].mVpVer_Ps[j].X, vpInfos[i].mVpVer_Ps[j].Y));
                    }
                    // The box corners are mapped into each viewport's frame with the inverse of
                    // mVpMat_Ps2Ms and compared with that viewport's outline taken from mVpVer_Ps.
                    Point3d _ld_ArbVp = vpInfos[i].mVpMat_Ps2Ms.Inverse() * ldRu_BBox_4Compare[0];
                    Point3d _ru_ArbVp = vpInfos[i].mVpMat_Ps2Ms.Inverse() * ldRu_BBox_4Compare[1];

                    Point2d min_Ms = new Point2d(_ld_ArbVp.X, _ld_ArbVp.Y);
                    Point2d max_Ms = new Point2d(_ru_ArbVp.X, _ru_ArbVp.Y);
                    // Returns at the first viewport that does not touch the box, with its index,
                    // so being outside any single viewport drops the entity; with no viewports it
                    // returns (false, -1).
                    if (SupportGeoPlane.IsRectIntersectWithPoly(min_Ms, max_Ms, curPoly_Ms) == false)
                    {
                        return (true, i);
                    }
                }
            }
            return (false, -1);
        }

        #endregion
        #endregion
    }
}
