namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// Space whose filter limits apply: model space or paper space.
    /// </summary>
    public enum ParamTypeEnum
    {
        Ms,
        Ps
    }
}
