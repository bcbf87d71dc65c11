namespace Dwg2Ugm.Src.Comm
{
    /// <summary>
    /// What the plug-in starts when the CAD is idle (GlobalConfig "RootDll_IsDwg2UgmDll_FuncTypeStr").
    /// Debug comes first: it is the value kept when the key is missing or names no mode, and it
    /// starts nothing.
    /// </summary>
    public enum FuncTypeEnum
    {
        Debug,
        MQTT,
        PCTA
    }
}
