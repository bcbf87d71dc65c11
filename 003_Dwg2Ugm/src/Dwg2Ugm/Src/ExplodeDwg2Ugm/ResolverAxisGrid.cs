/*
 * Finds a drawing's axis grid, meaning labels made of a circle with a short text, each tied to a
 * grid line, and groups the lines into sets parallel to X and to Y. Thresholds are read once from
 * a JSON config into static fields. An instance gathers results in two ways. ResovleAxes4UgmAdd
 * explodes one entity at a time and adds any resolved sets to the instance lists. The AddValid_*
 * methods collect loose circles, texts and segments from model space. ResolveAllAxes4UgmEncap must
 * run after all adds: it de-duplicates the sets, and if that does not leave exactly two, it
 * rebuilds them from the loose items and tries again; CalcVec then reads that result.
 * ResolveIntersections4Json_FromModelSpace_Scatter separately writes the labelled lines and their
 * pairwise crossings to a JSON file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json.Linq;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Runtime;
using Dwg2Ugm.Src.Log;
using Dwg2Ugm.Src.Support;
using Dwg2Ugm.Src.Comm;
using System.Threading;

namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// Static fields hold the thresholds shared by every instance. Instance fields hold one run's
    /// gathered and resolved data, and calls are meant to be made repeatedly on the same instance.
    /// </summary>
    public class ResolverAxisGrid
    {
        /// <summary>
        /// Stays null when the config path is null or empty. In that case every threshold below
        /// keeps the default 0.0.
        /// </summary>
        public static JObject mAxisGridConfig_JObj = null;
        /// <summary>
        /// Thresholds for the tangent route: minimum long side of the entity's bounding box,
        /// minimum number of exploded sub-entities, and the ratio handed to
        /// ResolverAxisSetPar.GetAxDir.
        /// </summary>
        public static double mImpAxBBox_LongLen_MinLenLim_Tangent;
        public static double mImpAxSub_ManyQty_MinQtyLim_Tangent;
        public static double mLineSegsPar_ManyRatioPar_MinRatioParLim_Tangent;
        /// <summary>
        /// Thresholds for the block-reference route: minimum block bounding-box diagonal, minimum
        /// diagonal of the longest child Dimension, and the share of labels that must relate to a
        /// segment before the first pass is accepted.
        /// </summary>
        public static double mBrDiag_LongLen_MinLenLim_NotTangent;
        public static double mDimDiag_LongLen_MinLenLim_NotTangent;
        public static double mAxLabelRelated2LineSeg_ManyRatioRelated_MinRatioRelatedLim_NotTangent;
        /// <summary>
        /// Filters for loose model-space items: the allowed circle radius range, the maximum text
        /// length in characters, and the allowed text height range.
        /// </summary>
        public static double mAxLabelCircle_MidRad_MinRadLim_Scatter;
        public static double mAxLabelCircle_MidRad_MaxRadLim_Scatter;
        public static double mAxLabelText_LilChar_MaxCharLim_Scatter;
        public static double mAxLabelText_MidHei_MinHeiLim_Scatter;
        public static double mAxLabelText_MidHei_MaxHeiLim_Scatter;
        /// <summary>
        /// Shared tolerances for both routes: near-equal parallel lines, the short-segment cap,
        /// coincident points, near-equal radii and point-on-circle distance.
        /// </summary>
        public static double mSameAxParLine_SmallDiff_MaxDiffLim;
        public static double mAxLineSeg_ShortLen_MaxLenLim_Ax;
        public static double mSamePoint_NearDis_MaxDisLim_Ax;
        public static double mSameCircle_SmallRadDiff_MaxRadDiffLim_Ax;
        public static double mPointOnCircle_NearDis_MaxDisLim_Ax;
        /// <summary>
        /// Runs once per process before first use of the class. A missing key makes the indexer
        /// return null, so ToString throws and the error surfaces as a TypeInitializationException
        /// on first access to the class.
        /// </summary>
        static ResolverAxisGrid()
        {
            //配置文件读取
            if (GlobalFixedConfig.mAxisGridConfigJson_FilePath != null && GlobalFixedConfig.mAxisGridConfigJson_FilePath != "")
            {
                if (mAxisGridConfig_JObj == null)
                {
                    // Reads the whole file and parses it as one JSON object. A read or parse error
                    // also ends type initialisation.
                    string jsonTotalContent = File.ReadAllText(GlobalFixedConfig.mAxisGridConfigJson_FilePath);
                    mAxisGridConfig_JObj = JObject.Parse(jsonTotalContent);
                }
            }

            if (mAxisGridConfig_JObj != null)
            {
                // Each value goes through ToString and then double.Parse, so a JSON number and a
                // numeric string both parse. The current culture's decimal separator applies.
                mImpAxBBox_LongLen_MinLenLim_Tangent = double.Parse(mAxisGridConfig_JObj["ImpAxBBox_LongLen_MinLenLim_Tangent"].ToString());
                mImpAxSub_ManyQty_MinQtyLim_Tangent = double.Parse(mAxisGridConfig_JObj["ImpAxSub_ManyQty_MinQtyLim_Tangent"].ToString());
                mLineSegsPar_ManyRatioPar_MinRatioParLim_Tangent = double.Parse(mAxisGridConfig_JObj["LineSegsPar_ManyRatioPar_MinRatioParLim_Tangent"].ToString());
                mBrDiag_LongLen_MinLenLim_NotTangent = double.Parse(mAxisGridConfig_JObj["BrDiag_LongLen_MinLenLim_NotTangent"].ToString());
                mDimDiag_LongLen_MinLenLim_NotTangent = double.Parse(mAxisGridConfig_JObj["DimDiag_LongLen_MinLenLim_NotTangent"].ToString());
                mAxLabelRelated2LineSeg_ManyRatioRelated_MinRatioRelatedLim_NotTangent = double.Parse(mAxisGridConfig_JObj["AxLabelRelated2LineSeg_ManyRatioRelated_MinRatioRelatedLim_NotTangent"].ToString());

                mAxLabelCircle_MidRad_MinRadLim_Scatter = double.Parse(mAxisGridConfig_JObj["AxLabelCircle_MidRad_MinRadLim_Scatter"].ToString());
                mAxLabelCircle_MidRad_MaxRadLim_Scatter = double.Parse(mAxisGridConfig_JObj["AxLabelCircle_MidRad_MaxRadLim_Scatter"].ToString());
                mAxLabelText_LilChar_MaxCharLim_Scatter = double.Parse(mAxisGridConfig_JObj["AxLabelText_LilChar_MaxCharLim_Scatter"].ToString());
                mAxLabelText_MidHei_MinHeiLim_Scatter = double.Parse(mAxisGridConfig_JObj["AxLabelText_MidHei_MinHeiLim_Scatter"].ToString());
                mAxLabelText_MidHei_MaxHeiLim_Scatter = double.Parse(mAxisGridConfig_JObj["AxLabelText_MidHei_MaxHeiLim_Scatter"].ToString());

                mSameAxParLine_SmallDiff_MaxDiffLim = double.Parse(mAxisGridConfig_JObj["SameAxParLine_SmallDiff_MaxDiffLim"].ToString());
                mAxLineSeg_ShortLen_MaxLenLim_Ax = double.Parse(mAxisGridConfig_JObj["AxLineSeg_ShortLen_MaxLenLim_Ax"].ToString());
                mSamePoint_NearDis_MaxDisLim_Ax = double.Parse(mAxisGridConfig_JObj["SamePoint_NearDis_MaxDisLim_Ax"].ToString());
                mSameCircle_SmallRadDiff_MaxRadDiffLim_Ax = double.Parse(mAxisGridConfig_JObj["SameCircle_SmallRadDiff_MaxRadDiffLim_Ax"].ToString());
                mPointOnCircle_NearDis_MaxDisLim_Ax = double.Parse(mAxisGridConfig_JObj["PointOnCircle_NearDis_MaxDisLim_Ax"].ToString());
            }
        }

        /// <summary>
        /// Only gates the JSON intersection output. The UGM resolution ignores it.
        /// </summary>
        public bool mIsDeepenDesign = false;
        /// <summary>
        /// The four loose lists below are filled only by the AddValid_* methods. Both model-space
        /// resolutions read them, and nothing here clears them.
        /// </summary>
        public List<Circle> mAxLabelCircles_Scatter = null;
        public List<SimpleText> mAxLabelTexts_Scatter = null;
        public List<LineSegment3d> mAxLineSegs_Par_Scatter = null;
        public List<LineSegment3d> mAxLineSegs_NotPar_Scatter = null;
        /// <summary>
        /// Merged label-to-segment map from every successful per-entity resolution. The model-space
        /// rebuild replaces it as a whole.
        /// </summary>
        public Dictionary<AxisLabel, LineSegment3d> mAxLabel2AxLineSeg_Map_Scatter4Ugm = null;
        /// <summary>
        /// Sets that resolved: the tangent route adds one per entity, while the block route and the
        /// rebuild add an X and a Y set together.
        /// </summary>
        public List<ResolverAxisSetPar> mAxSetsPar_Resolved4Ugm = null;
        /// <summary>
        /// Result of ResolverAxisSetPar.Duplicate_AxSetsPar. It counts as usable only when it holds
        /// exactly two sets, which is what mIsDupliValid records.
        /// </summary>
        public List<ResolverAxisSetPar> mAxSetsPar_Resolved4Ugm_Dupli = null;
        public bool mIsDupliValid = false;
        /// <summary>
        /// Raw map and loosely filtered map built for the JSON output. They are kept apart from the
        /// UGM map so the two outputs do not overwrite each other.
        /// </summary>
        public Dictionary<AxisLabel, LineSegment3d> mAxLabel2AxLineSeg_Map_Scatter4Json = null;
        public Dictionary<AxisLabel, LineSegment3d> mAxLabel2AxLineSeg_Map_Flt4Json = null;

        /// <summary>
        /// Every collection starts non-null and empty, so later Count reads and Add calls need no
        /// null checks.
        /// </summary>
        public ResolverAxisGrid(bool _isDeepenDesign)
        {
            mIsDeepenDesign = _isDeepenDesign;
            mAxLabelCircles_Scatter = new List<Circle>();
            mAxLabelTexts_Scatter = new List<SimpleText>();
            mAxLineSegs_Par_Scatter = new List<LineSegment3d>();
            mAxLineSegs_NotPar_Scatter = new List<LineSegment3d>();
            mAxLabel2AxLineSeg_Map_Scatter4Ugm = new Dictionary<AxisLabel, LineSegment3d>();
            mAxSetsPar_Resolved4Ugm = new List<ResolverAxisSetPar>();
            mAxSetsPar_Resolved4Ugm_Dupli = new List<ResolverAxisSetPar>();
            mIsDupliValid = false;
            mAxLabel2AxLineSeg_Map_Scatter4Json = new Dictionary<AxisLabel, LineSegment3d>();
            mAxLabel2AxLineSeg_Map_Flt4Json = new Dictionary<AxisLabel, LineSegment3d>();
        }

        /// <summary>
        /// Entry point per entity, and entities outside the ROI are ignored. Tangent entities first
        /// try the route driven by the RX class name. If that yields no successful set, they fall
        /// back to the block-reference route, which does nothing unless the entity is a
        /// BlockReference.
        /// </summary>
        public void ResovleAxes4UgmAdd(Entity entity, Matrix3d mat, bool isROI, bool isTangent)
        {
            if (isROI)
            {
                if (isTangent)
                {
                    //Impx: Relationship between axis set parallel and entity
                    bool isResolveSucces = ResolveAxis4UgmAdd_FromImpx_Tangent(entity, mat);

                    if (!isResolveSucces)
                    {
                        //Block Reference: Relationship between axis set parallel and entity
                        ResolveAxes4UgmAdd_FromBr_NotTangent(entity, mat);
                    }
                }
                else
                {
                    //UAV Diagram(BlockReference): Relationship between axis set parallel and entity
                    ResolveAxes4UgmAdd_FromBr_NotTangent(entity, mat);
                }
            }
        }

        /// <summary>
        /// Returns mResolveSuccess of the single set built here. It is false when no axis RX class
        /// name is found, the map is empty, or GetAxDir reports None. Only one direction is
        /// resolved per entity, unlike the block route, which needs both directions.
        /// </summary>
        private bool ResolveAxis4UgmAdd_FromImpx_Tangent(Entity entity, Matrix3d mat)
        {
            bool isResolveSucces = false;
            if (entity != null)
            {
                String axisRxClassName = ResolverImpx.GetAxisRxClassName_Tangent(entity);
                if (axisRxClassName != null)
                {
                    UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<String>()
                                        {
                                            string.Format("ThreadId: {0}",Thread.CurrentThread.ManagedThreadId),
                                            string.Format("ResolveAxis4UgmAdd_FromImpx_Tangent: Start"),
                                        });

                    // Used only for the log and stays "None" unless a direction was found.
                    String parType = "None";
                    // Built with the default constructor so the closing log line has an object
                    // whose counts it can read, even when nothing resolved.
                    ResolverAxisSetPar axSetPar_Cur = new ResolverAxisSetPar();
                    Dictionary<AxisLabel, LineSegment3d> axLabel2AxLineSeg_Map_Cur = GetAxLabel2AxLineSeg_Map_FromImpx_Tangent(entity, mat);
                    if (axLabel2AxLineSeg_Map_Cur != null && axLabel2AxLineSeg_Map_Cur.Count != 0)
                    {
                        // Works out from the map alone whether the segments run mostly along X or
                        // along Y, using the configured parallel ratio.
                        AxisDir axDir_Cur = ResolverAxisSetPar.GetAxDir(axLabel2AxLineSeg_Map_Cur, mLineSegsPar_ManyRatioPar_MinRatioParLim_Tangent);
                        if (axDir_Cur != AxisDir.None)
                        {
                            axSetPar_Cur = new ResolverAxisSetPar(axDir_Cur, axLabel2AxLineSeg_Map_Cur);
                            if (axSetPar_Cur.mResolveSuccess)
                            {
                                // DicAddRange uses Dictionary.Add, so an AxisLabel key already
                                // merged from an earlier entity throws ArgumentException. Which
                                // keys count as equal depends on AxisLabel's equality.
                                DicAddRange(ref mAxLabel2AxLineSeg_Map_Scatter4Ugm, axLabel2AxLineSeg_Map_Cur);
                                mAxSetsPar_Resolved4Ugm.Add(axSetPar_Cur);
                            }

                            if (axSetPar_Cur.mAxDir == AxisDir.Par2X)
                            {
                                parType = "Parallel2X";
                            }
                            else if (axSetPar_Cur.mAxDir == AxisDir.Par2Y)
                            {
                                parType = "Parallel2Y";
                            }
                            isResolveSucces = axSetPar_Cur.mResolveSuccess;
                        }
                    }

                    UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<String>()
                                        {
                                            string.Format("ThreadId: {0}",Thread.CurrentThread.ManagedThreadId),
                                            string.Format("Current axLabel2AxLineSeg_Map_Cur.Count={0}",axLabel2AxLineSeg_Map_Cur.Count),
                                            string.Format("axSetPar_Cur.mAxLabel2AxLineSeg_Map.Count={0}",axSetPar_Cur.mAxLabel2AxLineSeg_Map.Count),
                                            string.Format("axSetPar_Cur.mAxDir={0}",parType),
                                            string.Format("axSetPar_Cur.mAxLabelFlt2AxParLine_List.Count={0}",axSetPar_Cur.mAxLabelFlt2AxParLine_List.Count),
                                            string.Format("ResolveAxis4UgmAdd_FromImpx_Tangent: {0}",isResolveSucces ? "Success" : "Fail"),
                                        });
                }
            }
            return isResolveSucces;
        }

        /// <summary>
        /// An Explode failure leaves the collection empty, so the count check below fails and an
        /// empty map is returned. A failure to read the extents leaves -1, which passes the size
        /// gate, so such an entity is judged by sub-entity count alone. Example with a limit of
        /// 1000: an 800 by 1200 box has a long side of 1200, which passes, while 800 by 900 returns
        /// an empty map.
        /// </summary>
        private Dictionary<AxisLabel, LineSegment3d> GetAxLabel2AxLineSeg_Map_FromImpx_Tangent(Entity entity, Matrix3d mat)
        {
            DBObjectCollection dBObjects = new DBObjectCollection();
            try
            {
                entity.Explode(dBObjects);
            }
            catch (System.Exception)
            {

            }

            double axBBox_LongLen_Cur = -1;
            try
            {
                Extents3d extents3d = entity.GeometricExtents;
                double extLen = extents3d.MaxPoint.X - extents3d.MinPoint.X;
                double extWid = extents3d.MaxPoint.Y - extents3d.MinPoint.Y;
                axBBox_LongLen_Cur = Math.Max(extLen, extWid);
            }
            catch (System.Exception)
            {

            }

            Dictionary<AxisLabel, LineSegment3d> axLabel2AxLineSeg_Map = new Dictionary<AxisLabel, LineSegment3d>();
            if (axBBox_LongLen_Cur < 0 || axBBox_LongLen_Cur > mImpAxBBox_LongLen_MinLenLim_Tangent)
            {
                // Compares the int count with the double threshold. A threshold of 20 needs at
                // least 20 exploded objects.
                if (dBObjects.Count >= mImpAxSub_ManyQty_MinQtyLim_Tangent)
                {
                    List<LineSegment3d> axLineSegs = new List<LineSegment3d>();
                    List<LineSegment3d> axLineSegs_Par2X = new List<LineSegment3d>();
                    List<LineSegment3d> axLineSegs_Par2Y = new List<LineSegment3d>();
                    List<LineSegment3d> axLineSegs_NotPar = new List<LineSegment3d>();
                    List<AxisLabel> axLabels = new List<AxisLabel>();
                    for (int iLoop = 0; iLoop < dBObjects.Count; iLoop++)
                    {
                        Entity subEntity = dBObjects[iLoop] as Entity;
                        if (subEntity != null)
                        {
                            // Lines are sorted by orientation. Other sub-entities are recognised
                            // only by the RX class name string.
                            Line subLine = subEntity as Line;
                            String subRxClassName = subEntity.GetRXClass().Name;
                            if (subLine != null)
                            {
                                Add_AxLineSeg_FromLine(subLine, mat, mAxLineSeg_ShortLen_MaxLenLim_Ax, ref axLineSegs_Par2X, ref axLineSegs_Par2Y, ref axLineSegs_NotPar);
                            }
                            else if (subRxClassName == "IcDbSymbDrawingIndex")
                            {
                                //subEntity(mat * Point): locLd, locRu; Circle: radius

                                DBObjectCollection attrElems = new DBObjectCollection();
                                // A symbol counts only if it explodes into exactly two parts, a
                                // circle and a text. The circle's transformed center becomes the
                                // label location and its scaled radius becomes the label height.
                                subEntity.Explode(attrElems);
                                if (attrElems.Count == 2)
                                {
                                    Circle attrCircle0 = attrElems[0] as Circle;
                                    Circle attrCircle1 = attrElems[1] as Circle;

                                    // Location starts as NaN and height as 0. When neither part is
                                    // a circle, height stays 0 and the final check drops the
                                    // symbol.
                                    Point3d attrText_Loc = new Point3d(double.NaN, double.NaN, Double.NaN);
                                    double attrText_Hei = 0;
                                    string attrText_Content = null;
                                    if (attrCircle0 != null)
                                    {
                                        attrText_Loc = mat * attrCircle0.Center;
                                        // GetScale gives the matrix's scale factor, so a radius of
                                        // 2.5 under a scale of 100 becomes a height of 250.
                                        attrText_Hei = mat.GetScale() * attrCircle0.Radius;
                                        // When both parts are circles, the first wins and the
                                        // second is read as text. GetDBTextStr_Tangent then
                                        // returns null and no label is added.
                                        attrText_Content = GetDBTextStr_Tangent(attrElems[1] as Entity);
                                    }
                                    else if (attrCircle1 != null)
                                    {
                                        attrText_Loc = mat * attrCircle1.Center;
                                        attrText_Hei = mat.GetScale() * attrCircle1.Radius;
                                        attrText_Content = GetDBTextStr_Tangent(attrElems[0] as Entity);
                                    }

                                    if (SupportUniversal.IsPointValid(attrText_Loc) && attrText_Hei != 0 && attrText_Content != null)
                                    {
                                        axLabels.Add(new AxisLabel(attrText_Content, attrText_Loc, attrText_Hei));
                                    }
                                }
                            }
                        }
                    }
                    // Only the X- and Y-parallel segments become candidates. The non-parallel ones
                    // go to RelateAxLabel2AxLineSeg as a separate list.
                    axLineSegs.AddRange(axLineSegs_Par2X);
                    axLineSegs.AddRange(axLineSegs_Par2Y);

                    axLabel2AxLineSeg_Map = ResolverAxisSetPar.RelateAxLabel2AxLineSeg(axLabels, axLineSegs, axLineSegs_NotPar, mSamePoint_NearDis_MaxDisLim_Ax, mPointOnCircle_NearDis_MaxDisLim_Ax, "par2XY");
                }
            }

            return axLabel2AxLineSeg_Map;
        }

        /// <summary>
        /// Returns a DBText's string directly. Otherwise, while the entity's RX class is IcDbText
        /// or IcDbMText and exploding it yields exactly one object, it steps into that object until
        /// a DBText appears. Any other class, an Explode exception, or a count other than one ends
        /// the loop with null.
        /// </summary>
        private string GetDBTextStr_Tangent(Entity entity)
        {
            String str = null;
            if (entity != null)
            {
                DBText dBText = entity as DBText;
                if (dBText != null)
                {
                    str = dBText.TextString;
                }
                else
                {
                    Entity entity_Cur = entity;
                    while (true)
                    {
                        String rxClassName_Cur = entity_Cur.GetRXClass().Name;
                        if (rxClassName_Cur == "IcDbText" || rxClassName_Cur == "IcDbMText")
                        {
                            DBObjectCollection dBObjects = new DBObjectCollection();
                            try
                            {
                                entity_Cur.Explode(dBObjects);
                            }
                            catch (System.Exception)
                            {
                                break;
                            }
                            if (dBObjects.Count == 1)
                            {
                                if ((dBObjects[0] as DBText) == null)
                                {
                                    entity_Cur = dBObjects[0] as Entity;
                                    continue;
                                }
                                else
                                {
                                    str = (dBObjects[0] as DBText).TextString;
                                    break;
                                }
                            }
                            else
                            {
                                break;
                            }
                        }
                        else
                        {
                            break;
                        }
                    }
                }
            }
            return str;
        }

        /// <summary>
        /// Runs only for a BlockReference that passes the pre-screen, and only then is anything
        /// logged. Both an X set and a Y set are built from the same map, and they are stored only
        /// when both succeed, so this route adds sets in pairs.
        /// </summary>
        private void ResolveAxes4UgmAdd_FromBr_NotTangent(Entity entity, Matrix3d mat)
        {
            bool isResolveSucces = false;
            BlockReference br = entity as BlockReference;
            if (br != null)
            {
                if (JudgeBrContainsAxSetPar_NotTangent(br, mat))
                {
                    UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<String>()
                                        {
                                            string.Format("ThreadId: {0}",Thread.CurrentThread.ManagedThreadId),
                                            string.Format("ResolveAxes4UgmAdd_FromBr_NotTangent: Start"),
                                        });

                    Dictionary<AxisLabel, LineSegment3d> axLabel2AxLineSeg_Map_Cur = GetAxLabel2AxLineSeg_Map_FromBr_NotTangent(br, mat);
                    if (axLabel2AxLineSeg_Map_Cur != null && axLabel2AxLineSeg_Map_Cur.Count != 0)
                    {
                        ResolverAxisSetPar axSetPar_Cur_2X = new ResolverAxisSetPar(AxisDir.Par2X, axLabel2AxLineSeg_Map_Cur);
                        ResolverAxisSetPar axSetPar_Cur_2Y = new ResolverAxisSetPar(AxisDir.Par2Y, axLabel2AxLineSeg_Map_Cur);
                        if (axSetPar_Cur_2X.mResolveSuccess && axSetPar_Cur_2Y.mResolveSuccess)
                        {
                            DicAddRange(ref mAxLabel2AxLineSeg_Map_Scatter4Ugm, axLabel2AxLineSeg_Map_Cur);

                            mAxSetsPar_Resolved4Ugm.Add(axSetPar_Cur_2X);
                            mAxSetsPar_Resolved4Ugm.Add(axSetPar_Cur_2Y);

                            isResolveSucces = true;
                        }
                    }

                    UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<String>()
                                        {
                                            string.Format("ThreadId: {0}",Thread.CurrentThread.ManagedThreadId),
                                            string.Format("ResolveAxes4UgmAdd_FromBr_NotTangent: {0}",isResolveSucces ? "Success" : "Fail"),
                                        });
                }
            }
        }

        /// <summary>
        /// Pre-screen with two size tests. The block's bounding-box diagonal must reach
        /// mBrDiag_LongLen_MinLenLim_NotTangent. The diagonal of the largest Dimension among its
        /// direct children must reach mDimDiag_LongLen_MinLenLim_NotTangent. A block with no
        /// Dimension keeps maxLen at -1 and is rejected.
        /// </summary>
        private bool JudgeBrContainsAxSetPar_NotTangent(BlockReference br, Matrix3d mat)
        {
            List<Point3d> ext = SupportUniversal.GetLdRu_BBox(br, mat);
            // An empty corner list rejects the block. A non-empty one is read as its two corners,
            // lower-left and upper-right.
            if (ext.Count == 0)
            {
                return false;
            }
            else
            {
                // Example with a limit of 3000: corners (0,0) and (3000,4000) give a diagonal of
                // 5000, which passes.
                if (ext[1].DistanceTo(ext[0]) < mBrDiag_LongLen_MinLenLim_NotTangent)
                {
                    return false;
                }
                else
                {
                    DBObjectCollection dBObjectCollection = new DBObjectCollection();
                    try
                    {
                        br.Explode(dBObjectCollection);
                    }
                    catch (System.Exception)
                    {
                        return false;
                    }

                    double maxLen = -1;
                    for (int iLoop = 0; iLoop < dBObjectCollection.Count; iLoop++)
                    {
                        Entity entity_Cur = dBObjectCollection[iLoop] as Entity;

                        Dimension dimension = entity_Cur as Dimension;
                        if (dimension != null)
                        {
                            List<Point3d> dimExt = SupportUniversal.GetLdRu_BBox(dimension, mat);
                            if (dimExt.Count == 2)
                            {
                                double dimLen = dimExt[1].DistanceTo(dimExt[0]);
                                if (dimLen > maxLen)
                                {
                                    maxLen = dimLen;
                                }
                            }
                        }
                    }
                    if (maxLen < mDimDiag_LongLen_MinLenLim_NotTangent)
                    {
                        return false;
                    }
                    else
                    {
                        return true;
                    }
                }
            }
        }

        /// <summary>
        /// Works in two passes. The first keeps only segments shorter than the short-length cap and
        /// gathers labels from circles, texts and nested label blocks. If enough labels relate,
        /// that map is returned. Otherwise the segments are gathered again with no length cap while
        /// the same labels are kept, and that second map is returned whatever its size.
        /// </summary>
        private Dictionary<AxisLabel, LineSegment3d> GetAxLabel2AxLineSeg_Map_FromBr_NotTangent(BlockReference br, Matrix3d mat)
        {
            DBObjectCollection dBObjectCollection = new DBObjectCollection();
            try
            {
                // An Explode failure leaves the collection empty, which yields an empty map.
                br.Explode(dBObjectCollection);
            }
            catch (System.Exception)
            {

            }

            List<Circle> axLabelCircles = new List<Circle>();
            List<SimpleText> axLabelTexts = new List<SimpleText>();
            List<AxisLabel> axLabels = new List<AxisLabel>();
            List<LineSegment3d> axLineSegs = new List<LineSegment3d>();
            List<LineSegment3d> axLineSegs_Par2X = new List<LineSegment3d>();
            List<LineSegment3d> axLineSegs_Par2Y = new List<LineSegment3d>();
            List<LineSegment3d> axLineSegs_NotPar = new List<LineSegment3d>();
            for (int iLoop = 0; iLoop < dBObjectCollection.Count; iLoop++)
            {
                Entity entity_Cur = dBObjectCollection[iLoop] as Entity;

                // The circle/text test and the block/line/polyline test are two separate chains.
                // Every child goes through both, and a Circle or DBText simply fails every cast in
                // the second chain.
                Circle circle = entity_Cur as Circle;
                if (circle != null)
                {
                    Add_AxLabelCircle_NotTangent(circle, mat, ref axLabelCircles);
                }
                else
                {
                    DBText dBText = entity_Cur as DBText;
                    if (dBText != null)
                    {
                        Add_AxLabelText_NotTangent(dBText, mat, ref axLabelTexts);
                    }
                }

                BlockReference blockReference = entity_Cur as BlockReference;
                if (blockReference != null)
                {
                    Add_AxLabel_FromBr_NotTangent(blockReference, mat, ref axLabels);
                }
                else
                {
                    Line axLine = entity_Cur as Line;
                    if (axLine != null)
                    {
                        Add_AxLineSeg_FromLine(axLine, mat, mAxLineSeg_ShortLen_MaxLenLim_Ax, ref axLineSegs_Par2X, ref axLineSegs_Par2Y, ref axLineSegs_NotPar);
                    }
                    else
                    {
                        Polyline axPoly = entity_Cur as Polyline;
                        if (axPoly != null)
                        {
                            Add_AxLineSeg_FromPoly_NotTangent(axPoly, mat, mAxLineSeg_ShortLen_MaxLenLim_Ax, ref axLineSegs_Par2X, ref axLineSegs_Par2Y, ref axLineSegs_NotPar);
                        }
                    }
                }
            }

            axLineSegs.AddRange(axLineSegs_Par2X);
            axLineSegs.AddRange(axLineSegs_Par2Y);

            // Pairs each circle with a text lying on or near it within the point-on-circle
            // tolerance. The pairs are appended to the labels taken from nested blocks.
            List<AxisLabel> axLabelsMerged = ResolverAxisSetPar.GetAxLabelsMerged_FromSingleCircleText(axLabelCircles, axLabelTexts, mPointOnCircle_NearDis_MaxDisLim_Ax);
            axLabels.AddRange(axLabelsMerged);

            Dictionary<AxisLabel, LineSegment3d> axLabel2AxLineSeg_Map = ResolverAxisSetPar.RelateAxLabel2AxLineSeg(axLabels, axLineSegs, axLineSegs_NotPar, mSamePoint_NearDis_MaxDisLim_Ax, mPointOnCircle_NearDis_MaxDisLim_Ax, "par2XY");
            // Strict comparison. Example: with 10 labels and a ratio of 0.6, 7 related labels are
            // accepted, while 6 move on to the uncapped second pass.
            if (axLabel2AxLineSeg_Map.Count > axLabels.Count * mAxLabelRelated2LineSeg_ManyRatioRelated_MinRatioRelatedLim_NotTangent)
            {
                return axLabel2AxLineSeg_Map;
            }

            // Only the segment lists are reset. axLabels is kept so the second pass relates the
            // same labels to the longer segments.
            axLineSegs.Clear();
            axLineSegs_Par2X.Clear();
            axLineSegs_Par2Y.Clear();
            axLineSegs_NotPar.Clear();
            for (int iLoop = 0; iLoop < dBObjectCollection.Count; iLoop++)
            {
                Entity entity_Cur = dBObjectCollection[iLoop] as Entity;

                Line axLine = entity_Cur as Line;
                if (axLine != null)
                {
                    // PositiveInfinity turns off the length cap in Add_AxLineSeg_FromLine.
                    Add_AxLineSeg_FromLine(axLine, mat, double.PositiveInfinity, ref axLineSegs_Par2X, ref axLineSegs_Par2Y, ref axLineSegs_NotPar);
                }
                else
                {
                    Polyline axPoly = entity_Cur as Polyline;
                    if (axPoly != null)
                    {
                        Add_AxLineSeg_FromPoly_NotTangent(axPoly, mat, double.PositiveInfinity, ref axLineSegs_Par2X, ref axLineSegs_Par2Y, ref axLineSegs_NotPar);
                    }
                }
            }

            axLineSegs.AddRange(axLineSegs_Par2X);
            axLineSegs.AddRange(axLineSegs_Par2Y);

            axLabel2AxLineSeg_Map = ResolverAxisSetPar.RelateAxLabel2AxLineSeg(axLabels, axLineSegs, axLineSegs_NotPar, mSamePoint_NearDis_MaxDisLim_Ax, mPointOnCircle_NearDis_MaxDisLim_Ax, "par2XY");
            return axLabel2AxLineSeg_Map;
        }

        /// <summary>
        /// Copies the circle into the transformed space with a scaled radius. The normal is taken
        /// over without transformation.
        /// </summary>
        private void Add_AxLabelCircle_NotTangent(Circle circle, Matrix3d mat, ref List<Circle> axLabelCircles)
        {
            Circle circle_New = new Circle(mat * circle.Center, circle.Normal, mat.GetScale() * circle.Radius);

            axLabelCircles.Add(circle_New);
        }

        /// <summary>
        /// Location defaults to the transformed insertion point. When the text's extents can be
        /// read, the center of the extents is used instead, with z forced to 0 before the
        /// transform. Any exception keeps the insertion point.
        /// </summary>
        private void Add_AxLabelText_NotTangent(DBText text, Matrix3d mat, ref List<SimpleText> axLabelTexts)
        {
            Point3d loc = mat * text.Position;
            try
            {
                Point3d locLd = text.GeometricExtents.MinPoint;
                Point3d locRu = text.GeometricExtents.MaxPoint;
                Point3d loc_New = new Point3d((locLd.X + locRu.X) / 2, (locLd.Y + locRu.Y) / 2, 0);
                loc = mat * loc_New;
            }
            catch { }

            SimpleText axLabelText = new SimpleText(text.TextString, loc);
            axLabelTexts.Add(axLabelText);
        }

        /// <summary>
        /// Reads a nested block as one label when it explodes into exactly two parts: a circle plus
        /// either a DBText or an AttributeDefinition. Either order works. In the attribute case the
        /// value is read from the block's AttributeReference rather than the definition.
        /// </summary>
        private void Add_AxLabel_FromBr_NotTangent(BlockReference br, Matrix3d mat, ref List<AxisLabel> axLabels)
        {
            if (br != null)
            {
                DBObjectCollection attrElems = new DBObjectCollection();
                try
                {
                    br.Explode(attrElems);
                }
                catch (System.Exception)
                {

                }

                // An Explode failure leaves the count at 0, so the block is skipped.
                if (attrElems.Count == 2)
                {
                    Circle attrCircle0 = attrElems[0] as Circle;
                    DBText attrText1 = attrElems[1] as DBText;
                    AttributeDefinition attrDef1 = attrElems[1] as AttributeDefinition;

                    Circle attrCircle1 = attrElems[1] as Circle;
                    DBText attrText0 = attrElems[0] as DBText;
                    AttributeDefinition attrDef0 = attrElems[0] as AttributeDefinition;

                    Point3d attrText_Loc = new Point3d(double.NaN, double.NaN, double.NaN);
                    double attrText_Hei = 0;
                    string attrText_Content = null;
                    if (attrCircle0 != null)
                    {
                        attrText_Loc = mat * attrCircle0.Center;
                        attrText_Hei = mat.GetScale() * attrCircle0.Radius;
                        if (attrText1 != null)
                        {
                            attrText_Content = attrText1.TextString;
                        }
                        else if (attrDef1 != null)
                        {
                            attrText_Content = GetAttrRefTextStr_FromBr_NotTangent(br);
                        }
                    }
                    else if (attrCircle1 != null)
                    {
                        attrText_Loc = mat * attrCircle1.Center;
                        attrText_Hei = mat.GetScale() * attrCircle1.Radius;
                        if (attrText0 != null)
                        {
                            attrText_Content = attrText0.TextString;
                        }
                        else if (attrDef0 != null)
                        {
                            attrText_Content = GetAttrRefTextStr_FromBr_NotTangent(br);
                        }
                    }

                    if (SupportUniversal.IsPointValid(attrText_Loc) && attrText_Hei != 0 && attrText_Content != null)
                    {
                        axLabels.Add(new AxisLabel(attrText_Content, attrText_Loc, attrText_Hei));
                    }
                }
            }
        }

        /// <summary>
        /// Adds the block reference to a new in-memory database's model space inside a transaction
        /// so its attribute can be opened by ObjectId. It returns text only when there is exactly
        /// one attribute with a non-null id, and the abort discards the temporary append.
        /// </summary>
        private string GetAttrRefTextStr_FromBr_NotTangent(BlockReference br)
        {
            String str = null;
            if (br != null)
            {
                //why need this complex operation for getting right AttributeReference:
                //AttributeCollection.Count==1, but get the AttributeReference object of this AttributeCollection.ElementAt(0) is null
                Database tempDB = new Database(true, true);
                using (Transaction trans = tempDB.TransactionManager.StartTransaction())
                {
                    BlockTable bt = trans.GetObject(tempDB.BlockTableId, OpenMode.ForRead) as BlockTable;
                    BlockTableRecord btr =
                        trans.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;
                    // The reference must be database-resident before AddNewlyCreatedDBObject and
                    // before attribute ids can be opened through this transaction.
                    btr.AppendEntity(br);
                    trans.AddNewlyCreatedDBObject(br, true);

                    AttributeCollection attributeCollection = br.AttributeCollection;
                    if (attributeCollection != null && attributeCollection.Count == 1 && attributeCollection[0] != ObjectId.Null)
                    {
                        AttributeReference attributeReference = trans.GetObject(attributeCollection[0], OpenMode.ForRead) as AttributeReference;
                        str = attributeReference.TextString;
                    }

                    //without commiting any modifications to the database that occurred within the transaction.
                    trans.Abort();
                }
            }
            return str;
        }

        /// <summary>
        /// Transforms both endpoints and keeps the segment only when it is strictly shorter than
        /// the limit, or when the limit is positive infinity. Example with a limit of 500: a length
        /// of 499.9 is kept and 500 is dropped. X-parallel is tested before Y-parallel, within
        /// SupportGeoSpace's tolerance, and everything else counts as not parallel.
        /// </summary>
        private void Add_AxLineSeg_FromLine(Line line, Matrix3d mat, double axLineSeg_ShortLen_MaxLenLim,
                                            ref List<LineSegment3d> axLineSegs_Par2X, ref List<LineSegment3d> axLineSegs_Par2Y, ref List<LineSegment3d> axLineSegs_NotPar)
        {
            Point3d axLine_Start = mat * line.StartPoint;
            Point3d axLine_End = mat * line.EndPoint;

            LineSegment3d axLineSeg = new LineSegment3d(axLine_Start, axLine_End);

            if (double.IsPositiveInfinity(axLineSeg_ShortLen_MaxLenLim) || axLineSeg.Length < axLineSeg_ShortLen_MaxLenLim)
            {
                if (axLineSeg.IsParallelTo(SupportGeoSpace.mXAxis, SupportGeoSpace.mLineSegPar_MostTolPar_MaxTolParLim))
                {
                    axLineSegs_Par2X.Add(axLineSeg);
                }
                else if (axLineSeg.IsParallelTo(SupportGeoSpace.mYAxis, SupportGeoSpace.mLineSegPar_MostTolPar_MaxTolParLim))
                {
                    axLineSegs_Par2Y.Add(axLineSeg);
                }
                else
                {
                    axLineSegs_NotPar.Add(axLineSeg);
                }
            }


        }

        /// <summary>
        /// Builds a segment from each pair of consecutive vertices, so n vertices give n−1
        /// segments. Bulged segments are taken as straight chords between their vertices. Each
        /// segment is then capped and classified the same way as in Add_AxLineSeg_FromLine.
        /// </summary>
        private void Add_AxLineSeg_FromPoly_NotTangent(Polyline poly, Matrix3d mat, double axLineSeg_ShortLen_MaxLenLim,
                                                        ref List<LineSegment3d> axLineSegs_Par2X, ref List<LineSegment3d> axLineSegs_Par2Y, ref List<LineSegment3d> axLineSegs_NotPar)
        {
            for (int iLoop = 0; iLoop < poly.NumberOfVertices - 1; iLoop++)
            {
                Point3d axLine_Start = mat * poly.GetPoint3dAt(iLoop);
                Point3d axLine_End = mat * poly.GetPoint3dAt(iLoop + 1);

                LineSegment3d axLineSeg = new LineSegment3d(axLine_Start, axLine_End);

                if (double.IsPositiveInfinity(axLineSeg_ShortLen_MaxLenLim) || axLineSeg.Length < axLineSeg_ShortLen_MaxLenLim)
                {
                    if (axLineSeg.IsParallelTo(SupportGeoSpace.mXAxis, SupportGeoSpace.mLineSegPar_MostTolPar_MaxTolParLim))
                    {
                        axLineSegs_Par2X.Add(axLineSeg);
                    }
                    else if (axLineSeg.IsParallelTo(SupportGeoSpace.mYAxis, SupportGeoSpace.mLineSegPar_MostTolPar_MaxTolParLim))
                    {
                        axLineSegs_Par2Y.Add(axLineSeg);
                    }
                    else
                    {
                        axLineSegs_NotPar.Add(axLineSeg);
                    }
                }
            }
        }

        /// <summary>
        /// Copies entries one by one. A null on either side is skipped silently, and a key that
        /// already exists throws ArgumentException from Dictionary.Add.
        /// </summary>
        private static void DicAddRange(ref Dictionary<AxisLabel, LineSegment3d> dic_Dest, Dictionary<AxisLabel, LineSegment3d> dic_Ori)
        {
            if (dic_Dest != null && dic_Ori != null)
            {
                foreach (KeyValuePair<AxisLabel, LineSegment3d> entry in dic_Ori)
                {
                    dic_Dest.Add(entry.Key, entry.Value);
                }
            }
        }



        /// <summary>
        /// Rebuilds the whole grid from the loose model-space items. It runs only inside the ROI
        /// and when all four loose lists are non-empty.
        /// </summary>
        private void ResolveAllAxes4UgmWhole_FromModelSpace_Scatter(bool isROI)
        {
            bool isResolveSucces = false;
            if (isROI
                && mAxLabelCircles_Scatter.Count != 0
                && mAxLabelTexts_Scatter.Count != 0
                && mAxLineSegs_Par_Scatter.Count != 0
                && mAxLineSegs_NotPar_Scatter.Count != 0)
            {
                UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<String>()
                                        {
                                            string.Format("ThreadId: {0}",Thread.CurrentThread.ManagedThreadId),
                                            string.Format("Current mAxSetsPar_Resolved4Ugm.Count={0}",mAxSetsPar_Resolved4Ugm.Count),
                                            string.Format("Current mAxSetsPar_Resolved4Ugm_Dupli.Count={0}",mAxSetsPar_Resolved4Ugm_Dupli.Count),
                                            string.Format("Clear current mAxSetsPar_Resolved and mAxSetsPar_Resolved_Dupli......"),
                                            string.Format("ResolveAllAxes4UgmWhole_FromModelSpace_Scatter: Start"),
                                        });

                // Earlier per-entity results are discarded before the rebuild is attempted. If the
                // rebuild fails, the map and set lists are therefore left empty, not restored.
                mAxLabel2AxLineSeg_Map_Scatter4Ugm = new Dictionary<AxisLabel, LineSegment3d>();
                mAxSetsPar_Resolved4Ugm = new List<ResolverAxisSetPar>();
                mAxSetsPar_Resolved4Ugm_Dupli = new List<ResolverAxisSetPar>();
                mIsDupliValid = false;

                Dictionary<AxisLabel, LineSegment3d> axLabel2AxLineSeg_Map = GetAxLabel2AxLineSeg_Map_FromModelSpace_Scatter(mAxLabelCircles_Scatter, mAxLabelTexts_Scatter, mAxLineSegs_Par_Scatter, mAxLineSegs_NotPar_Scatter, "par2XY");
                if (axLabel2AxLineSeg_Map != null && axLabel2AxLineSeg_Map.Count != 0)
                {
                    // Both directions come from one merged map. Results are kept only when both
                    // succeed.
                    ResolverAxisSetPar axSetPar_Cur_2X = new ResolverAxisSetPar(AxisDir.Par2X, axLabel2AxLineSeg_Map);
                    ResolverAxisSetPar axSetPar_Cur_2Y = new ResolverAxisSetPar(AxisDir.Par2Y, axLabel2AxLineSeg_Map);
                    if (axSetPar_Cur_2X.mResolveSuccess && axSetPar_Cur_2Y.mResolveSuccess)
                    {
                        mAxLabel2AxLineSeg_Map_Scatter4Ugm = axLabel2AxLineSeg_Map;
                        mAxSetsPar_Resolved4Ugm = new List<ResolverAxisSetPar>() { axSetPar_Cur_2X, axSetPar_Cur_2Y };
                        isResolveSucces = true;
                    }
                }

                UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<String>()
                                        {
                                            string.Format("ThreadId: {0}",Thread.CurrentThread.ManagedThreadId),
                                            string.Format("ResolveAllAxes4UgmWhole_FromModelSpace_Scatter: {0}",isResolveSucces ? "Success" : "Fail"),
                                        });
            }
            else
            {
                UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<String>()
                                        {
                                            string.Format("ThreadId: {0}",Thread.CurrentThread.ManagedThreadId),
                                            string.Format("mAxLabelCircles_Scatter count: {0}",mAxLabelCircles_Scatter.Count),
                                            string.Format("mAxLabelTexts_Scatter count: {0}",mAxLabelTexts_Scatter.Count),
                                            string.Format("mAxLineSegs_Par_Scatter count: {0}",mAxLineSegs_Par_Scatter.Count),
                                            string.Format("mAxLineSegs_NotPar_Scatter count: {0}",mAxLineSegs_NotPar_Scatter.Count),
                                            string.Format("ResolveAllAxes4UgmWhole_FromModelSpace_Scatter: Fail"),
                                        });
            }
        }

        /// <summary>
        /// Removes near-duplicate circles (by center and radius), texts and segments within the
        /// configured tolerances, then merges circles and texts into labels. It then relates those
        /// labels to the deduplicated segments in the mode given by axGridType. Unlike the
        /// per-entity routes, the parallel list is not split into X and Y here.
        /// </summary>
        private Dictionary<AxisLabel, LineSegment3d> GetAxLabel2AxLineSeg_Map_FromModelSpace_Scatter(List<Circle> axLabelCircles_Cur, List<SimpleText> axLabelTexts_Cur,
                                                                                                        List<LineSegment3d> axLineSegs_Par_Cur, List<LineSegment3d> axLineSegs_NotPar_Cur, string axGridType)
        {
            List<Circle> axLabelCircles_Cur_New = SupportGeoSpace.Flt_Circles(axLabelCircles_Cur, mSamePoint_NearDis_MaxDisLim_Ax, mSameCircle_SmallRadDiff_MaxRadDiffLim_Ax);
            List<SimpleText> axLabelTexts_Cur_New = SupportGeoSpace.Flt_SimpleTexts(axLabelTexts_Cur, mSamePoint_NearDis_MaxDisLim_Ax);

            List<AxisLabel> axLabels_Cur = ResolverAxisSetPar.GetAxLabelsMerged_FromSingleCircleText(axLabelCircles_Cur_New, axLabelTexts_Cur_New, mPointOnCircle_NearDis_MaxDisLim_Ax);
            List<LineSegment3d> axLineSegs_Par_Cur_New = SupportGeoSpace.Flt_LineSegs(axLineSegs_Par_Cur, mSamePoint_NearDis_MaxDisLim_Ax);
            List<LineSegment3d> axLineSegs_NotPar_Cur_New = SupportGeoSpace.Flt_LineSegs(axLineSegs_NotPar_Cur, mSamePoint_NearDis_MaxDisLim_Ax);


            Dictionary<AxisLabel, LineSegment3d> axLabel2AxLineSeg_Map = ResolverAxisSetPar.RelateAxLabel2AxLineSeg(axLabels_Cur, axLineSegs_Par_Cur_New, axLineSegs_NotPar_Cur_New, mSamePoint_NearDis_MaxDisLim_Ax, mPointOnCircle_NearDis_MaxDisLim_Ax, axGridType);

            return axLabel2AxLineSeg_Map;
        }

        /// <summary>
        /// Inclusive radius range. Example with a range of 300 to 800: 250 is rejected, and both
        /// 300 and 800 are accepted. The normal is fixed to Z.
        /// </summary>
        public void AddValid_AxLabelCircle_Scatter(Point3d center, double radius)
        {
            if (radius >= mAxLabelCircle_MidRad_MinRadLim_Scatter && radius <= mAxLabelCircle_MidRad_MaxRadLim_Scatter)
            {
                mAxLabelCircles_Scatter.Add(new Circle(center, Vector3d.ZAxis, radius));
            }
        }

        /// <summary>
        /// The text must be no longer than the character limit and have a height inside the
        /// inclusive range. The center of its bounding box, with z set to 0, is stored as its
        /// location. Example with a limit of 4: "A12" (3 characters) is accepted.
        /// </summary>
        public void AddValid_AxLabelText_Scatter(Point3d locLd, Point3d locRu, String content, double height)
        {
            if (content.Length <= mAxLabelText_LilChar_MaxCharLim_Scatter
                && height >= mAxLabelText_MidHei_MinHeiLim_Scatter && height <= mAxLabelText_MidHei_MaxHeiLim_Scatter)
            {
                Point3d loc = new Point3d((locLd.X + locRu.X) / 2, (locLd.Y + locRu.Y) / 2, 0);
                mAxLabelTexts_Scatter.Add(new SimpleText(content, loc));
            }
        }

        /// <summary>
        /// No length filter applies here. A segment parallel to either axis goes to the parallel
        /// list, and any other goes to the non-parallel list.
        /// </summary>
        public void AddValid_AxLineSeg_Scatter(Point3d start, Point3d end)
        {
            LineSegment3d axLineSeg = new LineSegment3d(start, end);
            if (axLineSeg.IsParallelTo(SupportGeoSpace.mXAxis, SupportGeoSpace.mLineSegPar_MostTolPar_MaxTolParLim)
                || axLineSeg.IsParallelTo(SupportGeoSpace.mYAxis, SupportGeoSpace.mLineSegPar_MostTolPar_MaxTolParLim))
            {
                mAxLineSegs_Par_Scatter.Add(axLineSeg);
            }
            else
            {
                mAxLineSegs_NotPar_Scatter.Add(axLineSeg);
            }
        }

        /// <summary>
        /// Call after every per-entity and loose add. It tries the per-entity sets first. Only if
        /// de-duplication does not give exactly two sets does it rebuild from the loose items and
        /// de-duplicate again. Outside the ROI both steps leave the duplicate list empty and
        /// invalid.
        /// </summary>
        public void ResolveAllAxes4UgmEncap(bool isROI)
        {
            Duplicate_AxSetsPar(isROI);

            if (mIsDupliValid == false)
            {
                ResolveAllAxes4UgmWhole_FromModelSpace_Scatter(isROI);
                Duplicate_AxSetsPar(isROI);
            }
        }

        private void Duplicate_AxSetsPar(bool isROI)
        {
            if (isROI)
            {
                // Merges sets whose lines lie within the point and parallel-line tolerances.
                // Exactly two results, presumably one per direction, mark the outcome as valid.
                mAxSetsPar_Resolved4Ugm_Dupli = ResolverAxisSetPar.Duplicate_AxSetsPar(mAxSetsPar_Resolved4Ugm, mSamePoint_NearDis_MaxDisLim_Ax, mSameAxParLine_SmallDiff_MaxDiffLim);
                if (mAxSetsPar_Resolved4Ugm_Dupli != null && mAxSetsPar_Resolved4Ugm_Dupli.Count == 2)
                {
                    mIsDupliValid = true;
                }
            }
            else
            {
                // Outside the ROI the result is reset so stale sets from an earlier call are not
                // reused.
                mAxSetsPar_Resolved4Ugm_Dupli = new List<ResolverAxisSetPar>();
                mIsDupliValid = false;
            }
        }

        /// <summary>
        /// Reads only the de-duplicated list, so it is meant to follow ResolveAllAxes4UgmEncap.
        /// What it returns when that list is not valid is decided by ResolverAxisSetPar.CalcVec.
        /// </summary>
        public Vector3d CalcVec()
        {
            Vector3d vector = ResolverAxisSetPar.CalcVec(mAxSetsPar_Resolved4Ugm_Dupli);
            return vector;
        }

        /// <summary>
        /// Needs the ROI flag, the deepen-design flag, and at least one loose circle and one loose
        /// text; segments may be empty here. The "notPar2XY" mode lets lines that are not
        /// axis-aligned relate to labels. The file is written only when the raw map is non-empty;
        /// otherwise any existing file is left as it is.
        /// </summary>
        public void ResolveIntersections4Json_FromModelSpace_Scatter(bool isROI, string axisGridJson_FilePath)
        {
            if (isROI && mIsDeepenDesign && mAxLabelCircles_Scatter.Count != 0 && mAxLabelTexts_Scatter.Count != 0)
            {
                UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<String>()
                                        {
                                            string.Format("ThreadId: {0}",Thread.CurrentThread.ManagedThreadId),
                                            string.Format("Current this.mAxLabel2AxLineSeg_Map_Scatter.Count={0}",mAxLabel2AxLineSeg_Map_Scatter4Ugm.Count),
                                            string.Format("Current this.mAxLabel2AxLineSeg_Map_Flt4Json.Count={0}",mAxLabel2AxLineSeg_Map_Flt4Json.Count),
                                            string.Format("ResolveIntersections4Json_FromModelSpace_Scatter: Start"),
                                        });

                Dictionary<AxisLabel, LineSegment3d> axLabel2AxLineSeg_Map = GetAxLabel2AxLineSeg_Map_FromModelSpace_Scatter(mAxLabelCircles_Scatter, mAxLabelTexts_Scatter, mAxLineSegs_Par_Scatter, mAxLineSegs_NotPar_Scatter, "notPar2XY");
                if (axLabel2AxLineSeg_Map != null && axLabel2AxLineSeg_Map.Count != 0)
                {
                    mAxLabel2AxLineSeg_Map_Scatter4Json = axLabel2AxLineSeg_Map;
                    // The loose filter decides which label-line pairs reach the JSON. The crossing
                    // box below still spans all unfiltered pairs.
                    mAxLabel2AxLineSeg_Map_Flt4Json = ResolverAxisSetPar.Flt_AxLabel2AxLineSeg_Map_Loose(axLabel2AxLineSeg_Map);

                    // The extents are built from the unfiltered map, including label positions.
                    // Crossings are therefore clipped to the area spanned by every candidate line
                    // and label, not only by the filtered ones. The box starts at the first label.
                    Point3d axExtStart = axLabel2AxLineSeg_Map.Keys.First().mLoc;
                    // First on Keys is safe because the map was checked to be non-empty. The box
                    // starts as that single point and grows from there.
                    Extents3d axExt = new Extents3d(axExtStart, axExtStart);
                    foreach (KeyValuePair<AxisLabel, LineSegment3d> entry in axLabel2AxLineSeg_Map)
                    {
                        axExt.AddPoint(entry.Key.mLoc);
                        axExt.AddPoint(entry.Value.StartPoint);
                        axExt.AddPoint(entry.Value.EndPoint);
                    }

                    // Both the lines and their crossings come from the filtered map and are
                    // written in one file.
                    Write2Json(mAxLabel2AxLineSeg_Map_Flt4Json, axExt, axisGridJson_FilePath);
                }

                UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<String>()
                                        {
                                            string.Format("ThreadId: {0}",Thread.CurrentThread.ManagedThreadId),
                                            string.Format("Current this.mAxLabel2AxLineSeg_Map_Scatter.Count={0}",mAxLabel2AxLineSeg_Map_Scatter4Json.Count),
                                            string.Format("Current this.mAxLabel2AxLineSeg_Map_Flt4Json.Count={0}",mAxLabel2AxLineSeg_Map_Flt4Json.Count),
                                            string.Format("ResolveIntersections4Json_FromModelSpace_Scatter: {0}",mAxLabel2AxLineSeg_Map_Flt4Json.Count ==0? "Fail" : "Success"),
                                        });
            }
            else
            {
                UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<String>()
                                        {
                                            string.Format("ThreadId: {0}",Thread.CurrentThread.ManagedThreadId),
                                            string.Format("this.mAxLabelCircles_Scatter count: {0}",mAxLabelCircles_Scatter.Count),
                                            string.Format("this.mAxLabelTexts_Scatter count: {0}",mAxLabelTexts_Scatter.Count),
                                            string.Format("this.mAxLineSegs_Par_Scatter count: {0}",mAxLineSegs_Par_Scatter.Count),
                                            string.Format("this.mAxLineSegs_NotPar_Scatter count: {0}",mAxLineSegs_NotPar_Scatter.Count),
                                            string.Format("ResolveIntersections4Json_FromModelSpace_Scatter: Fail"),
                                        });
            }
        }

        /// <summary>
        /// Writes
        /// {"AxisGrid":[{Name,Start:[x,y,z],End:[x,y,z]}],"Intersection":[{Name1,Name2,Point:[x,y,z]}]}.
        /// Name is the label's mIndex, and File.WriteAllText replaces any existing file.
        /// </summary>
        private void Write2Json(Dictionary<AxisLabel, LineSegment3d> axLabel2AxLineSeg_Map_Flt4Json, Extents3d axExt, string axisGridJson_FilePath)
        {
            JArray axArray = new JArray();
            foreach (var entry in axLabel2AxLineSeg_Map_Flt4Json)
            {
                JArray startArray = new JArray();
                startArray.Add(entry.Value.StartPoint.X);
                startArray.Add(entry.Value.StartPoint.Y);
                startArray.Add(entry.Value.StartPoint.Z);

                JArray endArray = new JArray();
                endArray.Add(entry.Value.EndPoint.X);
                endArray.Add(entry.Value.EndPoint.Y);
                endArray.Add(entry.Value.EndPoint.Z);

                JObject axJObj = new JObject();
                axJObj["Name"] = entry.Key.mIndex;
                axJObj["Start"] = startArray;
                axJObj["End"] = endArray;
                axArray.Add(axJObj);
            }

            // Crossings are worked out from the same filtered map whose lines were just
            // serialised, in the same dictionary enumeration order.
            List<(string, string, Point3d)> intersections = CalcIntersections(axLabel2AxLineSeg_Map_Flt4Json, axExt);
            JArray intersArray = new JArray();
            for (int iLoop = 0; iLoop < intersections.Count; iLoop++)
            {
                JArray pointArray = new JArray();
                pointArray.Add(intersections[iLoop].Item3.X);
                pointArray.Add(intersections[iLoop].Item3.Y);
                pointArray.Add(intersections[iLoop].Item3.Z);

                JObject intersJObj = new JObject();
                intersJObj["Name1"] = intersections[iLoop].Item1;
                intersJObj["Name2"] = intersections[iLoop].Item2;
                intersJObj["Point"] = pointArray;
                intersArray.Add(intersJObj);
            }

            JObject JObj_Cur = new JObject();
            JObj_Cur["AxisGrid"] = axArray;
            JObj_Cur["Intersection"] = intersArray;
            string jsonContent = JObj_Cur.ToString();
            File.WriteAllText(axisGridJson_FilePath, jsonContent);
        }

        /// <summary>
        /// Tests each unordered pair of entries once, since j starts after i, so n entries give
        /// n(n−1)/2 tests. Pairs whose labels share an mIndex are skipped. The test uses the
        /// infinite lines through the segments, so a crossing may lie beyond either segment's ends;
        /// it is kept only if it falls inside axExt.
        /// </summary>
        private List<(string, string, Point3d)> CalcIntersections(Dictionary<AxisLabel, LineSegment3d> axLabel2AxLineSeg_Map_Flt4Json, Extents3d axExt)
        {
            List<(AxisLabel, LineSegment3d)> axLabel_AxLine_Pairs = new List<(AxisLabel, LineSegment3d)>();
            foreach (var entry in axLabel2AxLineSeg_Map_Flt4Json)
            {
                axLabel_AxLine_Pairs.Add((entry.Key, entry.Value));
            }

            List<(string, string, Point3d)> intersections = new List<(string, string, Point3d)>();

            for (int i = 0; i < axLabel_AxLine_Pairs.Count; i++)
            {
                for (int j = i + 1; j < axLabel_AxLine_Pairs.Count; j++)
                {
                    if (axLabel_AxLine_Pairs[i].Item1.mIndex != axLabel_AxLine_Pairs[j].Item1.mIndex)
                    {
                        Line3d line3d1 = new Line3d(axLabel_AxLine_Pairs[i].Item2.StartPoint, axLabel_AxLine_Pairs[i].Item2.EndPoint);
                        Line3d line3d2 = new Line3d(axLabel_AxLine_Pairs[j].Item2.StartPoint, axLabel_AxLine_Pairs[j].Item2.EndPoint);
                        // Parallel or coincident lines do not give exactly one point and are
                        // skipped. Example: a line through (0,0) and (0,10) and one through (−5,5)
                        // and (5,5) meet at (0,5,0), which is kept if it lies inside axExt.
                        Point3d[] point3ds = line3d1.IntersectWith(line3d2, Tolerance.Global);
                        if (point3ds != null && point3ds.Length == 1 && SupportGeoSpace.IsPointInsideExt(point3ds[0], axExt))
                        {
                            intersections.Add((axLabel_AxLine_Pairs[i].Item1.mIndex, axLabel_AxLine_Pairs[j].Item1.mIndex, point3ds[0]));
                        }
                    }
                }
            }

            return intersections;
        }
    }
}
