namespace Dwg2Ugm.Src.Comm
{
    /// <summary>
    /// Which storage settings an Aly client takes: AlyCadConfig, AlyUcl360Config or
    /// AlyUcl360DevConfig.
    /// </summary>
    public enum AlyConfigEnum
    {
        AlyCadConfig,
        AlyUcl360Config,
        AlyUcl360DevConfig
    }
}
