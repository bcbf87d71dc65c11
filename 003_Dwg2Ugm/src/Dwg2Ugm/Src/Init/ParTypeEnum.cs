namespace Dwg2Ugm.Src.Init
{
    /// <summary>
    /// Form of a PCTA request: Big = one region at the request root, Small = one entry of its
    /// "regions" array.
    /// </summary>
    public enum ParTypeEnum
    {
        Big,
        Small
    }
}
