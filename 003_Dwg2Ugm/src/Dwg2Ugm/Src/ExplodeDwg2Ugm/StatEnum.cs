namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// Stage of the one conversion task the generator runs at a time (Status.mStatEnum); a new
    /// Status starts Idle.
    /// </summary>
    public enum StatEnum
    {
        Idle,
        ReceivedTaskReq,
        Initializing,
        Resolving,
        Uploading,
        Success,
        Fail
    }
}
