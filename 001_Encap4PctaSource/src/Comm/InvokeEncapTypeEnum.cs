namespace Encap4Pcta.Source.Comm
{
    public enum InvokeEncapTypeEnum
    {
        ByPcta,     // 触发调用方式：Pcta
        ByCad,      // 触发调用方式：CAD
        BySimulator,// 触发调用方式：Simulator
        Null        // 未知
    }
}
