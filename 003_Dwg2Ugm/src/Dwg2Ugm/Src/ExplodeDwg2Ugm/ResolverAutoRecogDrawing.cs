/*
 * Collects candidate wall geometry while a drawing is walked, then decides which layers to tag as
 * main walls. For a structure drawing, each drawable passed to AutoRecog4Add lands in one of three
 * layer-keyed maps: pieces exploded from tangent candidates, whole block-table-record batches, or
 * single items matched by layer wildcards. The architecture path collects nothing at this stage.
 * AutoRecog4Encap then picks one of those maps and splits its layers by geometry kind. It accepts
 * line/polyline layers by closed-loop share or by overlap with hatch and solid outlines, chosen by
 * total hatch area, and tags accepted layers whose solid share in the serializer graph is low
 * enough as MainWall. Wildcard lists and thresholds are static and loaded once from a JSON file.
 */
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Geometry;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Threading;
using Dwg2Ugm.Src.Comm;
using Dwg2Ugm.Src.Log;
using Dwg2Ugm.Src.Support;
using Drawable = Gssoft.Gscad.GraphicsInterface.Drawable;

namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// The instance state is the three maps filled by AutoRecog4Add, and AutoRecog4Encap reads
    /// them, so all adding for a drawing must finish before encapsulation is called.
    /// </summary>
    public class ResolverAutoRecogDrawing
    { 
        /// <summary>
        /// Set once in the constructor; only Architecture and Structure lead to any work in the Add
        /// and Encap entry points, so any other value makes both of them no-ops.
        /// </summary>
        public DrawingType mDrawingType;

        /// <summary>
        /// Filled by AutoRecog4Add_Struc_Tangent with the exploded pieces of entities that
        /// ResolverImpx flags, each piece checked against the tangent main-wall wildcard list.
        /// </summary>
        public Dictionary<string, HashSet<Entity2Matrix>> mLayerNameNew2Entities_Map_Struc_Tangent; //闭合多段线，“整块包围”
        /// <summary>
        /// Receives whole per-block batches only, and only when a batch passes the count and ratio
        /// checks in AutoRecog4Add_Struc_NotTangentFromBtr; a failing block contributes nothing.
        /// </summary>
        public Dictionary<string, HashSet<Entity2Matrix>> mLayerNameNew2Entities_Map_Struc_NotTangentFromBtr; //散点，“插块中各种物体” 
        /// <summary>
        /// Filled directly in structure mode with each drawable whose layer matches the
        /// hatch-pattern or not-tangent main-wall wildcards; it is the last-resort source in
        /// AutoRecog4Encap_Struc.
        /// </summary>
        public Dictionary<string, HashSet<Entity2Matrix>> mLayerNameNew2Entities_Map_Struc_Scatter; //散点，“每个物体位置独立”

        /// <summary>
        /// Stays null when no configuration path is set, and in that case every static set and
        /// limit below keeps its default value (null or zero).
        /// </summary>
        public static JObject mAutoRecogConfig_JObj = null;
        /// <summary>
        /// Wildcard sets used by Add2Map_ByWc: the tangent list qualifies pieces only when
        /// useTangent is true, and the not-tangent list qualifies them only when it is false.
        /// </summary>
        public static HashSet<string> mWcMainWall_StrucTangent;
        public static HashSet<string> mWcMainWall_StrucNotTangent;
        /// <summary>
        /// Exclusion list; a layer matching it is rejected in Add2Map_ByWc even when the
        /// hatch-pattern or main-wall lists match.
        /// </summary>
        public static HashSet<string> mWcNotMainWall_StructNotTangent; 
        /// <summary>
        /// Total hatch/solid area below which line/polyline layers are judged by loop closure
        /// instead of by matching against hatch and solid outlines.
        /// </summary>
        public static double mMainWall_BigArea_MinAreaLim_Struc;
        /// <summary>
        /// A layer matching this list qualifies in Add2Map_ByWc whatever the tangent flag is,
        /// because it is tested before either main-wall list.
        /// </summary>
        public static HashSet<string> mWcHatchPattern; 
        /// <summary>
        /// Upper bound, compared with a strict less-than, on the share of solid elements in a
        /// layer's UGM elements for that layer to be tagged MainWall.
        /// </summary>
        public static double mSolidsInOneWallLayer_LilQtyRatio_MaxQtyRatioLim; 

        /// <summary>
        /// Architecture-side wildcard sets and limits, loaded from the same JSON object as the
        /// structure ones.
        /// </summary>
        public static HashSet<string> mWcMainWall_ArchiTangent;
        public static HashSet<string> mWcDryWall_ArchiTangent;
        public static HashSet<string> mWcDoor_ArchiTangent;
        public static HashSet<string> mWcWindow_ArchiTangent;
        public static double mTextsInOneWindowLayer_LilQtyRatio_MaxQtyRatioLim_Archi;

        public static HashSet<string> mWcStair_ArchiTangent;
        public static HashSet<string> mWcElevator_ArchiTangent;
        public static HashSet<string> mWcRoomShort_Archi;
        public static HashSet<string> mWcRoomMid_Archi;
        /// <summary>
        /// Integer limits parsed with int.Parse; a non-integer value in the JSON makes the static
        /// constructor throw.
        /// </summary>
        public static int mMidRoom_MidChar_MaxCharLim_Archi;
        public static int mTextsInOneRoomLayer_ManyQty_MinQtyLim_Archi;
        /// <summary>
        /// Runs once before the first use of the type. If the configuration path is null or empty,
        /// nothing is read and every static set stays null.
        /// </summary>
        static ResolverAutoRecogDrawing()
        {
            mAutoRecogConfig_JObj = null;
            if (GlobalFixedConfig.mAutoRecogConfigJson_FilePath != null && GlobalFixedConfig.mAutoRecogConfigJson_FilePath != "" && mAutoRecogConfig_JObj == null)
            {
                // A missing file or malformed JSON throws out of the static constructor, which
                // surfaces as a TypeInitializationException on every later use of the type.
                string jsonTxt = System.IO.File.ReadAllText(GlobalFixedConfig.mAutoRecogConfigJson_FilePath);
                mAutoRecogConfig_JObj = JObject.Parse(jsonTxt);
            }
            if (mAutoRecogConfig_JObj != null)
            {
                // The wildcard keys are read with "as JArray", so a missing key or a non-array
                // value hands null to InitConfig.
                mWcMainWall_StrucTangent = SupportUniversal.InitConfig(mAutoRecogConfig_JObj["WcMainWall_StrucTangent"] as JArray);
                mWcMainWall_StrucNotTangent = SupportUniversal.InitConfig(mAutoRecogConfig_JObj["WcMainWall_StrucNotTangent"] as JArray);
                mWcNotMainWall_StructNotTangent = SupportUniversal.InitConfig(mAutoRecogConfig_JObj["WcNotMainWall_StructNotTangent"] as JArray);
                // The JObject indexer returns null for a missing key, so each numeric key read by
                // Parse must exist in the JSON; otherwise ToString throws here.
                mMainWall_BigArea_MinAreaLim_Struc = double.Parse(mAutoRecogConfig_JObj["MainWall_BigArea_MinAreaLim_Struc"].ToString());
                mWcHatchPattern = SupportUniversal.InitConfig(mAutoRecogConfig_JObj["WcHatchPattern"] as JArray);
                mSolidsInOneWallLayer_LilQtyRatio_MaxQtyRatioLim = double.Parse(mAutoRecogConfig_JObj["SolidsInOneWallLayer_LilQtyRatio_MaxQtyRatioLim"].ToString());

                mWcMainWall_ArchiTangent = SupportUniversal.InitConfig(mAutoRecogConfig_JObj["WcMainWall_ArchiTangent"] as JArray);
                mWcDryWall_ArchiTangent = SupportUniversal.InitConfig(mAutoRecogConfig_JObj["WcDryWall_ArchiTangent"] as JArray);
                mWcDoor_ArchiTangent = SupportUniversal.InitConfig(mAutoRecogConfig_JObj["WcDoor_ArchiTangent"] as JArray);
                mWcWindow_ArchiTangent = SupportUniversal.InitConfig(mAutoRecogConfig_JObj["WcWindow_ArchiTangent"] as JArray);
                mTextsInOneWindowLayer_LilQtyRatio_MaxQtyRatioLim_Archi = double.Parse(mAutoRecogConfig_JObj["TextsInOneWindowLayer_LilQtyRatio_MaxQtyRatioLim_Archi"].ToString());

                mWcStair_ArchiTangent = SupportUniversal.InitConfig(mAutoRecogConfig_JObj["WcStair_ArchiTangent"] as JArray);
                mWcElevator_ArchiTangent = SupportUniversal.InitConfig(mAutoRecogConfig_JObj["WcElevator_ArchiTangent"] as JArray);
                mWcRoomShort_Archi = SupportUniversal.InitConfig(mAutoRecogConfig_JObj["WcRoomShort_Archi"] as JArray);
                mWcRoomMid_Archi = SupportUniversal.InitConfig(mAutoRecogConfig_JObj["WcRoomMid_Archi"] as JArray);
                mMidRoom_MidChar_MaxCharLim_Archi = int.Parse(mAutoRecogConfig_JObj["MidRoom_MidChar_MaxCharLim_Archi"].ToString());
                mTextsInOneRoomLayer_ManyQty_MinQtyLim_Archi = int.Parse(mAutoRecogConfig_JObj["TextsInOneRoomLayer_ManyQty_MinQtyLim_Archi"].ToString());
            }
        }

        /// <summary>
        /// All three maps start empty. An unrecognised type string becomes Unknown, which turns
        /// both AutoRecog4Add and AutoRecog4Encap into no-ops.
        /// </summary>
        public ResolverAutoRecogDrawing(string _drawingType)
        {
            mDrawingType = ConvertStr2Enum_DrawingType(_drawingType);

            mLayerNameNew2Entities_Map_Struc_Tangent = new Dictionary<string, HashSet<Entity2Matrix>>();
            mLayerNameNew2Entities_Map_Struc_NotTangentFromBtr = new Dictionary<string, HashSet<Entity2Matrix>>();
            mLayerNameNew2Entities_Map_Struc_Scatter = new Dictionary<string, HashSet<Entity2Matrix>>();
        }

        #region Main

        /// <summary>
        /// Matching is exact and case-sensitive: "structure" in lower case falls to the default
        /// branch and yields Unknown. Floor, Plan and Elevation are recognised, but no code here
        /// acts on them.
        /// </summary>
        private DrawingType ConvertStr2Enum_DrawingType(string drawingTypeStr)
        {
            DrawingType drawingType = DrawingType.Unknown;
            switch (drawingTypeStr)
            {
                case "Structure":
                    drawingType = DrawingType.Structure;
                    break;
                case "Architecture":
                    drawingType = DrawingType.Architecture;
                    break;
                case "Floor":
                    drawingType = DrawingType.Floor;
                    break;
                case "Plan":
                    drawingType = DrawingType.Plan;
                    break;
                case "Elevation":
                    drawingType = DrawingType.Elevation;
                    break;
                case "Unknown":
                    drawingType = DrawingType.Unknown;
                    break;
                default:
                    drawingType = DrawingType.Unknown;
                    break;
            }
            return drawingType;
        }

        /// <summary>
        /// Entry point called for each drawable during the walk. It needs a two-point ROI; the
        /// prefix comes from the top of the caller's stack. It then routes to the architecture or
        /// structure collectors, and in structure mode all applicable collectors run for the same
        /// value.
        /// </summary>
        public void AutoRecog4Add(Drawable value, Stack<string> layerNamePrefix_Stack,
         Matrix3d modelToWorldTransform, ClipBdInfo[] clipBdInfo_Arr, List<Point3d> rectROI,
         bool isTangent, ResolverPs ps)
        {
            #region Logic

            // A null ROI or one with any count other than two skips recognition for this drawable
            // entirely.
            if (rectROI != null && rectROI.Count == 2)
            {
                string curPrefix = null; 
                // Peek leaves the stack unchanged, so pushing and popping stays with the caller.
                // An empty stack gives a null prefix, which is passed on to the layer-name merge.
                if (layerNamePrefix_Stack.Count != 0)
                {
                    curPrefix = layerNamePrefix_Stack.Peek(); 
                }

                if (mDrawingType == DrawingType.Architecture)
                {
                    AutoRecog4Add_Archi(curPrefix, value, modelToWorldTransform, clipBdInfo_Arr, rectROI);
                }
                else if (mDrawingType == DrawingType.Structure)
                {
                    // Tangent explosion happens only when the caller says so. The block-record and
                    // scatter steps below run in both cases.
                    if (isTangent)
                    {
                        AutoRecog4Add_Struc_Tangent(curPrefix, value, modelToWorldTransform);
                    }

                    // Acts only when value is a BlockTableRecord and returns at once for any other
                    // drawable.
                    AutoRecog4Add_Struc_NotTangentFromBtr(curPrefix, value, modelToWorldTransform, clipBdInfo_Arr, rectROI, ps);

                    //白名单确认不需要分ROI，每个dwg中的图层白名单数量很少
                    Add2Map_ByWc(ref mLayerNameNew2Entities_Map_Struc_Scatter, curPrefix, value, modelToWorldTransform, false);
                }
            }

            #endregion
        }

        //基于 AddLayerName&Entity2Dic 拓展
        public void AutoRecog4Add_Archi(string curPrefix, Drawable value, Matrix3d modelToWorldTransform,
         ClipBdInfo[] clipBdInfo_Arr, List<Point3d> rectROI)
        { }
       
        /// <summary>
        /// Explodes entities that ResolverImpx flags as possible tangent main walls. Each resulting
        /// piece is wildcard-checked in tangent mode and stored with the source entity's transform.
        /// </summary>
        private void AutoRecog4Add_Struc_Tangent(string curPrefix, Drawable value, Matrix3d modelToWorldTransform)
        {
            Entity entity = value as Entity;
            if (entity != null && ResolverImpx.IfImpxMaybeTangentMainWall(entity))
            {
                DBObjectCollection spility = new DBObjectCollection();
                try
                {
                    // A failed explode is swallowed and leaves the collection empty, so the entity
                    // then adds nothing to the tangent map.
                    entity.Explode(spility);
                }
                catch (Exception)
                {
                    //NOTHING
                }

                for (int i = 0; i < spility.Count; i++)
                {
                    Add2Map_ByWc(ref mLayerNameNew2Entities_Map_Struc_Tangent, curPrefix, spility[i], modelToWorldTransform, true);
                }
            }
        }

        /// <summary>
        /// Scans a block table record and builds a local layer map from its qualifying entities. It
        /// sorts those entities into buckets and merges the local map into the instance map only
        /// when the bucket counts look like wall geometry.
        /// </summary>
        private void AutoRecog4Add_Struc_NotTangentFromBtr(string curPrefix, Drawable value,
         Matrix3d modelToWorldTransform, ClipBdInfo[] clipBdInfo_Arr, List<Point3d> rectROI, ResolverPs ps)
        {
            BlockTableRecord brTr = value as BlockTableRecord;
            if (brTr != null)
            {//本次handle中的 «尺寸标注» 和 «引线» 不在此处去除，而在后面 ResolverInUgm/02_SpecialHandleXXX中统一去除

                // Kept local so that a block failing the checks below can be dropped as a whole
                // without touching the instance map.
                Dictionary<string, HashSet<Entity2Matrix>> layerNameNew2Entities_Map_Struc_NotTangent = new Dictionary<string, HashSet<Entity2Matrix>>();

                List<Entity> entities = new List<Entity>();

                List<Entity> solidEnts_Block = new List<Entity>();
                List<Entity> dimPtrtypeEnts_Block = new List<Entity>();
                List<Entity> insertEnts_Block = new List<Entity>(); //获得“符号块”
                List<Entity> insertType2Ents_Block = new List<Entity>(); //获得“MOVE出来的@Unit”
                List<Entity> textsMTexts_Block = new List<Entity>();
                List<Entity> others_Block = new List<Entity>();

                List<Entity> hatcheSolidsPolysLines_Block = new List<Entity>();
                List<Entity> hatcheSolidsLines_Block = new List<Entity>();

                List<Entity> roleEntities = new List<Entity>();

                // Ids that are null or invalid are skipped, and objects that are not entities are
                // ignored after GetObject.
                foreach (ObjectId objId in brTr)
                {
                    if (objId != ObjectId.Null && objId.IsValid)
                    {
                        Entity ent_Block = objId.GetObject(OpenMode.ForRead) as Entity;
                        if (ent_Block != null)
                        {
                            // A true result means the entity is filtered out: it goes to
                            // roleEntities and takes no part in the map or in the counts.
                            bool isContinue = ResolverFilterComm.IsFlt_Drawable(ent_Block, modelToWorldTransform, rectROI, clipBdInfo_Arr, ps);
                            if (!isContinue)
                            {
                                // Added before classification. Add2Map_ByWc keeps only hatches,
                                // solids, lines and polylines on qualifying layers, so most other
                                // entities never reach the local map.
                                Add2Map_ByWc(ref layerNameNew2Entities_Map_Struc_NotTangent, curPrefix, ent_Block, modelToWorldTransform, false);

                                Hatch hatch = ent_Block as Hatch;
                                Solid solid = ent_Block as Solid;
                                Line line = ent_Block as Line;
                                Polyline poly = ent_Block as Polyline;

                                BlockReference br = ent_Block as BlockReference;
                                DBText dbText = ent_Block as DBText;
                                MText mText = ent_Block as MText;

                                // All four geometry kinds go to exactly one of the two hatch/line
                                // lists and also to solidEnts_Block.
                                if (hatch != null || solid != null || line != null || poly != null)
                                {
                                    string layerNameNew_Block = ResolverAdder.Merge4Get_ValidLayerNameNew_ByEntity(curPrefix, ent_Block);
                                    // Only a layer that matches a main-wall or hatch-pattern list
                                    // and also escapes the exclusion list lands in
                                    // hatcheSolidsLines_Block. That list alone feeds the line
                                    // ratio below.
                                    if (SupportUniversal.WildcardsMatch(layerNameNew_Block, mWcMainWall_StrucNotTangent, false) ||
                                     SupportUniversal.WildcardsMatch(layerNameNew_Block, mWcHatchPattern, false))
                                    {
                                        if (!SupportUniversal.WildcardsMatch(layerNameNew_Block, mWcNotMainWall_StructNotTangent, false))
                                        {
                                            hatcheSolidsLines_Block.Add(ent_Block);
                                        }
                                        else
                                        {
                                            hatcheSolidsPolysLines_Block.Add(ent_Block);
                                        }
                                    }
                                    else
                                    {
                                        hatcheSolidsPolysLines_Block.Add(ent_Block);
                                    }
                                    solidEnts_Block.Add(ent_Block);
                                }
                                else if (br != null)
                                {
                                    // Block references judged to contain nothing go to
                                    // dimPtrtypeEnts_Block, which is left out of
                                    // allCount_NotTangent; referenced blocks with content are
                                    // counted as inserts.
                                    if (SupportUniversal.DoesBrContainNothing(br))
                                    {
                                        dimPtrtypeEnts_Block.Add(ent_Block);
                                    }
                                    else
                                    {
                                        insertEnts_Block.Add(ent_Block);
                                    }
                                }
                                else if (dbText != null || mText != null)
                                {
                                    textsMTexts_Block.Add(ent_Block);
                                }
                                else
                                {
                                    others_Block.Add(ent_Block);
                                }

                                entities.Add(ent_Block);
                            }
                            else
                            {
                                roleEntities.Add(ent_Block);
                            }
                        }
                    }
                }

                List<object> hatchSolidLine_NotPoly_Block = new List<object>();
                List<object> hatchSolidLine_NotPoly_ButRole_Block = new List<object>();

                // The counts below come from these converted lists rather than from the entity
                // lists they were built from.
                SupportUniversal.ConvertHatchSolidLinePoly2OnlyLine(ref hatchSolidLine_NotPoly_Block, hatcheSolidsLines_Block);
                SupportUniversal.ConvertHatchSolidLinePoly2OnlyLine(ref hatchSolidLine_NotPoly_ButRole_Block, hatcheSolidsPolysLines_Block);

                // Filtered entities and empty block references are not part of this total.
                int allCount_NotTangent = hatchSolidLine_NotPoly_Block.Count +
                 hatchSolidLine_NotPoly_ButRole_Block.Count + insertEnts_Block.Count +
                 textsMTexts_Block.Count + others_Block.Count;
                if (allCount_NotTangent > 0)
                {
                    // Despite its name, this ratio is the share of texts and mtexts in the total.
                    double ratio_InsertEnt = (double)textsMTexts_Block.Count / allCount_NotTangent;
                    double ratio_LinesPolySolidHatch = (double)hatchSolidLine_NotPoly_Block.Count / allCount_NotTangent;

                    // Example: 12 converted qualifying items, 4 others, 2 inserts, 1 text and 1
                    // other give a total of 20. The text share is then 0.05 and the line share
                    // 0.6, so the block is merged. With 13 texts in a total of 20 the text share
                    // is 0.65 and the block is dropped; a total of 4 is dropped regardless.
                    if (allCount_NotTangent < 5 || ratio_InsertEnt > 0.6 || 
                     ratio_LinesPolySolidHatch < 0.25)
                    {
                        // Only the local map is cleared, so the block adds nothing to
                        // mLayerNameNew2Entities_Map_Struc_NotTangentFromBtr.
                        layerNameNew2Entities_Map_Struc_NotTangent.Clear();
                    }
                    else
                    {
                        SupportUniversal.AddLayerNameNewAndEntities2Dic(ref mLayerNameNew2Entities_Map_Struc_NotTangentFromBtr, layerNameNew2Entities_Map_Struc_NotTangent);

                    }
                }
                else
                {
                    // No countable items at all, so nothing from this block is kept.
                    layerNameNew2Entities_Map_Struc_NotTangent.Clear();
                } 
            }
        }
        
        /// <summary>
        /// Adds a hatch, solid, line or polyline to the given map under its merged layer name when
        /// the layer qualifies. The hatch-pattern list is tried first, then the tangent or
        /// not-tangent main-wall list chosen by useTangent. Any match on the exclusion list then
        /// overrides, so a layer matching both the hatch-pattern and exclusion lists is not added.
        /// </summary>
        private void Add2Map_ByWc(ref Dictionary<string, HashSet<Entity2Matrix>> layerNameNew2Entities_Map, string curPrefix, Drawable value,
         Matrix3d modelToWorldTransform, bool useTangent)
        { 
            Entity ent = value as Entity;
            Hatch hatch = value as Hatch;
            Solid solid = value as Solid;
            Line line = value as Line;
            Polyline poly = value as Polyline;

            if (hatch != null || solid != null || line != null || poly != null)
            {
                // ent is non-null here because each of the four matched types derives from Entity.
                string layerNameNew = ResolverAdder.Merge4Get_ValidLayerNameNew_ByEntity(curPrefix, ent);
                bool isQualified = false;
                if (SupportUniversal.WildcardsMatch(layerNameNew, mWcHatchPattern, false))
                {
                    isQualified = true;
                }
                else if (useTangent && SupportUniversal.WildcardsMatch(layerNameNew, mWcMainWall_StrucTangent, false))
                {
                    isQualified = true;
                }
                else if (!useTangent && SupportUniversal.WildcardsMatch(layerNameNew, mWcMainWall_StrucNotTangent, false))
                {
                    isQualified = true;
                }//白名单确认不需要分ROI，每个dwg中的图层白名单数量很少

                if (isQualified && !SupportUniversal.WildcardsMatch(layerNameNew, mWcNotMainWall_StructNotTangent, false))
                {
                    // The first qualifying entity on a layer creates that layer's set; later ones
                    // are appended to it.
                    if (!layerNameNew2Entities_Map.ContainsKey(layerNameNew))
                    {
                        layerNameNew2Entities_Map.Add(layerNameNew, new HashSet<Entity2Matrix>());
                    }
                    // Each entity is paired with the transform in effect for it, and later steps
                    // map its coordinates through that matrix.
                    layerNameNew2Entities_Map[layerNameNew].Add(new Entity2Matrix(ent, modelToWorldTransform));
                }
            }
        }

        /// <summary>
        /// Returns null when isROI is false or when the drawing type is neither Architecture nor
        /// Structure; otherwise it delegates to the type-specific encapsulation.
        /// </summary>
        public RedrawAutoRecogDrawingInfo AutoRecog4Encap(bool isROI, bool isTangent, ResolverSerializerCs serializer)
        {
            RedrawAutoRecogDrawingInfo autoRecogDrawingInfo = null;
            if (isROI)
            {
                if (mDrawingType == DrawingType.Architecture)
                {
                    autoRecogDrawingInfo = AutoRecog4Encap_Archi(isTangent, serializer);
                }
                else if (mDrawingType == DrawingType.Structure)
                {
                    autoRecogDrawingInfo = AutoRecog4Encap_Struc(isTangent, serializer);
                }
            }
            return autoRecogDrawingInfo;
        }

        /// <summary>
        /// Only the tangent case does anything: the serializer supplies the layer-to-tag map and
        /// the result carries that map alone, with the three geometry parts null. It returns null
        /// when isTangent is false.
        /// </summary>
        private RedrawAutoRecogDrawingInfo AutoRecog4Encap_Archi(bool isTangent, ResolverSerializerCs serializer)
        {
            RedrawAutoRecogDrawingInfo autoRecogDrawingInfo = null;
            if (isTangent)
            {
                Dictionary<string, string> ugmLayerName2BcTag_Map = serializer.AutoRecog4SetUgmLayerBcTag_Archi();
                autoRecogDrawingInfo = new RedrawAutoRecogDrawingInfo(ugmLayerName2BcTag_Map, null, null, null);

                //A 日志
                List<string> message_List = new List<string>() { string.Format("ThreadId: {0}", Thread.CurrentThread.ManagedThreadId), string.Format("Archi [LayerNameNew====BcTag] map: ") };
                // Each pair is logged as "layer====tag" under a header line that carries the
                // thread id.
                foreach (var pair in ugmLayerName2BcTag_Map)
                {
                    string line = string.Format("{0}===={1}", pair.Key, pair.Value);
                    message_List.Add(line);
                }
                UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, message_List);
            }
            return autoRecogDrawingInfo;
        }

        /// <summary>
        /// Picks a source map, derives the accepted layer names, tags layers whose solid share is
        /// low enough as MainWall, hands the tags to the serializer and returns them with the
        /// chosen map. On the tangent path linesPolysInfo_List and hachesSolidsInfo stay null.
        /// </summary>
        private RedrawAutoRecogDrawingInfo AutoRecog4Encap_Struc(bool isTangent, ResolverSerializerCs serializer)
        {
            Dictionary<string, HashSet<Entity2Matrix>> layerNameNew2Entities_Map = new Dictionary<string, HashSet<Entity2Matrix>>();
            HashSet<string> layerNamesNew = new HashSet<string>();
            List<LinesPolysInfo> linesPolysInfo_List = null;
            HatchesSolidsInfo hachesSolidsInfo = null;
            // The tangent map is used only with more than five entities in total. For example,
            // layers holding 3 and 2 entities give 5, so the code falls back to the block or
            // scatter maps.
            if (isTangent && mLayerNameNew2Entities_Map_Struc_Tangent.Count > 0 && CountEntities_Struc_Tangent(mLayerNameNew2Entities_Map_Struc_Tangent) > 5)
            {
                layerNameNew2Entities_Map = mLayerNameNew2Entities_Map_Struc_Tangent;
                layerNamesNew = GetLayerNamesNew_Struc_Tangent(layerNameNew2Entities_Map);
            }
            else
            {
                if (mLayerNameNew2Entities_Map_Struc_NotTangentFromBtr.Count > 0)
                {
                    layerNameNew2Entities_Map = mLayerNameNew2Entities_Map_Struc_NotTangentFromBtr;
                }
                else
                {
                    // The scatter map may itself be empty, in which case no layer names come out
                    // and the tag map stays empty.
                    layerNameNew2Entities_Map = mLayerNameNew2Entities_Map_Struc_Scatter;
                }

                // Unlike the tangent path, this path filters layers geometrically and also fills
                // the line/polyline info and the hatch/solid info.
                layerNamesNew = GetLayerNamesNew_Struc_NotTangent(layerNameNew2Entities_Map, ref linesPolysInfo_List, ref hachesSolidsInfo);
            }

            Dictionary<string, string> ugmLayerName2BcTag_Map = new Dictionary<string, string>();
            foreach (string item in layerNamesNew)
            {
                // Each accepted name is looked up among the serializer graph's vertices, and that
                // layer's elements are counted.
                string ugmLayerId = SupportUniversal.GetUgmLayerId_ByUgmLayerName(serializer.UgmSerializer.graph.Vertices, item);
                ElementsInOneLayer elementsInOneLayer = SupportUniversal.CountInOneLayer(serializer.UgmSerializer.graph.Vertices, ugmLayerId);
                // Example: a layer with 30 elements of which 3 are solid has a share of 0.1; with
                // a configured limit of 0.2 it is tagged MainWall, while 6 solids (0.2) would not
                // be tagged.
                if ((double)elementsInOneLayer.mSolid / elementsInOneLayer.mAll < mSolidsInOneWallLayer_LilQtyRatio_MaxQtyRatioLim)
                {
                    // layerNamesNew is a HashSet, so each key is added at most once and Add cannot
                    // hit a duplicate.
                    ugmLayerName2BcTag_Map.Add(item, "MainWall");
                }
            }

            // The serializer is called even when the map is empty.
            serializer.AutoRecog4SetUgmLayerBcTag_Struc(ugmLayerName2BcTag_Map);

            RedrawAutoRecogDrawingInfo autoRecogDrawingInfo = new RedrawAutoRecogDrawingInfo(ugmLayerName2BcTag_Map, layerNameNew2Entities_Map, linesPolysInfo_List, hachesSolidsInfo);
            return autoRecogDrawingInfo;
        }

        /// <summary>
        /// Sums the set sizes over all layers, giving the total the tangent-path check compares
        /// with five.
        /// </summary>
        private int CountEntities_Struc_Tangent(Dictionary<string, HashSet<Entity2Matrix>> layerNameNew2Entities_Map_Struc_Tangent)
        {
            int count = 0;
            foreach (var pair in layerNameNew2Entities_Map_Struc_Tangent)
            {
                count += pair.Value.Count;
            }
            return count;
        }

        /// <summary>
        /// Accepts every layer in the tangent map without any geometric test and logs the layer
        /// count and the names.
        /// </summary>
        private HashSet<string> GetLayerNamesNew_Struc_Tangent(Dictionary<string, HashSet<Entity2Matrix>> layerNameNew2Entities_Map_Struc_Tangent)
        {
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>() {
             string.Format("ThreadId: {0}", Thread.CurrentThread.ManagedThreadId),
             string.Format("Struc_Tangent layerNameNew2Entities_Map_Struc_Tangent.Count: {0}", layerNameNew2Entities_Map_Struc_Tangent.Count)});

            HashSet<string> layerNamesNew = new HashSet<string>();
            foreach (var pair in layerNameNew2Entities_Map_Struc_Tangent)
            {
                layerNamesNew.Add(pair.Key);
            }

            List<string> message_List = new List<string>() { string.Format("ThreadId: {0}", Thread.CurrentThread.ManagedThreadId), string.Format("Struc_Tangent layerNamesNew: ") };
            message_List.AddRange(layerNamesNew.ConvertHashSet2List());
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, message_List);

            return layerNamesNew;
        }

        /// <summary>
        /// Splits layers into pure hatch/solid, pure line/polyline and mixed groups. Layers in the
        /// first and third groups are accepted outright, and their hatches and solids are gathered.
        /// Pure line/polyline layers go through the closure test or the outline-match test, chosen
        /// by total hatch area. The ref outputs are assigned only at the end.
        /// </summary>
        private HashSet<string> GetLayerNamesNew_Struc_NotTangent(Dictionary<string, HashSet<Entity2Matrix>> layerNameNew2Entities_Map_Struc_NotTangent,
         ref List<LinesPolysInfo> linesPolysInfo_List, ref HatchesSolidsInfo hachesSolidsInfo)
        {
            Dictionary<string, HashSet<Entity2Matrix>> layerNameNew2Entities_Map_HatchesSolids = new Dictionary<string, HashSet<Entity2Matrix>>();
            Dictionary<string, HashSet<Entity2Matrix>> layerNameNew2Entities_Map_LinesPolys = new Dictionary<string, HashSet<Entity2Matrix>>();
            Dictionary<string, HashSet<Entity2Matrix>> layerNameNew2Entities_Map_HatchesSolidsLinesPolys = new Dictionary<string, HashSet<Entity2Matrix>>();
            AllocMap(layerNameNew2Entities_Map_Struc_NotTangent,
             ref layerNameNew2Entities_Map_HatchesSolids, ref layerNameNew2Entities_Map_LinesPolys, ref layerNameNew2Entities_Map_HatchesSolidsLinesPolys);

            List<string> message_List = new List<string>() {
                 string.Format("ThreadId: {0}", Thread.CurrentThread.ManagedThreadId),
                 string.Format("Struc_NotTangent After AllocMap: "),
                 string.Format("layerNameNew2Entities_Map_Struc_NotTangent.Count: {0}", layerNameNew2Entities_Map_Struc_NotTangent.Count) };
            message_List.AddRange(layerNameNew2Entities_Map_Struc_NotTangent.ExtractDicKey2List().AddIndent());
            message_List.Add(string.Format("layerNameNew2Entities_Map_HatchesSolids.Count: {0}", layerNameNew2Entities_Map_HatchesSolids.Count));
            message_List.AddRange(layerNameNew2Entities_Map_HatchesSolids.ExtractDicKey2List().AddIndent());
            message_List.Add(string.Format("layerNameNew2Entities_Map_LinesPolys.Count: {0}", layerNameNew2Entities_Map_LinesPolys.Count));
            message_List.AddRange(layerNameNew2Entities_Map_LinesPolys.ExtractDicKey2List().AddIndent());
            message_List.Add(string.Format("layerNameNew2Entities_Map_HatchesSolidsLinesPolys.Count: {0}", layerNameNew2Entities_Map_HatchesSolidsLinesPolys.Count));
            message_List.AddRange(layerNameNew2Entities_Map_HatchesSolidsLinesPolys.ExtractDicKey2List().AddIndent());
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, message_List);

            // Both calls below append to this one set and list, so hatches and solids from pure
            // and mixed layers are pooled.
            HashSet<string> layerNamesNew_HatchSolid = new HashSet<string>();
            List<Entity2Matrix> hatchesSolids = new List<Entity2Matrix>();
            if (layerNameNew2Entities_Map_HatchesSolids.Count > 0)
            {
                GetLayerNamesNew_HatchSolid(layerNameNew2Entities_Map_HatchesSolids,
                 ref layerNamesNew_HatchSolid, ref hatchesSolids);
            }
            if (layerNameNew2Entities_Map_HatchesSolidsLinesPolys.Count > 0)
            {
                GetLayerNamesNew_HatchSolid(layerNameNew2Entities_Map_HatchesSolidsLinesPolys,
                 ref layerNamesNew_HatchSolid, ref hatchesSolids);
            }

            // Built even when no hatches or solids were found. Its loops are what the
            // outline-match test compares against.
            HatchesSolidsInfo hatchesSolidsInfo = new HatchesSolidsInfo(hatchesSolids);
            // Example: with a configured minimum of 1,000,000 and a summed area of 250,000, the
            // closure test is used; 2,500,000 would select the outline-match test.
            double hatchesSolidsArea = SupportGeoSpace.CalcHatchesSolidsArea(hatchesSolids);
            message_List = new List<string>() {
                 string.Format("ThreadId: {0}", Thread.CurrentThread.ManagedThreadId),
                 string.Format("Struc_NotTangent After FechHatchesSolids: "),
                 string.Format("hatchesSolids.Count: {0}", hatchesSolids.Count),
                 string.Format("hatchesSolidsArea: {0}", hatchesSolidsArea),
                 string.Format("layerNamesNew_HatchSolid: "),
            };
            message_List.AddRange(layerNamesNew_HatchSolid.ConvertHashSet2List().AddIndent());
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, message_List);

            HashSet<string> layerNamesNew_LinePoly = new HashSet<string>();
            List<LinesPolysInfo> linesPolysInfo_List_PartTemp = new List<LinesPolysInfo>();
            // With no pure line/polyline layers, the info list stays empty but is still returned
            // as a non-null list.
            if (layerNameNew2Entities_Map_LinesPolys.Count > 0)
            {
                if (hatchesSolidsArea < mMainWall_BigArea_MinAreaLim_Struc)
                {
                    GetLayerNamesNew_LinePoly_MostLinesPolysAreClosed(layerNameNew2Entities_Map_LinesPolys,
                     ref layerNamesNew_LinePoly, ref linesPolysInfo_List_PartTemp);
                }
                else
                {
                    GetLayerNamesNew_LinePoly_MostLinesPolysMatch2HatchesSolids(layerNameNew2Entities_Map_LinesPolys,
                     hatchesSolidsInfo.mLineSegs_Loops_HatchSolid, ref layerNamesNew_LinePoly, ref linesPolysInfo_List_PartTemp);
                }
            }

            HashSet<string> layerNamesNew = new HashSet<string>();
            // The result is the union of accepted hatch/solid layers and accepted line/polyline
            // layers.
            layerNamesNew.UnionWith(layerNamesNew_HatchSolid); layerNamesNew.UnionWith(layerNamesNew_LinePoly);
            message_List = new List<string>() {
                 string.Format("ThreadId: {0}", Thread.CurrentThread.ManagedThreadId),
                 string.Format("Struc_NotTangent After Handle layerNameNew2Entities_Map_LinesPolys: "),
                 string.Format("layerNamesNew: ") };
            message_List.AddRange(layerNamesNew.ConvertHashSet2List().AddIndent());
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, message_List);

            linesPolysInfo_List = linesPolysInfo_List_PartTemp;
            hachesSolidsInfo = hatchesSolidsInfo;
            return layerNamesNew;
        }

        /// <summary>
        /// Sorts each layer by what it contains. A layer without hatches or solids goes to the
        /// line/polyline group, one with hatches or solids and no lines or polylines goes to the
        /// hatch/solid group, and one with both goes to the mixed group. For example, 2 hatches and
        /// 10 lines make a layer mixed. The output maps hold the same set instances as the source
        /// map, not copies.
        /// </summary>
        private void AllocMap(Dictionary<string, HashSet<Entity2Matrix>> layerNameNew2Entities_Map_Struc_NotTangent,
         ref Dictionary<string, HashSet<Entity2Matrix>> layerNameNew2Entities_Map_HatchesSolids,
         ref Dictionary<string, HashSet<Entity2Matrix>> layerNameNew2Entities_Map_LinesPolys,
         ref Dictionary<string, HashSet<Entity2Matrix>> layerNameNew2Entities_Map_HatchesSolidsLinesPolys)
        {
            foreach (var pair in layerNameNew2Entities_Map_Struc_NotTangent)
            {
                int hatchSolid_count = 0; int linepoly_count = 0;
                foreach (var entity2Mat in pair.Value)
                {
                    Entity ent = entity2Mat.mEntity;
                    Hatch hatch = ent as Hatch;
                    Solid solid = ent as Solid;
                    Line line = ent as Line;
                    Polyline poly = ent as Polyline;

                    if (hatch != null || solid != null)
                    {
                        hatchSolid_count++;
                    }
                    else if (line != null || poly != null)
                    {
                        linepoly_count++;
                    }
                }
                // A layer with neither kind also ends up in the line/polyline group, because only
                // the hatch/solid count is checked first.
                if (hatchSolid_count == 0)
                {
                    layerNameNew2Entities_Map_LinesPolys.Add(pair.Key, pair.Value);
                }
                else
                {
                    if (linepoly_count == 0)
                    {
                        layerNameNew2Entities_Map_HatchesSolids.Add(pair.Key, pair.Value);
                    }
                    else
                    {
                        layerNameNew2Entities_Map_HatchesSolidsLinesPolys.Add(pair.Key, pair.Value);
                    }
                }
            }
        }

        /// <summary>
        /// Accepts every layer of the given map by name and collects only its hatch and solid
        /// entries. It appends to the caller's set and list rather than replacing them, which
        /// matters because it is called twice.
        /// </summary>
        private void GetLayerNamesNew_HatchSolid(Dictionary<string, HashSet<Entity2Matrix>> layerNameNew2Entities_Map,
         ref HashSet<string> layerNamesNew_HatchSolid, ref List<Entity2Matrix> hatchesSolids)
        {
            HashSet<string> layerNamesNew = new HashSet<string>();
            List<Entity2Matrix> hatchesSolids_Temp = new List<Entity2Matrix>();
            foreach (KeyValuePair<string, HashSet<Entity2Matrix>> pair in layerNameNew2Entities_Map)
            {
                if (!layerNamesNew.Contains(pair.Key))
                {
                    layerNamesNew.Add(pair.Key);
                }

                foreach (Entity2Matrix entity2Mat in pair.Value)
                {
                    Entity ent = entity2Mat.mEntity;
                    Hatch hatch = ent as Hatch;
                    Solid solid = ent as Solid;
                    if (hatch != null || solid != null)
                    {
                        hatchesSolids_Temp.Add(entity2Mat);
                    }
                }
            }
            layerNamesNew_HatchSolid.UnionWith(layerNamesNew);
            hatchesSolids.AddRange(hatchesSolids_Temp);
        }

        /// <summary>
        /// Closure test for each layer. Lines and open-polyline pieces become segments in
        /// transformed space, while closed polylines add only their exploded piece count, which is
        /// counted as closed. The layer is accepted when (closed pieces + segments inside loops) /
        /// (closed pieces + segments left after short ones are removed) exceeds 0.80. Every layer's
        /// info is kept whether or not it is accepted.
        /// </summary>
        private void GetLayerNamesNew_LinePoly_MostLinesPolysAreClosed(Dictionary<string, HashSet<Entity2Matrix>> layerNameNew2Entities_Map_LinesPolys,
         ref HashSet<string> layerNamesNew_LinePoly, ref List<LinesPolysInfo> linesPolysInfo_List)
        {
            HashSet<string> layerNamesNew_LinePoly_Temp = new HashSet<string>();
            List<LinesPolysInfo> linesPolysInfo_List_Temp = new List<LinesPolysInfo>();
            foreach (KeyValuePair<string, HashSet<Entity2Matrix>> pair in layerNameNew2Entities_Map_LinesPolys)
            {
                List<LineSegment3d> lineSegs = new List<LineSegment3d>();
                int lineNotPoly_Qty = 0;
                foreach (Entity2Matrix entity2Mat in pair.Value)
                {
                    Matrix3d iptX = entity2Mat.mMatrix;
                    Entity ent = entity2Mat.mEntity;
                    Line line = ent as Line;
                    Polyline poly = ent as Polyline;
                    if (line != null)
                    {
                        // The entity's own Z is dropped before the transform is applied, so
                        // segments from different elevations compare in one plane.
                        Point3d pt3_0 = new Point3d(line.StartPoint.X, line.StartPoint.Y, 0);
                        Point3d pt3_1 = new Point3d(line.EndPoint.X, line.EndPoint.Y, 0);
                        lineSegs.Add(new LineSegment3d(iptX * pt3_0, iptX * pt3_1));
                    }
                    else if (poly != null)
                    {
                        DBObjectCollection lineSegs_Temp2s = new DBObjectCollection();
                        try
                        {
                            // A failed explode is swallowed, so a closed polyline then adds zero
                            // pieces and an open one adds no segments.
                            poly.Explode(lineSegs_Temp2s);
                        }
                        catch (Exception)
                        {
                            //NOTHING
                        }

                        bool isClosed = SupportGeoSpace.IsPolyClosed(poly);
                        if (isClosed)
                        {
                            lineNotPoly_Qty += lineSegs_Temp2s.Count;
                        }
                        else
                        {
                            // Only exploded pieces that are Line objects become segments; other
                            // piece types from open polylines are skipped.
                            for (int i = 0; i < lineSegs_Temp2s.Count; i++)
                            {
                                Line line_ = lineSegs_Temp2s[i] as Line;
                                if (line_ != null)
                                {
                                    Point3d pt3_0 = new Point3d(line_.StartPoint.X, line_.StartPoint.Y, 0);
                                    Point3d pt3_1 = new Point3d(line_.EndPoint.X, line_.EndPoint.Y, 0);
                                    lineSegs.Add(new LineSegment3d(iptX * pt3_0, iptX * pt3_1));
                                }
                            }
                        }
                    }
                }

                LinesPolysInfo linesPolysInfo = new LinesPolysInfo(pair.Key, lineSegs);
                List<LineSegment3d> lineSegs_DeleteShort = linesPolysInfo.mLineSegs_DeleteShort;
                List<List<LineSegment3d>> lineSegs_Loops_LineNotClosedPoly = linesPolysInfo.mLineSegs_Loops_LineNotClosedPoly;

                // Example: closed polylines with 40 pieces plus 50 retained segments of which 45
                // lie in loops give 85/90 ≈ 0.94, so the layer is accepted. If 30 of the 50 lie in
                // loops, 70/90 ≈ 0.78 and it is not.
                int count_ClosedLineSegs = lineNotPoly_Qty + SupportUniversal.CountLineSegs(lineSegs_Loops_LineNotClosedPoly);
                int count_LineSegs = lineNotPoly_Qty + lineSegs_DeleteShort.Count;

                // With no pieces and no retained segments the layer is not accepted, but its info
                // is still added below.
                if (count_LineSegs > 0)
                {
                    double ratio_ClosedLineSegs = (double)count_ClosedLineSegs / count_LineSegs;
                    if (ratio_ClosedLineSegs > 0.80)
                    {
                        layerNamesNew_LinePoly_Temp.Add(pair.Key);
                    }
                }
                linesPolysInfo_List_Temp.Add(linesPolysInfo);

                UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>() {
                    string.Format("ThreadId: {0}", Thread.CurrentThread.ManagedThreadId),
                    string.Format("GetLayerNamesNew_LinePoly_MostLinesPolysAreClosed: "),
                    string.Format("layerNamesNew_LinePoly: {0}", pair.Key),
                    string.Format("ratio_ClosedLineSegs: {0}/{1}", count_ClosedLineSegs, count_LineSegs) });
            }
            // The ref outputs are replaced, not appended to.
            layerNamesNew_LinePoly = layerNamesNew_LinePoly_Temp;
            linesPolysInfo_List = linesPolysInfo_List_Temp;
        }

        /// <summary>
        /// Outline-match test for each layer: it keeps the layer's lines and polylines and accepts
        /// the layer when that list is non-empty and LinesPolysMatch2HatchesSolids reports a match.
        /// The info object starts with only the name and gets its segments inside that call.
        /// </summary>
        private void GetLayerNamesNew_LinePoly_MostLinesPolysMatch2HatchesSolids(Dictionary<string, HashSet<Entity2Matrix>> layerNameNew2Entities_Map_LinesPolys,
         List<List<LineSegment3d>> lineSegsTrans_Loops_HatchSolid,
         ref HashSet<string> layerNamesNew_LinePoly, ref List<LinesPolysInfo> linesPolysInfo_List)
        {
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>() {
                string.Format("ThreadId: {0}", Thread.CurrentThread.ManagedThreadId),
                string.Format("lineSegsTrans_Loops_HatchSolid.Count: {0}", lineSegsTrans_Loops_HatchSolid.Count)} );

            HashSet<string> layerNamesNew_LinePoly_Temp = new HashSet<string>();
            List<LinesPolysInfo> linesPolysInfo_List_Temp = new List<LinesPolysInfo>();
            foreach (KeyValuePair<string, HashSet<Entity2Matrix>> pair in layerNameNew2Entities_Map_LinesPolys)
            {//按照相同“物理图层名”分组处理
                List<Entity2Matrix> linePoly2Mat_List_InSameLayer = new List<Entity2Matrix>();
                foreach (Entity2Matrix entity2Mat in pair.Value)
                {
                    Entity ent = entity2Mat.mEntity;
                    Line line = ent as Line;
                    Polyline poly = ent as Polyline;
                    if (line != null || poly != null)
                    {
                        linePoly2Mat_List_InSameLayer.Add(entity2Mat);
                    }
                }

                LinesPolysInfo linesPolysInfo = new LinesPolysInfo(pair.Key);
                bool isMatch2HatchesSolids = LinesPolysMatch2HatchesSolids(linePoly2Mat_List_InSameLayer, lineSegsTrans_Loops_HatchSolid, ref linesPolysInfo);
                // Both operands are already computed values, so the single & gives the same result
                // as &&.
                if (linePoly2Mat_List_InSameLayer.Count != 0 & isMatch2HatchesSolids)
                {
                    layerNamesNew_LinePoly_Temp.Add(pair.Key);
                }
                linesPolysInfo_List_Temp.Add(linesPolysInfo);
            }
            layerNamesNew_LinePoly = layerNamesNew_LinePoly_Temp; 
            linesPolysInfo_List = linesPolysInfo_List_Temp;
        }

        /// <summary>
        /// Builds segments the same way as the closure test but also keeps the closed polylines
        /// themselves. Each closed polyline's loop and each open-segment loop counts once as
        /// matched when any hatch/solid loop matches it. The layer passes when the closure ratio
        /// exceeds 0.75 and the matched-loop ratio exceeds 0.80.
        /// </summary>
        private bool LinesPolysMatch2HatchesSolids(List<Entity2Matrix> linePoly2Mat_List_InSameLayer,
         List<List<LineSegment3d>> lineSegsTrans_Loops_HatchSolid, ref LinesPolysInfo linesPolysInfo)
        {
            List<LineSegment3d> lineSegs = new List<LineSegment3d>();
            List<Entity2Matrix> linePoly2Mat_List_InSameLayer_ClosingPoly = new List<Entity2Matrix>();
            int lineNotPoly_Qty = 0;
            for (int i = 0; i < linePoly2Mat_List_InSameLayer.Count; i++)
            {
                Matrix3d iptX = linePoly2Mat_List_InSameLayer[i].mMatrix;
                Entity ent = linePoly2Mat_List_InSameLayer[i].mEntity;
                Line line = ent as Line;
                Polyline poly = ent as Polyline;
                if (line != null)
                {
                    Point3d pt3_0 = new Point3d(line.StartPoint.X, line.StartPoint.Y, 0);
                    Point3d pt3_1 = new Point3d(line.EndPoint.X, line.EndPoint.Y, 0);
                    lineSegs.Add(new LineSegment3d(iptX * pt3_0, iptX * pt3_1));
                }
                else if (poly != null)
                {
                    DBObjectCollection lineSegs_Temp2s = new DBObjectCollection();
                    try
                    {
                        poly.Explode(lineSegs_Temp2s);
                    }
                    catch (Exception)
                    {
                        //NOTHING
                    }

                    bool isClosed = SupportGeoSpace.IsPolyClosed(poly);
                    if (isClosed)
                    {
                        // The closed polyline itself is kept here so its own loop can be compared
                        // with hatch outlines below.
                        linePoly2Mat_List_InSameLayer_ClosingPoly.Add(linePoly2Mat_List_InSameLayer[i]);
                        lineNotPoly_Qty += lineSegs_Temp2s.Count;
                    }
                    else
                    {
                        for (int j = 0; j < lineSegs_Temp2s.Count; j++)
                        {
                            Line line_ = lineSegs_Temp2s[j] as Line;
                            if (line_ != null)
                            {
                                Point3d pt3_0 = new Point3d(line_.StartPoint.X, line_.StartPoint.Y, 0);
                                Point3d pt3_1 = new Point3d(line_.EndPoint.X, line_.EndPoint.Y, 0);
                                lineSegs.Add(new LineSegment3d(iptX * pt3_0, iptX * pt3_1));
                            }
                        }
                    }
                }
            }

            // Fills the info from the collected segments. The short-segment-removed list and the
            // loops read next come from this call.
            linesPolysInfo.SetLineSegs(lineSegs);
            List<LineSegment3d> lineSegs_DeleteShort = linesPolysInfo.mLineSegs_DeleteShort;
            List<List<LineSegment3d>> lineSegs_Loops_LineNotClosedPoly = linesPolysInfo.mLineSegs_Loops_LineNotClosedPoly;

            int count_TotalLine_Matched = 0;
            for (int i = 0; i < linePoly2Mat_List_InSameLayer_ClosingPoly.Count; i++)
            {
                List<LineSegment3d> lineSegs_Loops_LinePoly_ClosingPoly = SupportGeoSpace.ConvertPoly2LineSegs_Loop(linePoly2Mat_List_InSameLayer_ClosingPoly[i]);
                for (int j = 0; j < lineSegsTrans_Loops_HatchSolid.Count; j++)
                {
                    // The break counts a closed polyline once even if several hatch/solid loops
                    // match it.
                    bool isMatch_Lines = LineSegs_Loop_LinePolyMatch2HatchSolid(lineSegsTrans_Loops_HatchSolid[j], lineSegs_Loops_LinePoly_ClosingPoly);
                    if (isMatch_Lines)
                    {
                        count_TotalLine_Matched++;
                        break;
                    }
                }
            }

            int count_OpenLine_Matched = 0;
            for (int i = 0; i < lineSegs_Loops_LineNotClosedPoly.Count; i++)
            {
                for (int j = 0; j < lineSegsTrans_Loops_HatchSolid.Count; j++)
                {
                    bool isMatch_Lines = LineSegs_Loop_LinePolyMatch2HatchSolid(lineSegsTrans_Loops_HatchSolid[j], lineSegs_Loops_LineNotClosedPoly[i]);
                    if (isMatch_Lines)
                    {
                        count_OpenLine_Matched++;
                        break;
                    }
                }
            }

            // Example: closed polylines with 20 pieces, 40 retained segments and 30 of them in
            // loops give a closure ratio of 50/60 ≈ 0.83. With 4 closed polylines and 6 open
            // loops, 9 matched give 0.9, so the layer matches.
            int count_ClosedLineSegs_LineNotClosedPoly = lineNotPoly_Qty + SupportUniversal.CountLineSegs(lineSegs_Loops_LineNotClosedPoly);
            int count_LineSegs = lineNotPoly_Qty + lineSegs_DeleteShort.Count;
            int count_LinePoly_Matched = count_TotalLine_Matched + count_OpenLine_Matched;
            int count_LineSegLoops_Tran = linePoly2Mat_List_InSameLayer_ClosingPoly.Count + lineSegs_Loops_LineNotClosedPoly.Count;

            bool isMatch2HatchesSolids = false;
            // With no segments or no loops the layer never matches. With no hatch/solid loops at
            // all the matched count stays 0, so the layer cannot match either.
            if (count_LineSegs > 0 && count_LineSegLoops_Tran > 0)
            {
                double ratio_ClosedLineSegs_LineNotClosedPoly = (double)count_ClosedLineSegs_LineNotClosedPoly / count_LineSegs;
                double ratio_LinePolyMatch2HatchSolid = (double)count_LinePoly_Matched / count_LineSegLoops_Tran;
                if (ratio_ClosedLineSegs_LineNotClosedPoly > 0.75 && ratio_LinePolyMatch2HatchSolid > 0.80)
                {
                    isMatch2HatchesSolids = true;
                }
            }

            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>() {
                string.Format("ThreadId: {0}", Thread.CurrentThread.ManagedThreadId),
                string.Format("GetLayerNamesNew_LinePoly_MostLinesPolysMatchHatchesSolids -> MatchLinesPolys2HatchesSolids: "),
                string.Format("ratio_ClosedLineSegs: {0}/{1}", count_ClosedLineSegs_LineNotClosedPoly, count_LineSegs),
                string.Format("ratio_LinePolyMatch2HatchSolid: {0}/{1}", count_LinePoly_Matched, count_LineSegLoops_Tran)});
            return isMatch2HatchesSolids;
        }

        /// <summary>
        /// Compares one line/polyline loop with one hatch/solid loop in both directions. A segment
        /// counts when some segment of the other loop is colinear with it, under the tolerance
        /// (0.01, 2.0), and lies within 2 units of one of its endpoints. The loops match when more
        /// than 80% of the line/polyline segments or more than 90% of the hatch/solid segments are
        /// covered.
        /// </summary>
        private bool LineSegs_Loop_LinePolyMatch2HatchSolid(List<LineSegment3d> lineSegs_Loop_HatchSolid, List<LineSegment3d> lineSegs_Loop_LinePoly)
        {
            Tolerance tolerance = new Tolerance(0.01, 2.0);
            int matchedCount_Test = 0;
            for (int i = 0; i < lineSegs_Loop_LinePoly.Count; i++)
            {
                for (int j = 0; j < lineSegs_Loop_HatchSolid.Count; j++)
                {
                    if (lineSegs_Loop_HatchSolid[j].IsColinearTo(lineSegs_Loop_LinePoly[i], tolerance))
                    {
                        // Only one endpoint needs to lie within 2 units, so partial overlaps along
                        // a shared line still count.
                        if (lineSegs_Loop_HatchSolid[j].GetDistanceTo(lineSegs_Loop_LinePoly[i].StartPoint) < 2 ||
                         lineSegs_Loop_HatchSolid[j].GetDistanceTo(lineSegs_Loop_LinePoly[i].EndPoint) < 2)
                        {
                            matchedCount_Test++;
                            // The break counts each line/polyline segment at most once however
                            // many hatch segments fit it.
                            break;
                        }
                    }
                }
            }

            int matchedCount_Comm = 0;
            for (int j = 0; j < lineSegs_Loop_HatchSolid.Count; j++)
            {
                for (int i = 0; i < lineSegs_Loop_LinePoly.Count; i++)
                {
                    if (lineSegs_Loop_LinePoly[i].IsColinearTo(lineSegs_Loop_HatchSolid[j], tolerance))
                    {
                        if (lineSegs_Loop_LinePoly[i].GetDistanceTo(lineSegs_Loop_HatchSolid[j].StartPoint) < 2 ||
                         lineSegs_Loop_LinePoly[i].GetDistanceTo(lineSegs_Loop_HatchSolid[j].EndPoint) < 2)
                        {
                            matchedCount_Comm++;
                            break;
                        }
                    }
                }
            }

            bool isMatch_Lines = false;
            // An empty loop on either side returns false instead of dividing by zero.
            if (lineSegs_Loop_LinePoly.Count > 0 && lineSegs_Loop_HatchSolid.Count > 0)
            {
                double ratio = (double)matchedCount_Test / lineSegs_Loop_LinePoly.Count;
                double ratio_Comm = (double)matchedCount_Comm / lineSegs_Loop_HatchSolid.Count;
                // Example: a 4-segment polyline loop with 3 covered gives 0.75, which fails the
                // first test. If all 5 segments of the hatch loop are covered, the second ratio is
                // 1.0 and the loops match.
                if (ratio > 0.80 || ratio_Comm > 0.90)
                {
                    isMatch_Lines = true;
                }
            }

            return isMatch_Lines;
        }

        #endregion
    }
}
