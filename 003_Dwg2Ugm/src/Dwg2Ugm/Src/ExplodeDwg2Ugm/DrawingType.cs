namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// Drawing type named by a task ("Structure", "Architecture", ...); any other name is Unknown.
    /// </summary>
    public enum DrawingType
    {
        Unknown,
        Structure,
        Architecture,
        Floor,
        Plan,
        Elevation
    }
}
