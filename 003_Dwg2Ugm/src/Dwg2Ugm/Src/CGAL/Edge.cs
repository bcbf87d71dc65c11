using System;

namespace Dwg2Ugm.Src.CGAL
{
    /// <summary>
    /// 边结构体，用于定义多边形中的边
    /// </summary>
    public class Edge
    {
        /// <summary>
        /// 起点
        /// </summary>
        public Vertex Start { get; private set; }

        /// <summary>
        /// 终点
        /// </summary>
        public Vertex End { get; private set; }

        /// <summary>
        /// 边的类型
        /// </summary>
        public EdgeType Type { get; private set; }

        /// <summary>
        /// 构造函数
        /// </summary>
        /// <param name="start">起点</param>
        /// <param name="end">终点</param>
        /// <param name="type">边的类型</param>
        public Edge(Vertex start, Vertex end, EdgeType type)
        {
            // Registers the edge on both end vertices, so merely creating an edge changes the
            // vertices it joins.
            Start = start;
            End = end;
            Type = type;
            Start.Add(this);
            End.Add(this);
        }

        /// <summary>
        /// 创建边
        /// </summary>
        /// <param name="start">起点</param>
        /// <param name="end">终点</param>
        /// <param name="type">边的类型</param>
        /// <returns>返回已创建的边</returns>
        internal static Edge Create(Vertex start, Vertex end, EdgeType type)
        {
            return new Edge(start, end, type);
        }

    }
}
