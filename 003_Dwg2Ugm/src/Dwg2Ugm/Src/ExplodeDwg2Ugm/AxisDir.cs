namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// Direction of a set of axis lines: parallel to X, parallel to Y, or None when not resolved.
    /// Written to the UGM as its number (UgmSdk.AxisType).
    /// </summary>
    public enum AxisDir
    {
        None,
        Par2X,
        Par2Y
    }
}
