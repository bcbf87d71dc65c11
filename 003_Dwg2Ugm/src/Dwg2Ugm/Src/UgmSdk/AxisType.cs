namespace Dwg2Ugm.Src.UgmSdk
{
    /// <summary>
    /// Direction of an axis grid in the UGM, the number of ExplodeDwg2Ugm.AxisDir it is made from.
    /// </summary>
    public enum AxisType
    {
        None,
        Par2X,
        Par2Y
    }
}
