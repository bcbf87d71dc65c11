/*
 * Wraps one UGM object, fills it from CAD geometry, and can group added items into components.
 * Each geometry Add method turns Point3d values into [X, Y, Z] arrays and passes them with a layer
 * and material to the UGM. While a component is open, each non-null result is also kept in a
 * member list. StartComponentClass opens a component only when none is open, and EndComponentClass
 * with the same id hands the members to the UGM by class and then resets the state. The
 * auto-recognition methods then scan the UGM graph's vertices and set layer tags from name
 * patterns, element ratios and room-text counts.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.Colors;
using Dwg2Ugm.Src.Log;
using Dwg2Ugm.Src.Comm;
using Dwg2Ugm.Src.UgmSdk;
using Dwg2Ugm.Src.Support;

namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    public class ResolverSerializerCs
    {
        /// <summary>
        /// The UGM object that every Add, tagging and save call works on. It can be swapped through
        /// UgmSerializer.
        /// </summary>
        private UGM mUgmSerializer;
        /// <summary>
        /// Id of the open component, or null when none is open. EndComponentClass closes a
        /// component only when its argument equals this value.
        /// </summary>
        private string mCurCompoId;
        /// <summary>
        /// Members gathered for the open component. It is null while no component is open, and the
        /// Add methods skip collecting in that case.
        /// </summary>
        private List<UModel> mComponents;

        /// <summary>
        /// Class of the open component. None means that Add results go only to the UGM and are not
        /// collected.
        /// </summary>
        private ComponentClass mCompoClass = ComponentClass.None;

        /// <summary>
        /// 构造函数
        /// </summary>
        public ResolverSerializerCs()
        {
            ///（1）.实例
            try
            {
                // Writes a start and a success entry to the shared log around the setup. If
                // anything throws, the catch logs it and does not rethrow, so the object is still
                // built with whatever fields were already set.
                UniversalLogGenerator.AppendContents2LogFile4Share(
                    GlobalFixedConfig.mAppLog_FilePath,
                    new List<string> {
    string.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
    string.Format("$$$$$$$$ Construct UGM Serializer Start!")
                    });

                //// 实例化一个 UGM 序列化器
                mUgmSerializer = new UGM();
                //// 初始化零件类型
                mCompoClass = ComponentClass.None;
                //// 初始化当前的零件标识
                mCurCompoId = null;
                //// 初始化零件成员
                mComponents = null;

                UniversalLogGenerator.AppendContents2LogFile4Share(
                    GlobalFixedConfig.mAppLog_FilePath,
                    new List<string> {
    string.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
    string.Format("$$$$$$$$ Construct UGM Serializer Success!")
                    });
            }
            catch (Exception e)
            {
                // Logs the stack trace and message of the failure. The constructor then returns
                // normally.
                UniversalLogGenerator.AppendContents2LogFile4Share(
                    GlobalFixedConfig.mAppLog_FilePath,
                    new List<string> {
    string.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
    string.Format("$$$$$$$$ Construct UGM Serializer Fail:\nStackTrace:{0}\nMessage:{1}\n", e.StackTrace, e.Message)
                    });
            }
        }
        /// <summary>
        /// The setter replaces the target UGM but leaves the component state (class, id, member
        /// list) unchanged.
        /// </summary>
        public UGM UgmSerializer
        {
            get
            {
                return mUgmSerializer;
            }
            set
            {
                mUgmSerializer = value;
            }
        }
        /// <summary>
        /// The setter changes the class directly, without the checks in StartComponentClass.
        /// Setting it to None stops collection even though mComponents stays allocated.
        /// </summary>
        public ComponentClass CompoClass
        {
            get
            {
                return mCompoClass;
            }
            set
            {
                mCompoClass = value;
            }
        }

        /// <summary>
        /// 保存UGM 数据到 JSON 文件
        /// </summary>
        /// <param name="ugmJson_FilePath">文件路径</param>
        public void SaveUGM(string ugmJson_FilePath)
        {
            // Delegates straight to the UGM. What gets written is whatever has been added up to
            // this call.
            mUgmSerializer.SaveUgm(ugmJson_FilePath);
        }

        ////--------------------------------------------------------------------------------------------------

        /// <summary>
        /// 将三维点对象转换为 double 数组
        /// </summary>
        /// <param name="point">点三维对象</param>
        /// <returns>返回数组</returns>
        public double[] ToArr(Point3d point)
        {
            // Copies the coordinates in X, Y, Z order. For example, (1, 2, 3) becomes [1, 2, 3].
            double[] arr = new double[3];
            arr[0] = point.X;
            arr[1] = point.Y;
            arr[2] = point.Z;
            return arr;
        }

        /// <summary>
        /// 向 图层序列号器 成员 交付数据 添加 单个 图层的 特定格式数据
        /// </summary>
        /// <param name="layerName">图层名字</param>
        /// <returns>返回添加成功 单个 图层的 特定格式数据</returns>
        public Layer AddUgmLayer(string layerName)
        {
            // The other two arguments are fixed strings. AutoRecog4SetUgmLayerBcTag_Archi later
            // retags only layers whose bcTag is "None".
            return mUgmSerializer.AddLayer(layerName, "undetermined", "None");
        }
        /// <summary>
        /// 向 材质序列号器 成员 交付数据 添加 单个 材质的 特定格式数据
        /// </summary>
        /// <param name="color">颜色对象</param>
        /// <returns>返回添加成功 单个 材质的 特定格式数据</returns>
        public RenderMaterial AddUgmMaterial(EntityColor color, Transparency transparency, LineWeight lineWeight, LinetypeTableRecord linetype)
        {
            // From the color, only its ACI index is used. The line weight is passed as its integer
            // enum value, and a null linetype gives an empty name.
            return mUgmSerializer.AddMaterial(
                color.ColorIndex, 0, (int)lineWeight, linetype == null ? string.Empty : linetype.Name);
        }
        /// <summary>
        /// 向 线对象 序列号器 成员 交付数据 添加 单个 线对象 的 特定格式数据
        /// </summary>
        /// <param name="ugmLayer">图层</param>
        /// <param name="ugmMaterial">材质</param>
        /// <param name="start">开始端点</param>
        /// <param name="end">结束端点</param>
        /// <returns>返回添加成功 单个 线对象 的 特定格式数据</returns>
        public Src.UgmSdk.Line AddUgmLine(Layer ugmLayer, RenderMaterial ugmMaterial, Point3d start, Point3d end)
        {
            // The line always goes into the UGM first; collecting it into a component is an extra
            // step.
            Src.UgmSdk.Line curLine =
                mUgmSerializer.AddLine(ugmLayer, ugmMaterial, ToArr(start), ToArr(end));

            // An item is collected only when a component is open, its list exists and the UGM
            // returned a non-null item. Each Add method below uses the same three-part test.
            if (mCompoClass != ComponentClass.None && mComponents != null && curLine != null)
            {
                mComponents.Add(curLine);
            }

            return curLine;
        }
        /// <summary>
        /// 向 圆弧对象 序列号器 成员 交付数据 添加 单个 圆弧对象 的 特定格式数据
        /// </summary>
        /// <param name="ugmLayer">图层</param>
        /// <param name="ugmMaterial">材质</param>
        /// <param name="center">圆心点</param>
        /// <param name="radius">半径长</param>
        /// <param name="start">开始端点</param>
        /// <param name="end">结束端点</param>
        /// <param name="startAngle">开始角度</param>
        /// <param name="endAngle">结束角度</param>
        /// <returns>返回添加成功 单个 圆弧对象 的 特定格式数据</returns>
        public Src.UgmSdk.Arc AddUgmArc(Layer ugmLayer, RenderMaterial ugmMaterial, Point3d center, double radius, Point3d start, Point3d end, double startAngle, double endAngle)
        {
            // Center, start and end are converted to arrays. Radius and angles are passed through
            // unchanged.
            Src.UgmSdk.Arc curArc =
                mUgmSerializer.AddArc(ugmLayer, ugmMaterial, ToArr(center), radius, ToArr(start), ToArr(end), startAngle, endAngle);

            // The arc joins the open component under the same condition as lines.
            if (mCompoClass != ComponentClass.None && mComponents != null && curArc != null)
            {
                mComponents.Add(curArc);
            }

            return curArc;
        }
        /// <summary>
        /// 向 椭圆对象 序列号器 成员 交付数据 添加 单个 椭圆对象 的 特定格式数据
        /// </summary>
        /// <param name="ugmLayer">图层</param>
        /// <param name="ugmMaterial">材质</param>
        /// <param name="center">中心点</param>
        /// <param name="axesLength">长轴半径，短轴半径</param>
        /// <param name="angle">旋转角度</param>
        /// <param name="startAngle">开始角度</param>
        /// <param name="endAngle">结束角度</param>
        /// <returns>返回添加成功 单个 椭圆对象 的 特定格式数据</returns>
        public Src.UgmSdk.Ellipse AddUgmEllipse(Layer ugmLayer, RenderMaterial ugmMaterial, Point3d center, double[] axesLength, double angle, double startAngle, double endAngle)
        {
            // axesLength goes through as given. Its length and order are whatever the caller
            // supplies.
            Src.UgmSdk.Ellipse cruEllipse =
                mUgmSerializer.AddEllipse(ugmLayer, ugmMaterial, ToArr(center), axesLength, angle, startAngle, endAngle);

            // The ellipse joins the open component under the same condition.
            if (mCompoClass != ComponentClass.None && mComponents != null && cruEllipse != null)
            {
                mComponents.Add(cruEllipse);
            }

            return cruEllipse;
        }
        /// <summary>
        /// 向 圆对象 序列号器 成员 交付数据 添加 单个 圆对象 的 特定格式数据
        /// </summary>
        /// <param name="ugmLayer">图层</param>
        /// <param name="ugmMaterial">材质</param>
        /// <param name="center">中心点</param>
        /// <param name="radius">半径</param>
        /// <returns>返回添加成功 单个 圆对象 的 特定格式数据</returns>
        public Src.UgmSdk.Circle AddUgmCircle(Layer ugmLayer, RenderMaterial ugmMaterial, Point3d center, double radius)
        {
            // A circle needs only a center and a radius.
            Src.UgmSdk.Circle cruCircle =
                mUgmSerializer.AddCircle(ugmLayer, ugmMaterial, ToArr(center), radius);

            // The circle joins the open component under the same condition.
            if (mCompoClass != ComponentClass.None && mComponents != null && cruCircle != null)
            {
                mComponents.Add(cruCircle);
            }

            return cruCircle;
        }

        /// <summary>
        /// 向 多段线序列号器 成员 交付数据 添加 单个 多段线的 特定格式数据
        /// </summary>
        /// <param name="ugmLayer">图层</param>
        /// <param name="ugmMaterial">材质</param>
        /// <param name="vertices">点对象列表</param>
        /// <returns>返回添加成功 单个 多段线的 特定格式数据</returns>
        public Src.UgmSdk.Polyline AddUgmPolyline(Layer ugmLayer, RenderMaterial ugmMaterial, List<Point3d> vertices)
        {
            // Converts the vertices in order. An empty list yields an empty array list for the
            // UGM.
            List<double[]> vertices_arr = new List<double[]>();
            foreach (Point3d point in vertices)
            {
                vertices_arr.Add(ToArr(point));
            }

            // Polylines join an open component, like lines, arcs, circles, texts
            // and solids.
            Src.UgmSdk.Polyline cruPolyline =
                mUgmSerializer.AddPolyline(ugmLayer, ugmMaterial, vertices_arr);

            if (mCompoClass != ComponentClass.None && mComponents != null && cruPolyline != null)
            {
                mComponents.Add(cruPolyline);
            }

            return cruPolyline;
        }

        /// <summary>
        /// 向 文本图形对象 序列号器 成员 交付数据 添加 单个 文本图形对象 的 特定格式数据
        /// </summary>
        /// <param name="ugmLayer">图层</param>
        /// <param name="ugmMaterial">材质</param>
        /// <param name="content">内容 文本 多行文本 属性 数据</param>
        /// <param name="font">字符样式字体字形</param>
        /// <param name="insert">插入基点</param> 
        /// <param name="height">高度</param>
        /// <param name="width">宽度</param>
        /// <param name="rotation">旋转角度</param>
        /// <returns>返回添加成功 单个 文本图形对象 的 特定格式数据</returns>
        public Text AddUgmText(Layer ugmLayer, RenderMaterial ugmMaterial,
            string content, string font, Point3d insert,
                                  double height, double width, double rotation)
        {
            // Content, font, height, width and rotation pass through unchanged; only the insertion
            // point is converted.
            Text cruText =
                mUgmSerializer.AddText(ugmLayer, ugmMaterial,
                                        content, font, ToArr(insert),
                                          height, width, rotation);
            
            // The text joins the open component under the same condition.
            if (mCompoClass != ComponentClass.None && mComponents != null && cruText != null)
            {
                mComponents.Add(cruText);
            }

            return cruText;
        }

        /// <summary>
        /// 轴标集合的主要函数
        /// </summary>
        /// <param name="axSetsPar_Dupli">轴标集合对象</param>
        /// <param name="vec">向量对象</param>
        public void AddUgmAxSetsPar_Dupli(List<ResolverAxisSetPar> axSetsPar_Dupli, Vector3d vec)
        {
            // Does nothing unless there are exactly two axis sets. Within them, only sets with
            // mResolveSuccess add grids, one grid per label entry.
            if (axSetsPar_Dupli.Count == 2)
            {
                for (int i = 0; i < axSetsPar_Dupli.Count; i++)
                {
                    if (axSetsPar_Dupli[i].mResolveSuccess)
                    {
                        AxisDir axDir = axSetsPar_Dupli[i].mAxDir;

                        for (int j = 0; j < axSetsPar_Dupli[i].mAxLabelFlt2AxParLine_List.Count; j++)
                        {
                            // Item2 is the label's position number before the offset is applied.
                            double axTextPos_Num =
                                axSetsPar_Dupli[i].mAxLabelFlt2AxParLine_List[j].Item2;

                            // Stays 0 for any axis direction other than Par2X or Par2Y.
                            double axTextPos_UnKnown = 0d;
                            // Par2X sets are shifted by vec.Y, and Par2Y sets by vec.X. For
                            // example, Item2 = 1000 with vec = (50, 20, 0) gives 1020 for Par2X
                            // and 1050 for Par2Y.
                            if (axDir == AxisDir.Par2X)
                            {
                                axTextPos_UnKnown =
                                    axTextPos_Num + vec.Y;
                            }
                            else if(axDir == AxisDir.Par2Y)
                            {
                                axTextPos_UnKnown =
                                    axTextPos_Num + vec.X;
                            }

                            // Passes the label's mIndex, the direction as its int value and the
                            // shifted position. The grid is never added to an open component.
                            Src.UgmSdk.AxisGrid curPolyline =
                                mUgmSerializer.AddAxisGrid(
                                    axSetsPar_Dupli[i].mAxLabelFlt2AxParLine_List[j].Item1.mIndex,
                                        (int)axDir,
                                            axTextPos_UnKnown);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// 向 材质序列号器 成员 交付数据 添加 单个 材质的 特定格式数据：设计值数据
        /// </summary>
        /// <param name="content">内容 文本 多行文本 属性 数据</param>
        /// <returns>返回添加成功 单个 材质的 特定格式数据：设计值数据</returns>
        public DesignValue AddUgmDesignValue(string content)
        {
            // Design values go straight to the UGM and are never collected into a component.
            DesignValue curDesignValue = mUgmSerializer.AddDesignValue(content);
            
            return curDesignValue;
        }

        /// <summary>
        /// 向 材质序列号器 成员 交付数据 添加 单个 材质的 特定格式数据：是否虛線
        /// </summary>
        /// <param name="isDottedLine">材质序列号器 成员 交付数据 添加 单个 材质的 特定格式数据：是否虛線</param>
        public void IsUgmStructureDottedLine(bool isDottedLine)
        {
            // Passes the flag to the UGM unchanged.
            mUgmSerializer.Is_StructureDottedLine(isDottedLine);
        }

        /// <summary>
        /// 向 材质序列号器 成员 交付数据 添加 单个 材质的 特定格式数据：指北针
        /// </summary>
        /// <param name="compassDirAngle">材质序列号器 成员 交付数据 添加 单个 材质的 特定格式数据：指北针</param>
        public void AddUgmCompass(double compassDirAngle)
        {
            // Passes the angle to the UGM unchanged.
            mUgmSerializer.AddCompass(compassDirAngle);
        }

        /// <summary>
        /// 向 形状实体序列号器 成员 交付数据 添加 单个 形状实体的 特定格式数据
        /// </summary>
        /// <param name="ugmLayer">图层</param>
        /// <param name="ugmMaterial">材质</param>
        /// <param name="vertices">形状端点s集合</param>
        /// <param name="contourLength">轮廓长度</param>
        /// <param name="pattern">图案类型</param>
        /// <returns>返回某个 形状实体序列号器 成员 交付数据 添加 单个 形状实体的 特定格式数据</returns>
        public Src.UgmSdk.Solid AddUgmSolid(Layer ugmLayer, RenderMaterial ugmMaterial, List<Point3d> vertices, double contourLength, string pattern)
        {
            // Converts the vertices in order. contourLength and pattern are not checked against
            // them.
            List<double[]> array = new List<double[]>();
            for (int j = 0; j < vertices.Count; j++)
            {
                array.Add(ToArr(vertices[j]));
            }
            Src.UgmSdk.Solid renderMaterial =
                mUgmSerializer.AddSolid(ugmLayer, ugmMaterial, array, contourLength, pattern);
            
            // The solid joins the open component under the same condition as the other geometry.
            if (mCompoClass != ComponentClass.None && mComponents != null && renderMaterial != null)
            {
                mComponents.Add(renderMaterial);
            }
            
            return renderMaterial;
        }
        /// <summary>
        /// 将零件成员按零件类型添加到 UGM
        /// </summary>
        /// <param name="componentClass">零件类型</param>
        /// <param name="ugmComponents">零件成员</param>
        public void AddUgmComponents(ComponentClass componentClass, List<UModel> ugmComponents)
        {
            // None and any unlisted class add nothing. FirstImpx and LastBlockRef both go to
            // AddUnkown, and Note goes to AddNote.
            switch (componentClass)
            {
                case (ComponentClass.None):
                    {
                        break;
                    }
                case (ComponentClass.FirstImpx):
                    {
                        mUgmSerializer.AddUnkown(ugmComponents);
                        break;
                    }
                case (ComponentClass.LastBlockRef):
                    {
                        mUgmSerializer.AddUnkown(ugmComponents);
                        break;
                    }
                case (ComponentClass.Note):
                    {
                        mUgmSerializer.AddNote(ugmComponents);
                        break;
                    }
            }

        }
        /// <summary>
        /// 开始收集一个零件的成员
        /// </summary>
        /// <param name="compoClass">零件类型</param>
        /// <param name="compoId">零件标识</param>
        public void StartComponentClass(ComponentClass compoClass, string compoId)
        {
            // Opens a component only when none is open and both arguments are meaningful. A second
            // Start before End is ignored, so items keep going to the first component.
            if (mCompoClass == ComponentClass.None
                && mCurCompoId == null
                && mComponents == null
                && compoClass != ComponentClass.None
                && compoId != null)
            {
                mCompoClass = compoClass;
                mCurCompoId = compoId;
                mComponents = new List<UModel>();
            }
        }

        /// <summary>
        /// 结束收集一个零件的成员，并添加到 UGM
        /// </summary>
        /// <param name="compoId">零件标识</param>
        public void EndComponentClass(string compoId)
        {
            // Closes only when compoId equals the open id (string equality). With a mismatched id
            // the component stays open and keeps collecting.
            if (mCompoClass != ComponentClass.None
                && mCurCompoId != null
                && mComponents != null
                && mCurCompoId == compoId)
            {
                // A component with no members is dropped instead of being added to the UGM.
                if (mComponents.Count > 0)
                {
                    AddUgmComponents(mCompoClass, mComponents);
                }
                // Resets all three fields together, which is the state StartComponentClass
                // requires before it will open again.
                mCompoClass = ComponentClass.None;
                mCurCompoId = null;
                mComponents = null;
            }
        }
        
        /// <summary>
        /// 自动识别图层标签（建筑）
        /// </summary>
        /// <returns>图层名字到标签的映射</returns>
        public Dictionary<string, string> AutoRecog4SetUgmLayerBcTag_Archi()
        {
            // Maps layer name to the tag set in either phase. The map is returned so other
            // serializers can apply the same tags.
            Dictionary<string, string> layerNameNew2BcTag_Map = new Dictionary<string, string>();
            #region       1＞第1階段性標記規則實施：index=1	[index=1	現有名字匹配]

            // Phase 1 tags layers by name. Only exact Layer types are handled, because the
            // FullName comparison excludes subclasses, and only layers still tagged "None" are
            // considered.
            for (int i = 0; i < this.mUgmSerializer.graph.Vertices.Count; i++)
            {
                UModel cur = this.mUgmSerializer.graph.Vertices[i];
                if (cur != null && cur.GetType().FullName == typeof(Layer).FullName)
                {
                    Layer curLayer = cur as Layer;
                    if (curLayer != null && curLayer.bcTag == "None")
                    {
                        // The name is used as stored. Case handling is left to WildcardsMatch.
                        string curLayerName_ToLower = curLayer.name;

                        string curBcTag = null;

                        // The branches are tried in order and the first match wins. A name that
                        // matches a wall pattern never reaches the door or window tests.
                        if (curLayerName_ToLower.WildcardsMatch(
                        ResolverAutoRecogDrawing.mWcHatchPattern)
                            || curLayerName_ToLower.WildcardsMatch(
                            ResolverAutoRecogDrawing.mWcMainWall_ArchiTangent)
                            || curLayerName_ToLower.WildcardsMatch(
                            ResolverAutoRecogDrawing.mWcDryWall_ArchiTangent)
                            )
                        {
                            string layerNo = SupportUniversal.GetUgmLayerId_ByUgmLayerName(
                            this.mUgmSerializer.graph.Vertices, curLayerName_ToLower);

                            ElementsInOneLayer count4OneLayer =
                            SupportUniversal.CountInOneLayer(this.mUgmSerializer.graph.Vertices, layerNo);

                            // The layer becomes Wall only if solids are a small enough share of
                            // its elements. For example, 30 solids of 100 elements gives 0.3,
                            // which must be below the limit. With zero elements the quotient is
                            // NaN or infinity, the test fails, and no tag is set.
                            if ((double)count4OneLayer.mSolid / count4OneLayer.mAll
                                    < ResolverAutoRecogDrawing.mSolidsInOneWallLayer_LilQtyRatio_MaxQtyRatioLim)
                            {
                                curBcTag = "Wall";
                            }
                        }
                        else if (curLayerName_ToLower.WildcardsMatch(
                            ResolverAutoRecogDrawing.mWcDoor_ArchiTangent))
                        {
                            // A door match is tagged without any count check.
                            curBcTag = "Door";
                        }
                        else if (curLayerName_ToLower.WildcardsMatch(
                            ResolverAutoRecogDrawing.mWcWindow_ArchiTangent))
                        {
                            string layerNo = SupportUniversal.GetUgmLayerId_ByUgmLayerName(
                            this.mUgmSerializer.graph.Vertices, curLayerName_ToLower);

                            ElementsInOneLayer count4OneLayer =
                            SupportUniversal.CountInOneLayer(this.mUgmSerializer.graph.Vertices, layerNo);

                            // Window needs the share of text elements on the layer to be below its
                            // limit. This uses the same count helper as the wall branch.
                            if ((double)count4OneLayer.mText / count4OneLayer.mAll <
                                ResolverAutoRecogDrawing.mTextsInOneWindowLayer_LilQtyRatio_MaxQtyRatioLim_Archi)
                            {
                                curBcTag = "Window";
                            }
                        }
                        else if (curLayerName_ToLower.WildcardsMatch(
                            ResolverAutoRecogDrawing.mWcStair_ArchiTangent))
                        {
                            curBcTag = "Stair";
                        }
                        else if (curLayerName_ToLower.WildcardsMatch(
                            ResolverAutoRecogDrawing.mWcElevator_ArchiTangent))
                        {
                            curBcTag = "Elevator";

                        }
                        // Writes the tag back and records it. Dictionary.Add throws if two
                        // untagged layers with the same name both get a tag.
                        if (curBcTag != null)
                        {
                            (this.mUgmSerializer.graph.Vertices[i] as Layer).bcTag = curBcTag;

                            layerNameNew2BcTag_Map.Add(curLayerName_ToLower, curBcTag);
                        }
                    }
                }
            }

            #endregion
            #region       2＞第2階段性標記規則實施：index=2	[index=2	房间文本匹配]

            ///（1）收集房间文本所在图层及其文本集合
            Dictionary<string, HashSet<ValueTuple<string, string>>> curRoomLayerName2TextIdNContentSetAsValueMap =
                new Dictionary<string, HashSet<ValueTuple<string, string>>>();
            // Phase 2 gathers room-like texts, grouped by each text's layer value. The later
            // lookup compares that value with a layer's id.
            for (int i = 0; i < this.mUgmSerializer.graph.Vertices.Count; i++)
            {
                UModel curPossibleTextCs = this.mUgmSerializer.graph.Vertices[i];
                if (curPossibleTextCs != null && curPossibleTextCs.GetType().FullName == typeof(Text).FullName)
                {
                    Text curRealTextCs = curPossibleTextCs as Text;
                    if (curRealTextCs != null)
                    {
                        string recogAsRoomOfNo = null, recogAsRoomOfId = null, recogAsRoomOfContent = null;

                        ///短文本：房间
                        if (curRealTextCs.content.WildcardsMatch(
                            ResolverAutoRecogDrawing.mWcRoomShort_Archi))
                        {
                            recogAsRoomOfNo = curRealTextCs.layer;
                            recogAsRoomOfId = curRealTextCs.id;
                            recogAsRoomOfContent = curRealTextCs.content;
                        }
                        ///中等长度文本：房间
                        else if ((curRealTextCs.content.Length <=
                            ResolverAutoRecogDrawing.mMidRoom_MidChar_MaxCharLim_Archi)
                            && curRealTextCs.content.WildcardsMatch(
                            ResolverAutoRecogDrawing.mWcRoomMid_Archi))
                        {
                            recogAsRoomOfNo = curRealTextCs.layer;
                            recogAsRoomOfId = curRealTextCs.id;
                            recogAsRoomOfContent = curRealTextCs.content;
                        }

                        if (recogAsRoomOfNo != null
                            && recogAsRoomOfId != null
                            && recogAsRoomOfContent != null)
                        {
                            if (!curRoomLayerName2TextIdNContentSetAsValueMap.
                                ContainsKey(recogAsRoomOfNo))
                            {
                                curRoomLayerName2TextIdNContentSetAsValueMap.Add(
                                    recogAsRoomOfNo, new HashSet<ValueTuple<string, string>>());
                            }
                            // The HashSet holds (id, content) pairs, so an identical pair is
                            // counted once.
                            curRoomLayerName2TextIdNContentSetAsValueMap[
                                recogAsRoomOfNo].Add(
                                    new ValueTuple<string, string>(
                                        recogAsRoomOfId, recogAsRoomOfContent));
                        }
                    }
                }
            }
            /////（2）应用：房间文本数量达到下限的图层
            HashSet<string> roomLayerIds_FinalSet = new HashSet<string>();
            foreach (KeyValuePair<string, HashSet<ValueTuple<string, string>>> curLayerNo2TextIdNContentSetAsValuePair
                in curRoomLayerName2TextIdNContentSetAsValueMap)
            {
                // A layer qualifies once its room-text set reaches the minimum. For example, with
                // a limit of 3, a layer with 3 room texts qualifies and one with 2 does not.
                if (curLayerNo2TextIdNContentSetAsValuePair.Value.Count >=
                    ResolverAutoRecogDrawing.mTextsInOneRoomLayer_ManyQty_MinQtyLim_Archi)
                {
                    roomLayerIds_FinalSet.Add(curLayerNo2TextIdNContentSetAsValuePair.Key);
                }
            }

            for (int i = 0; i < this.mUgmSerializer.graph.Vertices.Count; i++)
            {
                UModel curPossibleLayerCs = this.mUgmSerializer.graph.Vertices[i];
                if (curPossibleLayerCs != null && curPossibleLayerCs.GetType().FullName == typeof(Layer).FullName)
                {
                    Layer curRealLayerCs = curPossibleLayerCs as Layer;
                    // Layers tagged in phase 1 are no longer "None", so a name-based tag always
                    // takes priority over Room.
                    if (curRealLayerCs != null && curRealLayerCs.bcTag == "None")
                    {
                        if (roomLayerIds_FinalSet.Contains(curRealLayerCs.id))
                        {
                            (this.mUgmSerializer.graph.Vertices[i] as Layer).bcTag = "Room";

                            // The map is keyed by name, so Add throws if this name is already
                            // present.
                            layerNameNew2BcTag_Map.Add(curRealLayerCs.name, "Room");
                        }
                    }
                }
            }
            #endregion

            // Holds the tags from both phases, keyed by layer name.
            return layerNameNew2BcTag_Map;
        }
        /// <summary>
        /// 按图层名字到标签的映射设置图层标签（结构）
        /// </summary>
        public void AutoRecog4SetUgmLayerBcTag_Struc(
            Dictionary<string, string> layerNameNew2BcTag_Map)
        {
            // Applies each name-to-tag entry to every Layer vertex with that exact name. Any
            // existing tag is overwritten, whatever it was. The cost is entries times vertices.
            foreach(var item in layerNameNew2BcTag_Map)
            {
                for (int i = 0; i < this.mUgmSerializer.graph.Vertices.Count; i++)
                {
                    if (this.mUgmSerializer.graph.Vertices[i].GetType().FullName == typeof(Layer).FullName)
                    {
                        Layer ca = this.mUgmSerializer.graph.Vertices[i] as Layer;
                        if (ca != null && ca.name == item.Key)
                        {
                            (this.mUgmSerializer.graph.Vertices[i] as Layer).bcTag = item.Value;
                        }
                    }
                }
            }
        }
    }
}
