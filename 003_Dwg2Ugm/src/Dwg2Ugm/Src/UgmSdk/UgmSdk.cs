/*
 * Builds an in-memory graph of drawing entities and writes it out as JSON. Geometry, metadata and
 * building-element objects all derive from UModel, carry a GUID-based id, and store references to
 * other models as those ids rather than as objects. UGM is the entry point: its Add methods create
 * each object, reuse points with the same x,y and materials with the same four properties, add the
 * object as a graph vertex and add edges from it to the models it references. SaveUgm then turns
 * every vertex into a {data: fields} dictionary by reflection and every edge into a {data: Source,
 * Target} dictionary, stores both under elements and serializes the UGM's non-ignored public
 * fields.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Reflection;
using Newtonsoft.Json;
using Encap4Pcta;//调用图纸识别dll里的方法
using WildcardMatch;//将通配符的表达转换为正则表达式格式的C#类
using System.Net.Http;

namespace Dwg2Ugm.Src.UgmSdk
{
    /// <summary>
    /// Base of every graph node. Subclasses expose their state as public fields because GetNodeObj
    /// reads exactly those by reflection, so a private field or a property would not appear in the
    /// output.
    /// </summary>
    public class UModel: IComparable<UModel>
    {
        /// <summary>
        /// Referencing models and edges write this string instead of the object, so it is the key
        /// that joins the node list to the edge list in the output.
        /// </summary>
        public readonly string id;

        public string definition;
        
        public UModel(string id)
        {
            this.id = id;
            // GetType returns the runtime type even inside the base constructor, so a Wall records
            // "Wall"; being a public field, it is emitted with the other data.
            definition = this.GetType().Name;
        }

        public int CompareTo(UModel other)
        {
            return id.CompareTo(other.id);
        }

        /// <summary>
        /// Returns {"data": {fieldName: value}} for every public field of the runtime type,
        /// inherited ones such as id and definition included. A field holding a UModel is replaced
        /// by that model's id to keep the output flat, while lists and arrays pass through
        /// unchanged, which is why subclasses store id lists rather than model lists.
        /// </summary>
        public object GetNodeObj()
        {

            Type t = this.GetType();
            Dictionary<string, object> data = new Dictionary<string, object>();
            foreach (FieldInfo fieldInfo in t.GetFields())
            {
                // A null field value fails the is test and is written as null.
                if (fieldInfo.GetValue(this) is UModel)
                {

                    var fieldValue = fieldInfo.GetValue(this) as UModel;
                    data[fieldInfo.Name] = fieldValue.id;
                }
                else
                    data[fieldInfo.Name] = fieldInfo.GetValue(this);

            }

            var elements = new Dictionary<string, object> { { "data", data } };
            return elements;

        }

    }

    #region ugmSDK基元类UModel的子类，包括几何元素和注记
    public class Primitive : UModel
    {
        public Primitive(string id) : base(id)
        {
        }
    }

    /// <summary>
    /// Groups existing models into a semantic building element. Only the components' ids are kept,
    /// so the instance holds no references to the component objects.
    /// </summary>
    public class BuildingClass : UModel
    {
        public readonly List<string> components;

        public BuildingClass(string id, List<UModel> components) : base(id)
        {
            var comps = components.Select(comp => comp.id).ToList();

            this.components = comps;
        }
        /// <summary>
        /// Creates the subclass whose type name equals definition, e.g. "Door" yields a Door with a
        /// fresh id. The lookup is exact and case-sensitive, and a name missing from the map,
        /// Apartment and ScanStation among them, throws KeyNotFoundException.
        /// </summary>
        public static BuildingClass BuildingClassFactory(string definition, List<UModel> components)
        {
            var map = new Dictionary<string, Type> {
                {typeof(Wall).Name, typeof(Wall)},
                {typeof(MainWall).Name, typeof(MainWall)},
                {typeof(DryWall).Name, typeof(DryWall)},
                {typeof(Door).Name, typeof(Door)},
                {typeof(Window).Name, typeof(Window)},
                {typeof(Beam).Name, typeof(Beam)},
                {typeof(Column).Name, typeof(Column)},
                {typeof(Floor).Name, typeof(Floor)},
                {typeof(Ceiling).Name, typeof(Ceiling)},
                {typeof(Room).Name, typeof(Room)},
                {typeof(Note).Name, typeof(Note)},
                {typeof(Unkown).Name, typeof(Unkown)},
            };
            // Each mapped type has a public (string, List<UModel>) constructor that Activator
            // matches against these two arguments; the "N" format gives 32 hex digits with no
            // hyphens.
            var bc = Activator.CreateInstance(map[definition], new object[] { Guid.NewGuid().ToString("N"), components }) as BuildingClass;
            return bc;
        }
    }
    #endregion
    #region ugmSDK元数据类UModel的子类，主要包括了对图层、材质、块等的属性包括，Metadata的派生类可以添加到图元之中
    public class Metadata : UModel
    {
        public Metadata(string id) : base(id)
        {

        }
    }

    public class Point : UModel
    {
        public double[] location;

        public Point(string id, double[] location) : base(id)
        {
            // Only the first two coordinates are read and z is forced to 0, so [3, 4, 7] becomes
            // [3, 4, 0]; an array shorter than two elements throws IndexOutOfRangeException.
            // Building a new array means later changes to the caller's array do not reach the
            // point.
            this.location = new double[] { location[0], location[1], 0 };
        }
    }

    public class RenderMaterial : Metadata
    {
        public readonly int color;
        public readonly int transparency;
        public readonly int lineWeight;
        public readonly string lineType;

        public RenderMaterial(string id, int color, int transparency, int lineWeight, string lineType) : base(id)
        {
            this.color = color;
            this.transparency = transparency;
            this.lineWeight = lineWeight;
            this.lineType = lineType;
        }
    }

    public class Layer : Metadata
    {
        public readonly string type;
        public readonly string name;
        public string bcTag;

        /// <summary>
        /// The parameter order is type then name, while UGM.AddLayer takes name first and swaps
        /// them when calling here.
        /// </summary>
        public Layer(string id, string type, string name, string bctag) : base(id)
        {
            this.type = type;
            this.name = name;
            this.bcTag = bctag;
        }
    }

    public class Block : Metadata
    {
        public readonly string handler;
        public readonly string owner;
        public readonly string layer;
        public readonly string base_point;
        public readonly string flags;
        public Block(string id, string handler, string owner, string layer, Point base_point, string flags) : base(id)
        {
            this.handler = handler;
            this.owner = owner;
            this.layer = layer;
            // Only the base point's id is kept, so that Point must also be a graph vertex for the
            // reference to resolve in the output.
            this.base_point = base_point.id;
            this.flags = flags;
        }
    }
    public class DesignValue : Metadata
    {
        public readonly string content;
        public DesignValue(string id, string content) : base(id)
        {
            this.content = content;
        }
    }
    #endregion

    #region ugmSDK图元类，将数据导出框写入json需要导入新建json基元类
    public class Line : Primitive
    {
        public readonly string layer;
        public readonly string material;
        public readonly string start;
        public readonly string end;

        /// <summary>
        /// Layer, material and points are reduced to their ids at construction; a null for any of
        /// them throws NullReferenceException when its id is read.
        /// </summary>
        public Line(string id, Layer layer, RenderMaterial material, Point start, Point end) : base(id)
        {
            this.layer = layer.id;
            this.material = material.id;
            this.start = start.id;
            this.end = end.id;
        }
    }

    public class Arc : Primitive
    {
        public readonly string layer;
        public readonly string material;
        public readonly string center;
        public readonly double radius;
        public readonly string start_point;
        public readonly string end_point;
        public readonly double start_angle;
        public readonly double end_angle;

        public Arc(string id, Layer layer, RenderMaterial material, Point center, double radius, Point start_point, Point end_point, double start_angle, double end_anlge) : base(id)
        {
            this.layer = layer.id;
            this.material = material.id;
            this.center = center.id;
            this.radius = radius;
            this.start_point = start_point.id;
            this.end_point = end_point.id;
            this.start_angle = start_angle;
            this.end_angle = end_anlge;
        }
    }

    public class Circle : Primitive
    {

        public readonly string layer;
        public readonly string material;
        public readonly string center;
        public readonly double radius;

        public Circle(string id, Layer layer, RenderMaterial material, Point center, double radius) : base(id)
        {
            this.layer = layer.id;
            this.material = material.id;
            this.center = center.id;
            this.radius = radius;
        }
    }

    public class Ellipse : Primitive
    {
        public readonly string layer;
        public readonly string material;
        public readonly string center;
        public readonly double[] axesLength;

        public readonly double angle;
        public readonly double startAngle;

        public readonly double endAngle;

        public Ellipse(string id, Layer layer, RenderMaterial material, Point center, double[] axesLength, double angle, double startAngle, double endAngle) : base(id)
        {
            this.layer = layer.id;
            this.material = material.id;
            this.center = center.id;
            // The axes array is stored as passed, unlike Point, which builds its own array.
            this.axesLength = axesLength;
            this.angle = angle;
            this.startAngle = startAngle;
            this.endAngle = endAngle;
        }
    }

    public class Polyline : Primitive
    {
        public readonly string layer;
        public readonly string material;
        public readonly List<string> vertices;

        public Polyline(string id, Layer layer, RenderMaterial material, List<Point> vertices) : base(id)
        {
            this.layer = layer.id;
            this.material = material.id;
            this.vertices = vertices.Select(vertex => vertex.id).ToList();
        }
    }

    public class Solid : Primitive
    {
        public readonly string layer;
        public readonly string material;
        public readonly List<string> vertices;
        public readonly double contourLength;
        public readonly string pattern;
        public Solid(string id, Layer layer, RenderMaterial material, List<Point> vertices, double contourLength, string pattern) : base(id)
        {
            this.layer = layer.id;
            this.material = material.id;
            this.contourLength = contourLength;
            this.pattern = pattern;
            this.vertices = vertices.Select(vertex => vertex.id).ToList();
        }
    }

    public class Text : Primitive
    {
        public readonly string layer;
        public readonly string material;
        public readonly string content;
        public readonly string font;
        public readonly string insert;

        public readonly double height;
        public readonly double width;

        public readonly double rotation;

        public Text(string id, Layer layer, RenderMaterial material, string content, string font, Point insert, double height, double width, double rotation) : base(id)
        {
            this.layer = layer.id;
            this.material = material.id;
            this.content = content;
            this.font = font;
            this.insert = insert.id;
            this.height = height;
            this.width = width;
            this.rotation = rotation;
        }
    }

    public class Wall : BuildingClass
    {
        public Wall(string id, List<UModel> components) : base(id, components)
        {

        }
    }

    public class MainWall : Wall
    {
        public MainWall(string id, List<UModel> components) : base(id, components)
        {

        }
    }

    public class DryWall : Wall
    {
        public DryWall(string id, List<UModel> components) : base(id, components)
        {

        }
    }

    public class Door : BuildingClass
    {
        public Door(string id, List<UModel> components) : base(id, components)
        {

        }
    }

    public class Window : BuildingClass
    {

        public Window(string id, List<UModel> components) : base(id, components)
        {

        }
    }

    public class Beam : BuildingClass
    {
        public Beam(string id, List<UModel> components) : base(id, components)
        {

        }
    }
    public class Column : BuildingClass
    {

        public Column(string id, List<UModel> components) : base(id, components)
        {

        }
    }

    public class Floor : BuildingClass
    {

        public Floor(string id, List<UModel> components) : base(id, components)
        {

        }
    }

    public class Ceiling : BuildingClass
    {
        public Ceiling(string id, List<UModel> components) : base(id, components)
        {

        }
    }

    public class Room : BuildingClass
    {
        public Room(string id, List<UModel> components) : base(id, components)
        {

        }
    }

    public class Apartment : BuildingClass
    {

        public Apartment(string id, List<UModel> components) : base(id, components)
        {

        }
    }

    public class ScanStation : BuildingClass
    {
        public ScanStation(string id, List<UModel> components) : base(id, components)
        {

        }
    }

    public class Note : BuildingClass
    {
        public Note(string id, List<UModel> components) : base(id, components)
        {

        }
    }

    public class Unkown : BuildingClass
    {
        public Unkown(string id, List<UModel> components) : base(id, components)
        {

        }
    }

    public class AxisGrid : Primitive
    {
        public string name;

        public AxisType type;

        public int value;

        public AxisGrid(string id, string name, AxisType axisType, double value) : base(id)
        {
            this.type = axisType;
            this.name = name;
            // Math.Round uses midpoint-to-even by default, so 2.5 becomes 2 and 3.5 becomes 4; a
            // value beyond the Int32 range makes Convert.ToInt32 throw OverflowException.
            this.value = Convert.ToInt32(Math.Round(value, 0));
        }
    }
    #endregion
    /// <summary>
    /// Dictionary with a stable positional view: ParameterList records key order so the int indexer
    /// can return the i-th parameter. The map given to the constructor is used directly, not
    /// copied.
    /// </summary>
    public class ParameterSet
    {
        private Dictionary<string, Object> ParameterMap;

        /// <summary>
        /// Starts in the dictionary's key enumeration order at construction; keys added later
        /// through the string setter are appended.
        /// </summary>
        private List<string> ParameterList;

        public Object this[int i]
        {
            get
            {
                // i must lie in 0..Count-1 of ParameterList, otherwise ArgumentOutOfRangeException
                // is thrown.
                return ParameterMap[ParameterList[i]];
            }
        }

        public Object this[string key]
        {
            get
            {
                // A key that is not present throws KeyNotFoundException.
                return ParameterMap[key];
            }

            set
            {
                // Only new keys are appended, so overwriting an existing key keeps its position
                // and the list never holds duplicates.
                if (!ParameterMap.ContainsKey(key))
                    ParameterList.Add(key);
                ParameterMap[key] = value;
            }
        }

        public ParameterSet(Dictionary<string, object> map)
        {
            ParameterMap = map;
            ParameterList = map.Keys.ToList();

        }
    }

    /// <summary>
    /// Plain vertex and edge lists with no duplicate or membership checks: adding the same model
    /// twice gives two entries, and an edge may point at a model that was never added as a vertex.
    /// </summary>
    public class Graph
    {
        public List<UModel> Vertices;
        public List<Edge> Edges;

        public void AddVertex(UModel model)
        {
            Vertices.Add(model);
        }

        public void AddEdge(UModel source, UModel target)
        {
            // Edge is a value type, so its fields can be assigned on this uninitialized local, and
            // Edges stores a copy.
            Edge edge;
            edge.Source = source;
            edge.Target = target;
            Edges.Add(edge);
        }

        public Graph()
        {
            Edges = new List<Edge>();
            Vertices = new List<UModel>();
        }
    }
    /// <summary>UGM类
        /// 将获取的DWG文件信息存入UGM对象;
        /// 将获取的DWG文件信息存入json字符串;
        /// 写入json文件
    /// </summary>
    [JsonObject(MemberSerialization.OptOut)]
    public class UGM
    {
        /// <summary>UGM数据
        /// 调用UGM SDK存入UGM对象，将图纸相关信息存入UGM对象
        /// </summary>
        [JsonIgnore]
        public Graph graph;

        /// <summary>
        /// The key is the exact (x, y) pair compared with double equality, so 1.0 and 1.0000001
        /// give separate points.
        /// </summary>
        [JsonIgnore]
        public Dictionary<Tuple<double, double>, Point> pointMap;

        /// <summary>
        /// Keyed by (color, transparency, lineWeight, lineType); two materials that differ only in
        /// lineType stay separate.
        /// </summary>
        [JsonIgnore]
        public Dictionary<Tuple<int, int, int, string>, RenderMaterial> materialMap;

        /// <summary>
        /// These flags, compass, autoRecogDrawing and elements are the only fields serialized under
        /// OptOut; the JsonIgnore fields exist only in memory.
        /// </summary>
        public bool structureDottedLine;

        public bool directied;

        public bool multigraph;

        [JsonIgnore]
        public List<Object> nodeObjs;

        [JsonIgnore]
        public List<Object> edgeObjs;

        /// <summary>
        /// Stays null until GetElements runs; both SaveUgm overloads call it first so the file
        /// contains nodes and edges.
        /// </summary>
        public Dictionary<string, Object> elements;

        public double compass;

        /// <summary>自动识别图纸标志位
        /// true：自动识别图纸
        /// false：不识别图纸
        /// </summary>
        public bool autoRecogDrawing = false;


        public UGM() {
            this.graph = new Graph();
            this.pointMap = new Dictionary<Tuple<double, double>, Point>();
            this.materialMap = new Dictionary<Tuple<int, int, int, string>, RenderMaterial>();
            this.structureDottedLine = false;
            this.directied = true;
            this.multigraph = false;
            this.compass = 0;
        }

        /// <summary>
        /// The vertices are turned into node objects and the edges into edge objects here, and
        /// both are placed in elements.
        /// </summary>
        internal void GetElements()
        {
            // Rebuilds both lists from the current graph on each call, so saving twice reflects
            // everything added in between.
            this.GetNodeObjs();
            this.GetEdgeObjs();

            var elements = new Dictionary<string, object>{
                { "nodes",this.nodeObjs },
                { "edges",this.edgeObjs }
            };

            this.elements = elements;
        }

        internal void GetNodeObjs()
        {
            var nodeObj = new List<Object>();
            // Node order follows the order in which models were added to graph.Vertices.
            foreach (var ugmElement in graph.Vertices)
            {
                nodeObj.Add(ugmElement.GetNodeObj());
            }
            this.nodeObjs = nodeObj;
        }

        internal void GetEdgeObjs()
        {
            var edgeObj = new List<Object>();
            foreach (var edge in this.graph.Edges)
            {
                // An edge carries only the two ids, e.g. a Line linked to its Layer gives {Source:
                // lineId, Target: layerId}.
                var data = new Dictionary<string, string>{
                    {"Source",edge.Source.id},
                    {"Target",edge.Target.id}
                };
                var elements = new Dictionary<string, object> { { "data", data } };
                edgeObj.Add(elements);

            }
            this.edgeObjs = edgeObj;
        }

        /// <summary>UGM数据保存到json
        /// 将UGM对象存入json字符串，写入json文件并保存
        /// </summary>
        public void SaveUgm()
        {
            GetElements();

            // Serializes the UGM itself, so the JSON holds the flags, compass and elements with
            // its nodes and edges, but not graph or the lookup maps.
            string jsonStr = JsonConvert.SerializeObject(this);

            // The relative path puts the file in the process's current directory and overwrites an
            // existing graph.json; Encoding.UTF8 writes a byte order mark.
            File.WriteAllText("graph.json", jsonStr, Encoding.UTF8);
        }

        public void SaveUgm(String fullPath)
        {
            GetElements();

            string jsonStr = JsonConvert.SerializeObject(this);

            File.WriteAllText(fullPath, jsonStr, Encoding.UTF8);
        }
        /// <summary>
        /// Returns the shared Point for this x,y, creating it and adding it as a vertex only the
        /// first time. A new Point with a fresh id is built on each call and dropped when the key
        /// already exists. Because z is ignored, [1, 2] and [1, 2, 5] resolve to the same point.
        /// </summary>
        public Point GetPoint(double[] coord)
        {
            Point pt = new Point(Guid.NewGuid().ToString("N"), coord);

            var key = new Tuple<double, double>(pt.location[0], pt.location[1]);
            if (!pointMap.ContainsKey(key))
            {
                pointMap[key] = pt;
                this.graph.AddVertex(pt);
                return pt;
            }
            else
            {
                return pointMap[key];
            }
        }

        /// <summary>
        /// Layers are not deduplicated: each call adds a new vertex even for a name already used,
        /// so callers must keep and reuse the returned layer.
        /// </summary>
        public Layer AddLayer(string name, string type, string bcTag)
        {
            Layer layer = new Layer(Guid.NewGuid().ToString("N"), type, name, bcTag);
            this.graph.AddVertex(layer);
            return layer;
        }

        /// <summary>
        /// Same reuse scheme as GetPoint: the first call with a given key adds the material as a
        /// vertex, and later calls with the same four values return that instance, discarding the
        /// new one.
        /// </summary>
        public RenderMaterial AddMaterial(int color, int transparency, int lineWeight, string lineType)
        {
            RenderMaterial mat = new RenderMaterial(Guid.NewGuid().ToString("N"), color, transparency, lineWeight, lineType);

            // For example, (7, 0, 25, "CONTINUOUS") twice yields one vertex, while changing the
            // line weight to 30 yields a second.
            var key = new Tuple<int, int, int, string>(color, transparency, lineWeight, lineType);
            if (!materialMap.ContainsKey(key))
            {
                materialMap[key] = mat;
                this.graph.AddVertex(mat);
                return mat;
            }
            else
            {
                return materialMap[key];
            }
        }

        public DesignValue AddDesignValue(string content)
        {
            DesignValue designValue = new DesignValue(Guid.NewGuid().ToString("N"), content);
            this.graph.AddVertex(designValue);
            return designValue;
        }

        /// <summary>
        /// The line gets edges to its layer and material only; its endpoints become vertices and
        /// are reachable through the start and end ids, but get no edge of their own.
        /// </summary>
        public Line AddLine(Layer layer, RenderMaterial material, double[] start, double[] end)
        {
            Point startPt = GetPoint(start);
            Point endPt = GetPoint(end);

            Line line = new Line(Guid.NewGuid().ToString("N"), layer, material, startPt, endPt);
            this.graph.AddVertex(line);
            // Edges point at layer and material as passed; this method does not add them to the
            // graph, which AddLayer and AddMaterial do.
            this.graph.AddEdge(line, layer);
            this.graph.AddEdge(line, material);

            return line;
        }

        public Arc AddArc(Layer layer, RenderMaterial material, double[] center, double radius, double[] start_point, double[] end_point, double start_angle, double end_angle)
        {
            Point centerPt = GetPoint(center);
            Point startPt = GetPoint(start_point);
            Point endPt = GetPoint(end_point);

            Arc arc = new Arc(Guid.NewGuid().ToString("N"), layer, material, centerPt, radius, startPt, endPt, start_angle, end_angle);
            this.graph.AddVertex(arc);

            // Edges are added in the order layer, material, center, start, end. When start and end
            // coincide, GetPoint returns one Point and two edges lead to it.
            List<UModel> comp = new List<UModel>();
            comp.Add(layer);
            comp.Add(material);
            comp.Add(centerPt);
            comp.Add(startPt);
            comp.Add(endPt);
            foreach (var em in comp)
            {
                this.graph.AddEdge(arc, em);
            }

            return arc;
        }

        public Circle AddCircle(Layer layer, RenderMaterial material, double[] center, double radius)
        {

            // The center goes through GetPoint, so circles sharing a center share one Point
            // vertex.
            Point centerPt = GetPoint(center);

            Circle circle = new Circle(Guid.NewGuid().ToString("N"), layer, material, centerPt, radius);
            this.graph.AddVertex(circle);

            List<UModel> comp = new List<UModel>();
            comp.Add(layer);
            comp.Add(material);
            comp.Add(centerPt);
            foreach (var em in comp)
            {
                this.graph.AddEdge(circle, em);
            }

            return circle;
        }

        /// <summary>
        /// Each vertex array is resolved through GetPoint, so a closed polyline whose last vertex
        /// repeats the first reuses one Point; that id then appears twice in vertices and gets two
        /// edges.
        /// </summary>
        public Polyline AddPolyline(Layer layer, RenderMaterial material, List<double[]> vertices)
        {

            List<Point> pts = new List<Point>();
            foreach (var vertex in vertices)
            {
                pts.Add(GetPoint(vertex));
            }

            Polyline polyline = new Polyline(Guid.NewGuid().ToString("N"), layer, material, pts);
            this.graph.AddVertex(polyline);

            List<UModel> comp = new List<UModel>();
            comp.Add(layer);
            comp.Add(material);

            foreach (var em in comp)
            {
                this.graph.AddEdge(polyline, em);
            }

            // Point edges follow the input order, after the layer and material edges.
            foreach (var em in pts)
            {
                this.graph.AddEdge(polyline, em);
            }

            return polyline;
        }

        public Ellipse AddEllipse(Layer layer, RenderMaterial material, double[] center, double[] axesLength, double angle, double startAngle, double endAgnle)
        {
            Point centerPt = GetPoint(center);

            Ellipse ellipse = new Ellipse(Guid.NewGuid().ToString("N"), layer, material, centerPt, axesLength, angle, startAngle, endAgnle);
            this.graph.AddVertex(ellipse);

            List<UModel> comp = new List<UModel>();
            comp.Add(layer);
            comp.Add(material);
            comp.Add(centerPt);
            foreach (var em in comp)
            {
                this.graph.AddEdge(ellipse, em);
            }

            return ellipse;
        }

        /// <summary>
        /// Built like AddPolyline: shared points, then edges to layer, material and each vertex in
        /// order.
        /// </summary>
        public Solid AddSolid(Layer layer, RenderMaterial material, List<double[]> vertices, double contourLength, string pattern)
        {
            List<Point> pts = new List<Point>();
            foreach (var vertex in vertices)
            {
                pts.Add(GetPoint(vertex));
            }

            Solid solid = new Solid(Guid.NewGuid().ToString("N"), layer, material, pts, contourLength, pattern);
            this.graph.AddVertex(solid);

            List<UModel> comp = new List<UModel>();
            comp.Add(layer);
            comp.Add(material);
            foreach (var em in comp)
            {
                this.graph.AddEdge(solid, em);
            }
            foreach (var em in pts)
            {
                this.graph.AddEdge(solid, em);
            }
            return solid;
        }

        /// <summary>
        /// Edges go to layer, material and the insert point, which is shared with any other model
        /// placed at the same x,y.
        /// </summary>
        public Text AddText(Layer layer, RenderMaterial material, string content, string font, double[] insert, double height, double width, double rotation)
        {
            Point insertPt = GetPoint(insert);

            Text text = new Text(Guid.NewGuid().ToString("N"), layer, material, content, font, insertPt, height, width, rotation);
            this.graph.AddVertex(text);

            List<UModel> comp = new List<UModel>();
            comp.Add(layer);
            comp.Add(material);
            comp.Add(insertPt);
            foreach (var em in comp)
            {
                this.graph.AddEdge(text, em);
            }

            return text;
        }

        public AxisGrid AddAxisGrid(string name, int axisType, double value)
        {
            // The int is cast to AxisType without a range check, so a value with no named member
            // is still stored. The grid gets a vertex but no edges.
            AxisGrid axisGrid = new AxisGrid(Guid.NewGuid().ToString("N"), name, (AxisType)axisType, value);
            this.graph.AddVertex(axisGrid);
            return axisGrid;
        }

        /// <summary>
        /// definition must match a type name in the factory map. Edges go from the new element to
        /// each component in list order, and the components are not added as vertices here; an
        /// empty list gives an element with no edges.
        /// </summary>
        public BuildingClass AddBuildingClass(string definition, List<UModel> components)
        {

            var buildingClass = BuildingClass.BuildingClassFactory(definition, components);

            this.graph.AddVertex(buildingClass);
            foreach (var comp in components)
            {
                this.graph.AddEdge(buildingClass, comp);
            }

            return buildingClass;

        }

        /// <summary>
        /// Each typed wrapper passes its own type's name, and the factory builds exactly that type,
        /// so the as cast returns the created object.
        /// </summary>
        public Wall AddWall(List<UModel> components)
        {
            Wall wc = AddBuildingClass(typeof(Wall).Name, components) as Wall;
            return wc;
        }

        public MainWall AddMainWall(List<UModel> components)
        {
            MainWall wc = AddBuildingClass(typeof(MainWall).Name, components) as MainWall;
            return wc;
        }

        public DryWall AddDryWall(List<UModel> components)
        {
            DryWall wc = AddBuildingClass(typeof(DryWall).Name, components) as DryWall;
            return wc;
        }

        public Door AddDoor(List<UModel> components)
        {
            Door dc = AddBuildingClass(typeof(Door).Name, components) as Door;
            return dc;
        }

        public Window AddWindow(List<UModel> components)
        {
            Window wc = AddBuildingClass(typeof(Window).Name, components) as Window;
            return wc;
        }

        public Beam AddBeam(List<UModel> components)
        {
            Beam bc = AddBuildingClass(typeof(Beam).Name, components) as Beam;
            return bc;
        }

        public Column AddColumn(List<UModel> components)
        {
            Column cc = AddBuildingClass(typeof(Column).Name, components) as Column;
            return cc;
        }

        public Floor AddFloor(List<UModel> components)
        {
            Floor gc = AddBuildingClass(typeof(Floor).Name, components) as Floor;
            return gc;
        }

        public Ceiling AddCeiling(List<UModel> components)
        {
            Ceiling cc = AddBuildingClass(typeof(Ceiling).Name, components) as Ceiling;
            return cc;
        }

        public Room AddRoom(List<UModel> components)
        {
            Room rc = AddBuildingClass(typeof(Room).Name, components) as Room;
            return rc;
        }

        public Note AddNote(List<UModel> components)
        {
            Note dc = AddBuildingClass(typeof(Note).Name, components) as Note;
            return dc;
        }

        public Unkown AddUnkown(List<UModel> components)
        {
            Unkown uc = AddBuildingClass(typeof(Unkown).Name, components) as Unkown;
            return uc;
        }

        public void AddCompass(double angle)
        {
            // Stored as given, with no change of range or units, and written out as the serialized
            // compass field.
            this.compass = angle;
        }

        public void Is_StructureDottedLine(bool booltype)
        {
            // Sets the serialized structureDottedLine flag, which starts as false.
            this.structureDottedLine = booltype;
        }
    }
}
