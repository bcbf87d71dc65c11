namespace Dwg2Ugm.Src.UgmSdk
{
    /// <summary>
    /// An edge of the UGM graph, from one model to another.
    /// </summary>
    public struct Edge
    {
        public UModel Source;
        public UModel Target;
    }
}
