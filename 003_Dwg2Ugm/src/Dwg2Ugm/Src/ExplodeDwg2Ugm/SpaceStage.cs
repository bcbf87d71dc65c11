namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// Which space the resolver is in: Ms = model space; Ps_Ps = paper space itself, Ps_Vp = a
    /// viewport on paper space, Ps_Ms = model space seen through a viewport; Standard = none chosen.
    /// </summary>
    public enum SpaceStage
    {
        Standard,
        Ms,
        Ps_Vp,
        Ps_Ps,
        Ps_Ms
    }
}
