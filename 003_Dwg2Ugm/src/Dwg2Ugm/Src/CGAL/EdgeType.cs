namespace Dwg2Ugm.Src.CGAL
{
    /// <summary>
    /// 边的类型
    /// </summary>
    public enum EdgeType
    {
        /// <summary>
        /// 轮廓边：outline edge between two neighbouring outline vertices
        /// </summary>
        Border,

        /// <summary>
        /// 辐射线：from an outline vertex to the skeleton node where its bisector ends
        /// </summary>
        Spoke,

        /// <summary>
        /// 骨骼线：between two skeleton nodes
        /// </summary>
        Skeleton,
    }
}
