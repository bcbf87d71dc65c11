using System.Collections.Generic;
using System.Numerics;

namespace Dwg2Ugm.Src.CGAL
{
    /// <summary>
    /// 顶点：an outline vertex or a skeleton node, with the edges that meet there
    /// </summary>
    public class Vertex
    {
        private readonly List<Edge> edges = new List<Edge>();

        /// <summary>
        /// 位置
        /// </summary>
        public Vector2 Position { get; private set; }

        /// <summary>
        /// 相连的边
        /// </summary>
        public IReadOnlyList<Edge> Edges => edges;

        public Vertex(Vector2 position)
        {
            Position = position;
        }

        /// <summary>
        /// 登记一条相连的边（由 Edge 的构造函数调用）
        /// </summary>
        internal void Add(Edge edge)
        {
            edges.Add(edge);
        }
    }
}
