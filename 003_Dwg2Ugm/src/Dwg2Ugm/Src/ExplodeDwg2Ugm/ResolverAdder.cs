/*
 * Converts the drawing elements met while walking a CAD database into output layers, materials,
 * geometry, axis, compass and component records, all written through mMainDraw.Serializer. The
 * walk calls the Push/Pop pairs as it enters and leaves block table records, Impx entities and
 * block-like references. Two stacks result: one of dotted layer-name prefixes, and one of
 * enclosing BlockReference, Dimension, MLeader and Leader entities. The prefix stack names output
 * layers, and the reference stack resolves ByBlock colour and linetype. Each AddValid2Ugm_* method
 * first tests a bounding box against the ROI rectangle and the clip boundaries, then transforms
 * with the matrix from GetMat_4Add, applies a per-type filter and serializes. Solids are instead
 * grouped per layer name during the walk and emitted later by AddValid2Ugm_SolidMerged.
 */
using System;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Runtime;
using Gssoft.Gscad.GraphicsInterface;
using System.Collections.Generic;
using Gssoft.Gscad.Geometry;
using Dwg2Ugm.Src.Support;
using WildcardMatch;
using System.Linq;
using Point3d = Gssoft.Gscad.Geometry.Point3d;
using Dwg2Ugm.Src.UgmSdk;
using Gssoft.Gscad.Colors;
using Solid = Gssoft.Gscad.DatabaseServices.Solid;
using Arc = Gssoft.Gscad.DatabaseServices.Arc;
using Ellipse = Gssoft.Gscad.DatabaseServices.Ellipse;


namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    public class ResolverAdder
    {
        /// <summary>
        /// Shared conversion context; it supplies the database, the current Traits and
        /// SubEntityTraits, the Serializer, the ROI filter, the space state Ps, clip boundaries,
        /// the Impx class-name stack and the axis and compass collectors.
        /// </summary>
        public ResolverMainDraw mMainDraw = null;

        /// <summary>
        /// Each pushed entry already holds the whole dotted chain, e.g. "A.WALL.DOOR", so readers
        /// only Peek the top and never join entries.
        /// </summary>
        public Stack<string> mLayerNamePrefix_Stack = null;
        /// <summary>
        /// Cache from final layer name to the output layer, so AddUgmLayer runs at most once per
        /// distinct name.
        /// </summary>
        public Dictionary<string, Layer> mLayerNameNew2UgmLayer_Map = null;
        /// <summary>
        /// Innermost enclosing BlockReference, Dimension, MLeader or Leader sits on top; colour and
        /// linetype resolution walk it from the top down for ByBlock values.
        /// </summary>
        public Stack<Entity> mBlockRef_Stack = null;

        /// <summary>
        /// Solids collected per final layer name during the walk (ROI mode only) and consumed by
        /// AddValid2Ugm_SolidMerged.
        /// </summary>
        public Dictionary<string, List<Entity2Matrix>> mLayerNameNew2Solids4Merge_Map = null;

        /// <summary>
        /// Stores the shared context and starts every stack and map empty; no layer or material
        /// exists until the first lookup.
        /// </summary>
        public ResolverAdder(ResolverMainDraw _mainDraw)
        {
            this.mMainDraw = _mainDraw;

            this.mLayerNamePrefix_Stack = new Stack<string>();
            this.mLayerNameNew2UgmLayer_Map = new Dictionary<string, Layer>();
            this.mBlockRef_Stack = new Stack<Entity>();

            this.mLayerNameNew2Solids4Merge_Map = new Dictionary<string, List<Entity2Matrix>>();
        }

        #region LnpS
        /// <summary>
        /// Pushes a new prefix level when a block table record is entered, so geometry drawn inside
        /// it lands on layers named after the block and the layer the block was inserted on.
        /// </summary>
        public void PushBtrName_LnpS(Drawable value)
        {
            BlockTableRecord btr = value as BlockTableRecord;
            if(btr != null)
            {
                // The pattern matches any record name ending in Model_Space, so model space itself
                // never adds a prefix level.
                if("*Model_Space".WildcardMatch(btr.Name, true) == false)
                {
                    string newPrefix = Merge4Get_NewPrefix_ByBtr(this.mLayerNamePrefix_Stack, btr);
                    // A null prefix (no current prefix and no usable block or layer name) pushes
                    // nothing.
                    if (!(newPrefix == null))
                    {
                        this.mLayerNamePrefix_Stack.Push(newPrefix);
                    }
                }
            }
        }
        /// <summary>
        /// Builds the next prefix from the current top, the layer of the current Traits and the
        /// record name. Example: top "A", traits layer "WALL", block "DOOR" gives "A.WALL.DOOR".
        /// With layer "0" it gives "A.DOOR". For an anonymous block it gives "A.WALL". If neither
        /// name is usable, the result is the unchanged "A".
        /// </summary>
        private string Merge4Get_NewPrefix_ByBtr(Stack<string> layerNamePrefix_Stack, BlockTableRecord btr)
        {
            string curPrefix = null;
            if (layerNamePrefix_Stack.Count > 0)
            {
                curPrefix = layerNamePrefix_Stack.Peek();
            }

            string curLayerName = null;
            // A short read-only transaction is opened only to turn the Traits layer id into its
            // name; it is committed, since nothing is modified.
            using (Transaction transaction = this.mMainDraw.Context.Database.TransactionManager.StartTransaction())
            {
                if (this.mMainDraw.Traits.Layer != ObjectId.Null)
                {
                    LayerTableRecord curLtr = (transaction.GetObject(this.mMainDraw.Traits.Layer, OpenMode.ForRead) as LayerTableRecord);
                    if (curLtr != null)
                    {
                        curLayerName = curLtr.Name;
                    }
                }
                transaction.Commit();
            }

            string curBtrName = null;
            if(btr != null)
            {
                curBtrName = btr.Name;
            }

            string curBtrName1 = null;
            // Anonymous records and names containing "*" are not used as names, so such blocks
            // contribute only the layer they sit on.
            if (btr != null && btr.IsAnonymous == false && curBtrName != null && curBtrName.Contains("*") == false)
            {
                if (curLayerName != null && curLayerName != "0")
                {
                    curBtrName1 = curLayerName + "." + curBtrName;
                }
                else
                {
                    curBtrName1 = curBtrName;
                }
            }
            else
            {
                // No "0" check on this branch, so an anonymous block on layer "0" contributes "0"
                // to the prefix.
                curBtrName1 = curLayerName;
            }

            string newPrefix = null;
            // When a prefix exists but no name was found, the same prefix is returned and pushed
            // again, keeping one stack level per entered record.
            if (curPrefix != null)
            {
                if (curBtrName1 != null)
                {
                    newPrefix = curPrefix + "." + curBtrName1;
                }
                else
                {
                    newPrefix = curPrefix;
                }
            }
            else
            {
                newPrefix = curBtrName1;
            }

            return newPrefix;
        }
        /// <summary>
        /// Leaving any block table record removes the top prefix level; the Count check stops
        /// Stack.Pop from throwing on an empty stack.
        /// </summary>
        public void PopBtrName_LnpS(Drawable value)
        {
            BlockTableRecord btr = value as BlockTableRecord;

            if(btr != null)
            {
                if (this.mLayerNamePrefix_Stack.Count > 0) //avoid first init null
                {
                    this.mLayerNamePrefix_Stack.Pop();
                }
            }
        }

        /// <summary>
        /// Entities for which ResolverImpx reports a class name get their own prefix level; other
        /// entities leave the stack unchanged.
        /// </summary>
        public void PushImpRxClassName_LnpS(Drawable value)
        {
            Entity entity = value as Entity;

            if(entity != null)
            {
                string impRxClassName = ResolverImpx.GetImpRxClassName(value);
                if(impRxClassName != null)
                {
                    string newPrefix = Merge4Get_NewPrefix_ByImpx(this.mLayerNamePrefix_Stack, entity);
                    if (!(newPrefix == null))
                    {
                        this.mLayerNamePrefix_Stack.Push(newPrefix);
                    }
                }
            }
        }
        /// <summary>
        /// Builds the prefix for an Impx entity from the current top, the entity's own layer name
        /// and its class name. Example: top "A", layer "AXIS", class "X" gives "A.AXIS.X". With
        /// layer "0" it gives "A.X". Without a prefix it gives "AXIS.X".
        /// </summary>
        private static string Merge4Get_NewPrefix_ByImpx(Stack<string> layerNamePrefix_Stack, Entity entity)
        {
            string curPrefix = null;
            if (layerNamePrefix_Stack.Count > 0)
            {
                curPrefix = layerNamePrefix_Stack.Peek();
            }

            string curLayer = null;
            if (entity != null)
            {
                curLayer = entity.Layer;
            }

            // The class name is looked up again here because the method is static and receives
            // only the entity.
            string impRxClassName = ResolverImpx.GetImpRxClassName(entity);

            string curImpRxClassName1 = null;
            if (curLayer != null && curLayer != "0")
            {
                if (impRxClassName != null)
                {
                    curImpRxClassName1 = curLayer + "." + impRxClassName;
                }
                else
                {
                    curImpRxClassName1 = curLayer;
                }
            }
            else
            {
                if(impRxClassName != null)
                {
                    curImpRxClassName1 = impRxClassName;
                }
                else
                {
                    // Layer "0" or missing together with no class name yields the literal
                    // "UnknownNull" so the prefix is never null.
                    curImpRxClassName1 = "UnknownNull";
                }
            }

            string newPrefix = null;
            if (curPrefix != null)
            {
                newPrefix = curPrefix + "." + curImpRxClassName1;
            }
            else
            {
                newPrefix = curImpRxClassName1;
            }

            return newPrefix;
        }
        /// <summary>
        /// Repeats the push test (entity plus non-null class name), so push and pop stay paired as
        /// long as GetImpRxClassName answers the same for the same value.
        /// </summary>
        public void PopImpRxClassName_LnpS(Drawable value)
        {
            Entity entity = value as Entity;

            if(entity != null)
            {
                string impRxClassName = ResolverImpx.GetImpRxClassName(value);

                if (impRxClassName != null)
                {
                    if (this.mLayerNamePrefix_Stack.Count > 0) //avoid first init null
                    {
                        this.mLayerNamePrefix_Stack.Pop();
                    }
                }
            }
        }
        #endregion

        /// <summary>
        /// Resolves the output layer for geometry drawn now: the name comes from the prefix top,
        /// the current Traits layer and the pattern, then the cache returns or creates the layer.
        /// </summary>
        public Layer GetUgmLayer(string patternName)
        {
            string layerNameNew = GetLayerNameNew(patternName);
            Layer ugmLayer = GetUgmLayer_ByLayerNameNew(layerNameNew);

            return ugmLayer;
        }

        /// <summary>
        /// Same naming rule as the static helpers, but the layer comes from mMainDraw.Traits rather
        /// than from an entity.
        /// </summary>
        private string GetLayerNameNew(string patternName)
        {
            string curPrefix = null;
            if (this.mLayerNamePrefix_Stack.Count > 0)
            {
                curPrefix = this.mLayerNamePrefix_Stack.Peek();
            }
            LayerTableRecord curLtr = (this.mMainDraw.Traits.Layer.GetObject(OpenMode.ForRead) as LayerTableRecord);

            string curPatternName = patternName;

            string newLayerName = Merge4Get_ValidLayerNameNew_ByPattern(curPrefix, curLtr, curPatternName);

            return newLayerName;
        }

        /// <summary>
        /// Variant that takes the layer from the entity itself. A Hatch supplies its pattern name
        /// and a Solid the fixed "SOLID". Any other entity has no pattern, and a missing or invalid
        /// layer id counts as no layer.
        /// </summary>
        public static string Merge4Get_ValidLayerNameNew_ByEntity(string curPrefix, Entity entity)
        {
            LayerTableRecord curLtr = null;
            string newPatternName = null;

            if(entity != null)
            {
                if (entity.LayerId != ObjectId.Null)
                {
                    if (entity.LayerId.IsValid)
                    {
                        LayerTableRecord layer = entity.LayerId.GetObject(OpenMode.ForRead) as LayerTableRecord;
                        if (layer != null)
                        {
                            curLtr = layer;
                        }
                        else
                        {
                            curLtr = null;
                        }
                    }
                    else
                    {
                        curLtr = null;
                    }
                }
                else
                {
                    curLtr = null;
                }

                Hatch hatch = entity as Hatch;
                Solid solid = entity as Solid;
                if (hatch != null)
                {
                    newPatternName = hatch.PatternName;
                }
                else if (solid != null)
                {
                    newPatternName = "SOLID";
                }
                else
                {

                }
            }
            else
            {
                curLtr = null;
                newPatternName = null;
            }

            string newLayerName = Merge4Get_ValidLayerNameNew_ByPattern(curPrefix, curLtr, newPatternName);

            return newLayerName;
        }
        /// <summary>
        /// Joins prefix, layer name and pattern with dots. Examples with prefix "A.B": layer "WALL"
        /// and pattern "ANSI31" give "A.B.WALL.ANSI31", while layer "0" gives "A.B.ANSI31". With no
        /// prefix and layer "0" the result is "0.ANSI31". With no layer, no prefix and no pattern
        /// it is "UnknownNull". The result is never null.
        /// </summary>
        private static string Merge4Get_ValidLayerNameNew_ByPattern(string curPrefix, LayerTableRecord curLtr, string patternName)
        {
            string newLayerName = null;
            if (curLtr != null)
            {
                // Layer "0" is dropped when a prefix exists, since the prefix already says where
                // the geometry came from.
                if (curLtr.Name != "0")
                {
                    if (curPrefix != null)
                    {
                        newLayerName = curPrefix + '.' + curLtr.Name;
                    }
                    else
                    {
                        newLayerName = curLtr.Name;
                    }
                }
                else
                {
                    if (curPrefix != null)
                    {
                        newLayerName = curPrefix;
                    }
                    else
                    {
                        newLayerName = curLtr.Name;
                    }
                }
            }
            else
            {
                if (curPrefix != null)
                {
                    newLayerName = curPrefix;
                }
                else
                {
                    newLayerName = null;
                }
            }

            if (newLayerName != null)
            {
                if (patternName != null)
                {
                    newLayerName = newLayerName + '.' + patternName;
                }
                else
                {

                }
            }
            else
            {
                if (patternName != null)
                {
                    newLayerName = patternName;
                }
                else
                {
                    newLayerName = "UnknownNull";
                }
            }

            string newLayerName1 = newLayerName;
            // Slashes become "-" and single or double quotes are removed, e.g. "A/B's" becomes
            // "A-Bs"; the Replace chain runs only when one of these characters is present.
            if (newLayerName.Contains("/") || newLayerName.Contains("\\") || newLayerName.Contains("'") || newLayerName.Contains("\""))
            {
                newLayerName1 = newLayerName.Replace("/", "-").Replace("\\", "-").Replace("'", "").Replace("\"", "");
            }

            return newLayerName1;
        }

        /// <summary>
        /// Returns null for a null name, and every AddValid2Ugm_* method then writes nothing;
        /// otherwise the cached layer is reused or a new one is added and remembered.
        /// </summary>
        private Layer GetUgmLayer_ByLayerNameNew(string layerNameNew)
        {
            Layer ugmLayer = null;

            if(layerNameNew != null)
            {
                if (this.mLayerNameNew2UgmLayer_Map.ContainsKey(layerNameNew))
                {
                    ugmLayer = this.mLayerNameNew2UgmLayer_Map[layerNameNew];
                }
                else
                {
                    ugmLayer = this.mMainDraw.Serializer.AddUgmLayer(layerNameNew);
                    this.mLayerNameNew2UgmLayer_Map[layerNameNew] = ugmLayer;
                }
            }

            return ugmLayer;
        }

        /// <summary>
        /// Only these four reference-like types are recorded, because only they carry colour and
        /// linetype that ByBlock children inherit; all other drawables leave the stack untouched.
        /// </summary>
        public void PushBr_BrS(Drawable value)
        {
            Entity entity = value as Entity;

            BlockReference blockReference = value as BlockReference;
            Dimension dimension = value as Dimension;
            MLeader mLeader = value as MLeader;
            Leader leader = value as Leader;

            if (
                blockReference != null
                ||
                dimension != null
                ||
                mLeader != null
                ||
                leader != null
                )
            {
                this.mBlockRef_Stack.Push(entity);
            }
        }
        /// <summary>
        /// Uses the same four-type test as the push, so entering and leaving the same value keeps
        /// the stack balanced; the Count check guards an empty stack.
        /// </summary>
        public void PopBr_BrS(Drawable value)
        {
            BlockReference blockReference = value as BlockReference;
            Dimension dimension = value as Dimension;
            MLeader mLeader = value as MLeader;
            Leader leader = value as Leader;

            if (
                blockReference != null
                ||
                dimension != null
                ||
                mLeader != null
                ||
                leader != null
                )
            {
                if (this.mBlockRef_Stack.Count > 0)
                {
                    this.mBlockRef_Stack.Pop();
                }
            }
        }

        /// <summary>
        /// Builds the material for the geometry being drawn now from SubEntityTraits. Colour and
        /// linetype are resolved through ByLayer and ByBlock using the reference stack, while
        /// transparency and line weight are passed on as they are. The transaction covers the
        /// GetObject calls made by the two static resolvers.
        /// </summary>
        public RenderMaterial GetUgmMaterial()
        {
            RenderMaterial ugmMaterial = null;
            using (Transaction transaction = this.mMainDraw.Context.Database.TransactionManager.StartTransaction())
            {
                // -- color
                ObjectId curLtrId = this.mMainDraw.SubEntityTraits.Layer;
                EntityColor curColor = this.mMainDraw.SubEntityTraits.TrueColor;
                EntityColor newColor = GetColorOfEntity(transaction, curColor, curLtrId, this.mBlockRef_Stack);

                // -- lineType
                ObjectId curLttrId = this.mMainDraw.SubEntityTraits.LineType;
                LinetypeTableRecord curLttr = GetLinetypeOfEntity(transaction, curLttrId, curLtrId, this.mBlockRef_Stack);
                
                // -- transparency
                Transparency newTransparency = this.mMainDraw.SubEntityTraits.Transparency;

                // -- lineWeight
                LineWeight newLineWeight = this.mMainDraw.SubEntityTraits.LineWeight;

                ugmMaterial = this.mMainDraw.Serializer.AddUgmMaterial(newColor, newTransparency, newLineWeight, curLttr);

                transaction.Commit();
            }

            return ugmMaterial;
        }
        /// <summary>
        /// Fixed material: white, Transparency(255), LineWeight020 and no linetype, independent of
        /// any traits; AddValid2Ugm_SolidMerged uses it because merged solids no longer belong to
        /// one source entity.
        /// </summary>
        public RenderMaterial GetUgmMaterialByDefault()
        {
            RenderMaterial ugmMaterial = null;

            // -- color
            EntityColor color = new EntityColor(255, 255, 255);

            // -- transparency
            Transparency transparency = new Transparency(255);

            // -- lineWeight
            LineWeight lineWeight = LineWeight.LineWeight020;

            // -- lineType
            LinetypeTableRecord lineType = null;

            ugmMaterial = this.mMainDraw.Serializer.AddUgmMaterial(color, transparency, lineWeight, lineType);

            return ugmMaterial;
        }
        /// <summary>
        /// ColorIndex 256 means ByLayer and 0 means ByBlock. ByLayer takes the layer's colour, and
        /// ByBlock takes the colour of the top reference on a copy of the stack, recursing while
        /// that reference is itself ByBlock. Example: a ByBlock line in ByBlock block B2 inside red
        /// block B1 pops B2, then B1, and returns red. Every unresolved case returns white.
        /// </summary>
        public static EntityColor GetColorOfEntity(Transaction transaction, EntityColor curColor, ObjectId curLtrId, Stack<Entity> parentEntity_Ori_Stack)
        {
            // Working on a copy lets the recursion pop levels without disturbing the caller's
            // mBlockRef_Stack.
            Stack<Entity> parentEntity_Ori_Stack1 = SupportUniversal.CopyStack(parentEntity_Ori_Stack);

            EntityColor newColor = new EntityColor(255, 255, 255);

            // ByLayer: a null id, an invalid id or a non-layer object falls back to white.
            if (curColor.ColorIndex == 256)
            {
                if (curLtrId != ObjectId.Null)
                {
                    if (curLtrId.IsValid)
                    {
                        LayerTableRecord curLtr = transaction.GetObject(curLtrId, OpenMode.ForRead) as LayerTableRecord;

                        if (curLtr != null)
                        {
                            newColor = curLtr.EntityColor;
                        }
                        else
                        {
                            newColor = new EntityColor(255, 255, 255);
                        }
                    }
                    else
                    {
                        newColor = new EntityColor(255, 255, 255);
                    }
                }
                else
                {
                    newColor = new EntityColor(255, 255, 255);
                }
            }
            else if (curColor.ColorIndex == 0)
            {
                if (parentEntity_Ori_Stack1.Count > 0)
                {
                    Entity curEntity = parentEntity_Ori_Stack1.Pop(); // Must ensure the top o the stack is the currently operating. == 

                    BlockReference blockReference = curEntity as BlockReference;
                    Dimension dimension = curEntity as Dimension;
                    MLeader mLeader = curEntity as MLeader;
                    Leader leader = curEntity as Leader;

                    if (
                            blockReference != null
                            ||
                            dimension != null
                            ||
                            mLeader != null
                            ||
                            leader != null
                        )
                    {
                        newColor = GetColorOfEntity(transaction, curEntity.EntityColor, curEntity.LayerId, parentEntity_Ori_Stack1);
                    }
                    else
                    {
                        newColor = new EntityColor(255, 255, 255);
                    }
                }
                else
                {
                    newColor = new EntityColor(255, 255, 255);
                }
            }
            else
            {
                // Any explicit colour (true colour or an index other than 0 and 256) is returned
                // unchanged.
                newColor = curColor;
            }

            return newColor;
        }
        /// <summary>
        /// Resolves the record that actually applies by name. "ByLayer" takes the layer's linetype,
        /// "ByBlock" recurses with the top parent's linetype and layer on a copied stack, and any
        /// other record is returned itself. Null means unresolved and is passed as is to
        /// AddUgmMaterial.
        /// </summary>
        public static LinetypeTableRecord GetLinetypeOfEntity(Transaction transaction, ObjectId curLttrId, ObjectId curLtrId, Stack<Entity> parentEntity_Ori_Stack)
        {
            Stack<Entity> parentEntity_Ori_Stack1 = SupportUniversal.CopyStack(parentEntity_Ori_Stack);

            LinetypeTableRecord curLttr_New = null;
            if (curLttrId != ObjectId.Null)
            {
                if (curLttrId.IsValid)
                {
                    LinetypeTableRecord curLttr = transaction.GetObject(curLttrId, OpenMode.ForRead) as LinetypeTableRecord;
                    if (curLttr != null)
                    {
                        if (curLttr.Name == "ByLayer")
                        {
                            if (curLtrId != ObjectId.Null)
                            {
                                if (curLtrId.IsValid)
                                {
                                    LayerTableRecord curLtr = transaction.GetObject(curLtrId, OpenMode.ForRead) as LayerTableRecord;
                                    // The layer's linetype record is returned directly, without
                                    // checking it again for ByLayer or ByBlock names.
                                    if (curLtr != null && curLtr.LinetypeObjectId != ObjectId.Null)
                                    {
                                        curLttr_New = transaction.GetObject(curLtr.LinetypeObjectId, OpenMode.ForRead) as LinetypeTableRecord;
                                    }
                                    else
                                    {
                                        curLttr_New = null;
                                    }
                                }
                                else
                                {
                                    curLttr_New = null;
                                }
                            }
                            else
                            {
                                curLttr_New = null;
                            }
                        }
                        else if (curLttr.Name == "ByBlock")
                        {
                            if (parentEntity_Ori_Stack1.Count > 0)
                            {
                                // Each ByBlock level pops one parent from the copy, so nested
                                // ByBlock references climb outward until an explicit linetype or
                                // an empty stack is reached.
                                Entity curEntity = parentEntity_Ori_Stack1.Pop(); // Must ensure the top o the stack is the currently operating. == 

                                BlockReference blockReference = curEntity as BlockReference;
                                Dimension dimension = curEntity as Dimension;
                                MLeader mLeader = curEntity as MLeader;
                                Leader leader = curEntity as Leader;

                                if (
                                        blockReference != null
                                        ||
                                        dimension != null
                                        ||
                                        mLeader != null
                                        ||
                                        leader != null
                                    )
                                {
                                    curLttr_New = GetLinetypeOfEntity(transaction, curEntity.LinetypeId, curEntity.LayerId, parentEntity_Ori_Stack1);
                                }
                                else
                                {
                                    curLttr_New = null;
                                }
                            }
                            else
                            {
                                curLttr_New = null;
                            }
                        }
                        else
                        {
                            curLttr_New = curLttr;
                        }
                    }
                    else
                    {
                        curLttr_New = null;
                    }
                }
                else
                {
                    curLttr_New = null;
                }
            }
            else
            {
                curLttr_New = null;
            }

            return curLttr_New;
        }

        /// <summary>
        /// Writes one line segment. Order: validity guard, bounding-box rejection against ROI and
        /// clip boundaries, transform by the add matrix, then a mode-specific filter on the
        /// untransformed points. ROI mode means mRectROI holds exactly two points. In ROI mode the
        /// moved segment is also offered to the axis and compass collectors.
        /// </summary>
        public void AddValid2Ugm_Line(Layer ugmLayer, RenderMaterial ugmMaterial, Point3d start, Point3d end)
        {
            if (
                    ugmLayer != null
                    &&
                    ugmMaterial != null
                    &&
                    SupportUniversal.IsPointValid(start)
                    &&
                    SupportUniversal.IsPointValid(end)
                )
            {
                // The two endpoints are reduced to a lower-left/upper-right pair, the box form
                // that IsFlt_AddValid2Ugm tests.
                List<Point3d> ptCoords = SupportGeoSpace.GetLdRuFromPoly(new List<Point3d>() { start, end });
                List<Point3d> rect_ROI = this.mMainDraw.FilterComm.mRectROI;

                // Stack<T>.ToArray yields elements in pop order, so the innermost clip boundary
                // comes first in the array.
                ClipBdInfo[] clipBdInfos = (this.mMainDraw.Geometry as ResolverMainGeometry).mClipBdInfo_Stack.ToArray();
                if (ResolverFilterComm.IsFlt_AddValid2Ugm(ptCoords, rect_ROI, clipBdInfos, this.mMainDraw.Ps))
                {
                    return;
                }

                // One matrix is used for both endpoints; the filters below still receive the
                // original start and end together with Ps.
                Matrix3d mat = SupportUniversal.GetMat_4Add(this.mMainDraw.Ps, rect_ROI);
                Point3d moved_Start = mat * start;
                Point3d moved_End = mat * end;

                if (rect_ROI != null && rect_ROI.Count == 2)
                {
                    if (this.mMainDraw.FilterComm.IsLineFlt_ROI(start, end, this.mMainDraw.Ps, rect_ROI) == false)
                    {
                        this.mMainDraw.Serializer.AddUgmLine(ugmLayer, ugmMaterial, moved_Start, moved_End);
                    }
                }
                else
                {
                    if (this.mMainDraw.FilterComm.IsLineFlt_NotROI(start, end, this.mMainDraw.Ps, rect_ROI) == false)
                    {
                        this.mMainDraw.Serializer.AddUgmLine(ugmLayer, ugmMaterial, moved_Start, moved_End);
                    }
                }

                // Runs whether or not the line was written above; it needs ROI mode and a
                // non-empty Impx class stack, so lines outside any Impx element are never offered
                // to the axis and compass collectors.
                if (rect_ROI != null && rect_ROI.Count == 2)
                {
                    // -- Jut to select graphics for axis and compass process in Extract RO. To axis and compass, there are not resolution for them.
                    Stack<string> impRxClassName_Stack = this.mMainDraw.Impx.mRxClassName_Stack;
                    if (impRxClassName_Stack.Count > 0)
                    {
                        string impRxClassName = impRxClassName_Stack.Peek();
                        if (!ResolverFilterComm.IsAxCompScatterFlt_RxClassName4Comm_ROI(impRxClassName))
                        {
                            this.mMainDraw.AxisGrid.AddValid_AxLineSeg_Scatter(moved_Start, moved_End);
                            this.mMainDraw.CompassCollec.AddValid_CompLineSeg_Scatter(moved_Start, moved_End);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Writes one circular arc. Its box comes from a database Arc rebuilt from the geometric
        /// arc. The output arc is rebuilt from transformed start, mid and end points, so its
        /// centre, radius and angles are read back from the moved arc instead of being transformed
        /// one by one.
        /// </summary>
        public void AddValid2Ugm_Arc(Layer ugmLayer, RenderMaterial ugmMaterial, CircularArc3d geoArc)
        {
            if (
                    ugmLayer != null
                    &&
                    ugmMaterial != null
                )
            {
                Arc dbArc = SupportGeoSpace.GetDbArc_PosZ_ByGeoArc(geoArc);
                List<Point3d> ptCoords = SupportUniversal.GetLdRu_BBox(dbArc, Matrix3d.Identity);
                List<Point3d> rect_ROI = this.mMainDraw.FilterComm.mRectROI;

                ClipBdInfo[] clipBdInfos = (this.mMainDraw.Geometry as ResolverMainGeometry).mClipBdInfo_Stack.ToArray();
                if (ResolverFilterComm.IsFlt_AddValid2Ugm(ptCoords, rect_ROI, clipBdInfos, this.mMainDraw.Ps))
                {
                    return;
                }

                // Start, a point on the arc and end are taken before the transform; these three
                // points fix the arc, and the filter below tests the original start and end.
                ArcInfo arcInfo_ori = SupportGeoSpace.GetArcInfo_PosZ_ByGeoArc(geoArc);
                Point3d ori_Start = arcInfo_ori.mStart;
                Point3d ori_End = arcInfo_ori.mEnd;
                Point3d ori_ArcPoint = arcInfo_ori.mOnArc;

                Matrix3d mat = SupportUniversal.GetMat_4Add(this.mMainDraw.Ps, rect_ROI);
                // Rebuilding through three transformed points keeps the arc on the same points as
                // a transformed line would, even when the matrix is not a pure translation.
                CircularArc3d moved_GeoArc = SupportGeoSpace.GetGeoArc_PosZ_ByParamsMat(ori_Start, ori_ArcPoint, ori_End, mat);

                ArcInfo arcInfo_mv = SupportGeoSpace.GetArcInfo_PosZ_ByGeoArc(moved_GeoArc);
                double mv_StartAngle = arcInfo_mv.mStartAngle;
                double mv_EndAngle = arcInfo_mv.mEndAngle;
                Point3d mv_Start = arcInfo_mv.mStart;
                Point3d mv_End = arcInfo_mv.mEnd;

                if (rect_ROI != null && rect_ROI.Count == 2)
                {
                    if (this.mMainDraw.FilterComm.IsArcFlt_ROI(ori_Start, ori_End, this.mMainDraw.Ps, rect_ROI) == false)
                    {
                        this.mMainDraw.Serializer.AddUgmArc(ugmLayer, ugmMaterial, moved_GeoArc.Center, moved_GeoArc.Radius, mv_Start, mv_End, mv_StartAngle, mv_EndAngle);
                    }
                }
                else
                {
                    if (this.mMainDraw.FilterComm.IsArcFlt_NotROI(ori_Start, ori_End, this.mMainDraw.Ps, rect_ROI) == false)
                    {
                        this.mMainDraw.Serializer.AddUgmArc(ugmLayer, ugmMaterial, moved_GeoArc.Center, moved_GeoArc.Radius, mv_Start, mv_End, mv_StartAngle, mv_EndAngle);
                    }
                }
            }
        }

        /// <summary>
        /// Writes one circle. Its box is centre plus or minus radius with Z set to 0. The centre is
        /// transformed, and the radius is scaled by the matrix scale, e.g. radius 2 with scale 0.5
        /// gives 1. The filters test the original radius, and ROI mode also feeds the axis-label
        /// and compass circle collectors.
        /// </summary>
        public void AddValid2Ugm_Circle(Layer ugmLayer, RenderMaterial ugmMaterial, Point3d center, double radius)
        {
            if (
                    ugmLayer != null
                    &&
                    ugmMaterial != null
                    &&
                    SupportUniversal.IsPointValid(center)
                    &&
                    SupportUniversal.IsDoubleValid(radius)
                )
            {
                // Z is forced to 0 so the box is compared in the XY plane only.
                Point3d ld = new Point3d(center.X - radius, center.Y - radius, 0);
                Point3d ru = new Point3d(center.X + radius, center.Y + radius, 0);
                List<Point3d> ptCoords = new List<Point3d>() { ld, ru };
                List<Point3d> rect_ROI = this.mMainDraw.FilterComm.mRectROI;

                ClipBdInfo[] clipBdInfos = (this.mMainDraw.Geometry as ResolverMainGeometry).mClipBdInfo_Stack.ToArray();
                if (ResolverFilterComm.IsFlt_AddValid2Ugm(ptCoords, rect_ROI, clipBdInfos, this.mMainDraw.Ps))
                {
                    return;
                }

                Matrix3d mat = SupportUniversal.GetMat_4Add(this.mMainDraw.Ps, rect_ROI);
                Point3d moved_Center = mat * center;
                double moved_Radius = radius * mat.GetScale();

                if (rect_ROI != null && rect_ROI.Count == 2)
                {
                    if (this.mMainDraw.FilterComm.IsCircleFlt_ROI(radius, this.mMainDraw.Ps, rect_ROI) == false)
                    {
                        this.mMainDraw.Serializer.AddUgmCircle(ugmLayer, ugmMaterial, moved_Center, moved_Radius);
                    }
                }
                else
                {
                    if (this.mMainDraw.FilterComm.IsCircleFlt_NotROI(radius, this.mMainDraw.Ps, rect_ROI) == false)
                    {
                        this.mMainDraw.Serializer.AddUgmCircle(ugmLayer, ugmMaterial, moved_Center, moved_Radius);
                    }
                }

                if (rect_ROI != null && rect_ROI.Count == 2)
                {
                    // -- Jut to select graphics for axis and compass process in Extract RO. To axis and compass, there are not resolution for them.
                    Stack<string> impRxClassName_Stack = this.mMainDraw.Impx.mRxClassName_Stack;
                    if (impRxClassName_Stack.Count > 0)
                    {
                        string impRxClassName = impRxClassName_Stack.Peek();
                        if (!ResolverFilterComm.IsAxCompScatterFlt_RxClassName4Comm_ROI(impRxClassName))
                        {
                            this.mMainDraw.AxisGrid.AddValid_AxLabelCircle_Scatter(moved_Center, moved_Radius);
                            this.mMainDraw.CompassCollec.AddValid_CompCircle_Scatter(moved_Center, moved_Radius);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Writes one text. The box is the text's own lower-left and upper-right corners. The moved
        /// text info supplies position, height, width and rotation for output. The filters use the
        /// original content and height, and only the non-ROI filter also receives the Impx
        /// class-name stack.
        /// </summary>
        public void AddValid2Ugm_Text(Layer ugmLayer, RenderMaterial ugmMaterial, string font, TextInfo textInfo)
        {
            if (
                    ugmLayer != null
                    &&
                    ugmMaterial != null
                )
            {
                List<Point3d> ptCoords = new List<Point3d>() { textInfo.mLd, textInfo.mRu };
                List<Point3d> rect_ROI = this.mMainDraw.FilterComm.mRectROI;

                ClipBdInfo[] clipBdInfos = (this.mMainDraw.Geometry as ResolverMainGeometry).mClipBdInfo_Stack.ToArray();
                if (ResolverFilterComm.IsFlt_AddValid2Ugm(ptCoords, rect_ROI, clipBdInfos, this.mMainDraw.Ps))
                {
                    return;
                }

                Stack<string> impRxClassName_Stack = this.mMainDraw.Impx.mRxClassName_Stack;

                Matrix3d mat = SupportUniversal.GetMat_4Add(this.mMainDraw.Ps, rect_ROI);

                // The width factor is passed as 1.0, so only the stored width and height and the
                // matrix decide the moved size.
                TextInfo moved_TextInfo = SupportGeoSpace.GetTextInfo_PosZ_ByParamsMat(textInfo.mLd, textInfo.mDir, 1.0, textInfo.mWidth, textInfo.mHeight, textInfo.mContent, mat);
                string msg = textInfo.mContent;
                double size = textInfo.mHeight;
                Point3d moved_Ld = moved_TextInfo.mLd;
                Point3d moved_Ru = moved_TextInfo.mRu;
                double moved_Width = moved_TextInfo.mWidth;
                double moved_Height = moved_TextInfo.mHeight;
                double moved_RotAngle = moved_TextInfo.mRotAngle;

                if (rect_ROI != null && rect_ROI.Count == 2)
                {
                    if (this.mMainDraw.FilterComm.IsTextFlt_ROI(msg, size, this.mMainDraw.Ps, rect_ROI) == false)
                    {
                        this.mMainDraw.Serializer.AddUgmText(ugmLayer, ugmMaterial, msg, font, moved_Ld, moved_Height, moved_Width, moved_RotAngle);
                    }
                }
                else
                {
                    if (this.mMainDraw.FilterComm.IsTextFlt_NotROI(msg, size, impRxClassName_Stack, this.mMainDraw.Ps, rect_ROI) == false)
                    {
                        this.mMainDraw.Serializer.AddUgmText(ugmLayer, ugmMaterial, msg, font, moved_Ld, moved_Height, moved_Width, moved_RotAngle);
                    }
                }

                // Unlike the line and circle methods, this reuses the stack fetched above; the
                // same ROI mode and class-name filter gate the scatter feed.
                if (rect_ROI != null && rect_ROI.Count == 2)
                {
                    // -- Jut to select graphics for axis and compass process in Extract RO. To axis and compass, there are not resolution for them.
                    if (impRxClassName_Stack.Count > 0)
                    {
                        string impRxClassName = impRxClassName_Stack.Peek();
                        if (!ResolverFilterComm.IsAxCompScatterFlt_RxClassName4Comm_ROI(impRxClassName))
                        {
                            this.mMainDraw.AxisGrid.AddValid_AxLabelText_Scatter(moved_Ld, moved_Ru, msg, moved_Height);
                            // The axis collector receives both moved corners, the compass
                            // collector only the lower-left corner, each with the moved height.
                            this.mMainDraw.CompassCollec.AddValid_CompText_Scatter(moved_Ld, msg, moved_Height);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Writes one elliptical arc. Its box comes from a database Ellipse rebuilt from the
        /// geometric arc. The arc is transformed as a whole, and centre, axis lengths, tilt and
        /// angles are read from the moved result. The ROI filter tests the original start and end
        /// points.
        /// </summary>
        public void AddValid2Ugm_EllipticalArc(Layer ugmLayer, RenderMaterial ugmMaterial, EllipticalArc3d geoElArc)
        {
            if (
                    ugmLayer != null
                    &&
                    ugmMaterial != null
                )
            {
                Ellipse dbEllipse = SupportGeoSpace.GetDbEllipse_PosZ_ByGeoElArc(geoElArc);
                List<Point3d> ptCoords = SupportUniversal.GetLdRu_BBox(dbEllipse, Matrix3d.Identity);
                List<Point3d> rect_ROI = this.mMainDraw.FilterComm.mRectROI;

                ClipBdInfo[] clipBdInfos = (this.mMainDraw.Geometry as ResolverMainGeometry).mClipBdInfo_Stack.ToArray();
                if (ResolverFilterComm.IsFlt_AddValid2Ugm(ptCoords, rect_ROI, clipBdInfos, this.mMainDraw.Ps))
                {
                    return;
                }

                Matrix3d mat = SupportUniversal.GetMat_4Add(this.mMainDraw.Ps, rect_ROI);
                EllipticalArc3d moved_GeoElArc = SupportGeoSpace.GetGeoElArc_ByGeoElArcMat(geoElArc, mat);
                ElArcInfo moved_ElipArcInfo = SupportGeoSpace.GetElArcInfo_PosZ_ByGeoElArc(moved_GeoElArc);
                Point3d start = geoElArc.StartPoint;
                Point3d end = geoElArc.EndPoint;

                Point3d mv_Center = moved_ElipArcInfo.mCenter;
                // ToArray copies the axis lengths into the array form that AddUgmEllipse takes.
                double[] mv_AxesLength = moved_ElipArcInfo.mAxesLength.ToArray();
                double mv_startAngle = moved_ElipArcInfo.mStartAngle; 
                double mv_endAngle = moved_ElipArcInfo.mEndAngle;
                double mv_TiltAngle = moved_ElipArcInfo.mTiltAngle;

                if (rect_ROI != null && rect_ROI.Count == 2)
                {
                    if (this.mMainDraw.FilterComm.IsElArcFlt_ROI(start, end, this.mMainDraw.Ps, rect_ROI) == false)
                    {
                        this.mMainDraw.Serializer.AddUgmEllipse(ugmLayer, ugmMaterial, mv_Center, mv_AxesLength, mv_TiltAngle, mv_startAngle, mv_endAngle);
                    }
                }
                else
                {
                    // The non-ROI filter takes no arguments, so its answer cannot depend on this
                    // arc.
                    if (this.mMainDraw.FilterComm.IsElArcFlt_NotROI() == false)
                    {
                        this.mMainDraw.Serializer.AddUgmEllipse(ugmLayer, ugmMaterial, mv_Center, mv_AxesLength, mv_TiltAngle, mv_startAngle, mv_endAngle);
                    }
                }
            }
        }

        /// <summary>
        /// Records a paper-space viewport, only at the Ps_Vp stage and only for viewport numbers
        /// above 1. It stores the viewport's paper-space corners, the paper-to-model matrix and the
        /// same corners carried into model coordinates, so later geometry can be mapped through the
        /// viewport.
        /// </summary>
        public void AddVpPs(Gssoft.Gscad.DatabaseServices.Viewport vp, Matrix3d worldToModelTransform)
        {
            if (this.mMainDraw.Ps.mSpaceStage == SpaceStage.Ps_Vp && vp.Number > 1)
            {
                try
                {
                    // The rectangle is the axis-aligned box of the viewport's geometric extents,
                    // closed with four vertices.
                    Extents3d ext = vp.GeometricExtents;
                    Gssoft.Gscad.DatabaseServices.Polyline plineInWld = new Gssoft.Gscad.DatabaseServices.Polyline(4);
                    plineInWld.AddVertexAt(0, new Point2d(ext.MinPoint.X, ext.MinPoint.Y), 0, 0, 0);
                    plineInWld.AddVertexAt(1, new Point2d(ext.MaxPoint.X, ext.MinPoint.Y), 0, 0, 0);
                    plineInWld.AddVertexAt(2, new Point2d(ext.MaxPoint.X, ext.MaxPoint.Y), 0, 0, 0);
                    plineInWld.AddVertexAt(3, new Point2d(ext.MinPoint.X, ext.MaxPoint.Y), 0, 0, 0);
                    plineInWld.Closed = true;
                    Point3d viewCenter = new Point3d(vp.ViewCenter.X, vp.ViewCenter.Y, 0);
                    // Matrix products apply right to left: project onto the view plane, rotate by
                    // the twist angle, scale by CustomScale about the view centre, then move the
                    // view centre onto the viewport centre. The result maps model view coordinates
                    // to paper space.
                    Matrix3d matrix = Matrix3d.Displacement(new Vector3d(vp.CenterPoint.X - viewCenter.X, vp.CenterPoint.Y - viewCenter.Y, 0)) *
                        Matrix3d.Scaling(vp.CustomScale, viewCenter) *
                        Matrix3d.Rotation(vp.TwistAngle, Vector3d.ZAxis, Point3d.Origin) *
                        Matrix3d.WorldToPlane(new Plane(vp.ViewTarget, vp.ViewDirection));
                    // generate picking box
                    List<Point3d> newVertices = new List<Point3d>();
                    for (int i = 0; i < plineInWld.NumberOfVertices; i++)
                    {
                        // These corners are read before the transform, so newVertices keep the
                        // paper-space rectangle.
                        newVertices.Add(plineInWld.GetPoint3dAt(i));
                    }
                    // Inverting the view matrix maps paper back to model, and
                    // worldToModelTransform is then applied to that result.
                    Matrix3d inverseMat = worldToModelTransform * matrix.Inverse();
                    plineInWld.TransformBy(inverseMat);
                    List<Point3d> transformedLocalVertices = new List<Point3d>();
                    for (int i = 0; i < plineInWld.NumberOfVertices; i++)
                    {
                        transformedLocalVertices.Add(plineInWld.GetPoint3dAt(i));
                    }

                    this.mMainDraw.Ps.AddVp(newVertices, inverseMat, transformedLocalVertices);
                }
                catch (System.Exception)
                {
                }
            }
        }

        /// <summary>
        /// Writes each boundary loop of a hatch as a filled solid, only in ROI mode. The layer is
        /// named with the hatch pattern and the material comes from the current traits. Every loop
        /// is tested by its own extents, so one hatch can be written partly.
        /// </summary>
        public void AddValid2Ugm_Hatch(Hatch hatch, Matrix3d modelToWorldTransform)
        {
            string patternName = hatch.PatternName;
            Layer ugmLayer = GetUgmLayer(patternName);
            RenderMaterial ugmMaterial = GetUgmMaterial();

            if (ugmLayer != null && ugmMaterial != null)
            {
                List<Point3d> rectRoi = this.mMainDraw.FilterComm.mRectROI;
                if (rectRoi != null && rectRoi.Count == 2)
                {
                    List<List<Point3d>> verticess_Trans_Loops = ResolverHatch.ResolveHatch4Get_VerticesTrans_Loops(new Entity2Matrix(hatch, modelToWorldTransform));

                    for (int i = 0; i < verticess_Trans_Loops.Count; i++)
                    {
                        if (verticess_Trans_Loops[i].Count > 0)
                        {
                            // The extents start from the first vertex so the box is never empty;
                            // adding that vertex again in the loop does not change it.
                            Extents3d ext = new Extents3d(verticess_Trans_Loops[i][0], verticess_Trans_Loops[i][0]);
                            for (int j = 0; j < verticess_Trans_Loops[i].Count; j++)
                            {
                                ext.AddPoint(verticess_Trans_Loops[i][j]);
                            }
                            List<Point3d> ptCoords = new List<Point3d>() { ext.MinPoint, ext.MaxPoint };
                            // The clip snapshot is taken inside the loop, so each loop is tested
                            // against the boundaries current at that moment.
                            ClipBdInfo[] clipBdInfos = (this.mMainDraw.Geometry as ResolverMainGeometry).mClipBdInfo_Stack.ToArray();
                            // Skips only this loop; later loops of the same hatch are still
                            // tested and written.
                            if (ResolverFilterComm.IsFlt_AddValid2Ugm(ptCoords, rectRoi, clipBdInfos, this.mMainDraw.Ps))
                            {
                                continue;
                            }

                            AddValid2Ugm_SolidHatchByVertices(ugmLayer, ugmMaterial, verticess_Trans_Loops[i], patternName);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Defers a Solid instead of writing it: in ROI mode it is filed under the layer name built
        /// with pattern "SOLID", so solids on the same layer can be merged later. The output layer
        /// is not created here, and the traits material is not kept.
        /// </summary>
        public void ClassifySolid4Merge_ByLayerNameNew(Solid solid, Matrix3d modelToWorldTransform)
        {
            List<Point3d> rectRoi = this.mMainDraw.FilterComm.mRectROI;
            if (rectRoi != null && rectRoi.Count == 2)
            {
                string layerNameNew = GetLayerNameNew("SOLID");
                if (layerNameNew != null)
                {
                    if (this.mLayerNameNew2Solids4Merge_Map.ContainsKey(layerNameNew) == false)
                    {
                        // The first solid for a name creates its list; later ones are appended in
                        // walk order.
                        this.mLayerNameNew2Solids4Merge_Map.Add(layerNameNew, new List<Entity2Matrix>());
                    }
                    this.mLayerNameNew2Solids4Merge_Map[layerNameNew].Add(new Entity2Matrix(solid, modelToWorldTransform));
                }
            }
        }

        /// <summary>
        /// Emits the deferred solids in ROI mode. Each layer group is merged into loops, its layer
        /// is fetched or created, and every loop is written with the default material and pattern
        /// "SOLID".
        /// </summary>
        public void AddValid2Ugm_SolidMerged()
        {
            List<Point3d> rectRoi = this.mMainDraw.FilterComm.mRectROI;
            if (rectRoi != null && rectRoi.Count == 2)
            {
                foreach (KeyValuePair<string, List<Entity2Matrix>> item in this.mLayerNameNew2Solids4Merge_Map)
                {
                    Layer ugmLayer = GetUgmLayer_ByLayerNameNew(item.Key);
                    RenderMaterial ugmMaterial = GetUgmMaterialByDefault();

                    if (ugmLayer != null && ugmMaterial != null)
                    {
                        List<List<Point3d>> verticess_Trans_Loops = ResolverSolid.MergeSolids4Get_VerticesTrans_Loops(item.Value);

                        for (int i = 0; i < verticess_Trans_Loops.Count; i++)
                        {
                            AddValid2Ugm_SolidHatchByVertices(ugmLayer, ugmMaterial, verticess_Trans_Loops[i], "SOLID");
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Length is the sum of XY distances between consecutive vertices, ignoring Z. The closing
        /// edge counts only if the loop repeats its first point. Example: (0,0),(1,0),(1,1),(0,1)
        /// gives 3, and appending (0,0) gives 4. A loop of 0 or 1 vertex gives 0.
        /// </summary>
        private void AddValid2Ugm_SolidHatchByVertices(Layer ugmLayer, RenderMaterial ugmMaterial, List<Point3d> vertices_Loop, string pattern)
        {
            if (ugmLayer != null && ugmMaterial != null)
            {
                // -- get loop length
                double length = 0.0;
                for (int k = 0; k < vertices_Loop.Count - 1; k++)
                {
                    Point3d vtx = new Point3d(vertices_Loop[k].X, vertices_Loop[k].Y, 0);
                    Point3d vtxNext = new Point3d(vertices_Loop[k + 1].X, vertices_Loop[k + 1].Y, 0);
                    length += vtx.DistanceTo(vtxNext);
                }

                this.mMainDraw.Serializer.AddUgmSolid(ugmLayer, ugmMaterial, vertices_Loop, length, pattern);
            }
        }

        /// <summary>
        /// Only in ROI mode, the axis sets collected by AxisGrid are passed to the serializer
        /// together with the given vector.
        /// </summary>
        public void AddValid2Ugm_Axes(Vector3d vec)
        {
            List<Point3d> rectRoi = this.mMainDraw.FilterComm.mRectROI; 
            if (rectRoi != null && rectRoi.Count == 2)
            {
                this.mMainDraw.Serializer.AddUgmAxSetsPar_Dupli(this.mMainDraw.AxisGrid.mAxSetsPar_Resolved4Ugm_Dupli, vec);
            }
        }

        /// <summary>
        /// Always writes one compass record. In ROI mode the angle comes from the compass
        /// collector, otherwise the fixed value 361.0 is passed.
        /// </summary>
        public void AddValid2Ugm_Compass()
        {
            List<Point3d> rectRoi = this.mMainDraw.FilterComm.mRectROI;
            if (rectRoi != null && rectRoi.Count == 2)
            {
                double angle = this.mMainDraw.CompassCollec.GetOnlyCompDirAngle();
                this.mMainDraw.Serializer.AddUgmCompass(angle);
            }
            else
            {
                double angle = 361.0;
                this.mMainDraw.Serializer.AddUgmCompass(angle);
            }
        }

        /// <summary>
        /// Opens output components, only in ROI mode. A tangent value with an axis class name opens
        /// a Note component. A tangent value that is not tangent text opens a FirstImpx component.
        /// A block table record with no nested references or Impx entities opens a LastBlockRef
        /// component. Each component is keyed by the value's Id string.
        /// </summary>
        public void StartComponent(Drawable value)
        {
            List<Point3d> rectRoi = this.mMainDraw.FilterComm.mRectROI;
            if (rectRoi != null && rectRoi.Count == 2)
            {
                BlockTableRecord btr = value as BlockTableRecord;

                // addCompNote
                if (ResolverImpx.IsTangent(value))
                {
                    if(ResolverImpx.GetAxisRxClassName_Tangent(value) != null)
                    {
                        this.mMainDraw.Serializer.StartComponentClass(ComponentClass.Note, value.Id.ToString());
                    }
                    else if (ResolverImpx.IfImpxIsTangentText(value) == false)
                    {
                        this.mMainDraw.Serializer.StartComponentClass(ComponentClass.FirstImpx, value.Id.ToString());
                    }
                }

                // -- addCompLastLayoutOrBlkRef
                if (btr != null && IsLastBtr2AddComponents(btr))
                {
                    this.mMainDraw.Serializer.StartComponentClass(ComponentClass.LastBlockRef, value.Id.ToString());
                }
            }
        }

        /// <summary>
        /// A record counts as last when none of its entities is a BlockReference, MLeader,
        /// Dimension or Leader. It must also hold no entity, proxy or not, whose class name
        /// contains "TDb" or "IcDb", except IcDbMText and IcDbText. The scan stops at the first
        /// such entity, and an empty record returns true.
        /// </summary>
        private bool IsLastBtr2AddComponents(BlockTableRecord btr)
        {
            bool IsLastBtr2AddComponents = true;
            using (Transaction transaction = this.mMainDraw.Context.Database.TransactionManager.StartTransaction())
            {
                foreach (ObjectId id in btr)
                {
                    if (id != ObjectId.Null)
                    {
                        // Erased objects are not opened, per the false argument.
                        Entity entity = transaction.GetObject(id, OpenMode.ForRead, false) as Entity;
                        BlockReference blockReference = entity as BlockReference;
                        MLeader mLeader = entity as MLeader;
                        Leader leader = entity as Leader;
                        Dimension dimension = entity as Dimension;
                        if (blockReference != null || mLeader != null || dimension != null || leader != null)
                        {
                            IsLastBtr2AddComponents  = false;
                            break;
                        }

                        // Both the runtime class name and, for proxies, the original class name
                        // are checked, so Impx-style entities are recognised whether or not their
                        // class is loaded.
                        RXClass rXClass = entity.GetRXClass();
                        ProxyEntity proxyEntity = entity as ProxyEntity;
                        if (
                                rXClass != null
                                &&
                                (rXClass.Name.Contains("TDb") || rXClass.Name.Contains("IcDb"))
                                &&
                                rXClass.Name != "IcDbMText" && rXClass.Name != "IcDbText")
                        {
                            IsLastBtr2AddComponents  = false;
                            break;
                        }
                        if (
                            proxyEntity != null
                            &&
                            (proxyEntity.OriginalClassName.Contains("TDb") || proxyEntity.OriginalClassName.Contains("IcDb"))
                            &&
                            proxyEntity.OriginalClassName != "IcDbMText" && proxyEntity.OriginalClassName != "IcDbText")
                        {
                            IsLastBtr2AddComponents  = false;
                            break;
                        }
                    }
                }

                transaction.Commit();
            }

            return IsLastBtr2AddComponents;
        }

        /// <summary>
        /// In ROI mode, closes the component keyed by the same Id string that StartComponent used;
        /// it is called for every value, whether or not a component was opened for it.
        /// </summary>
        public void EndComponent(Drawable value)
        {
            List<Point3d> rectRoi = this.mMainDraw.FilterComm.mRectROI;
            if (rectRoi != null && rectRoi.Count == 2)
            {
                this.mMainDraw.Serializer.EndComponentClass(value.Id.ToString());
            }
        }
    }
}
