namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// Which space the resolver is in: Ms = model space, the standard stage (Standard); Ps_Vp = the
    /// viewports of a paper space, Ps_Ps = paper space itself, Ps_Ms = model space seen through a viewport.
    /// </summary>
    public enum SpaceStage
    {
        Standard,
        Ms = Standard,
        Ps_Vp,
        Ps_Ps,
        Ps_Ms
    }
}
