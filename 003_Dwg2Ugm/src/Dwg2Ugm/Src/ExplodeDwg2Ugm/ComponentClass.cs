namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// Kind of the component the serializer is collecting between StartComponentClass and
    /// EndComponentClass; None when no component is open.
    /// </summary>
    public enum ComponentClass
    {
        None,
        Note,
        FirstImpx,
        LastBlockRef
    }
}
