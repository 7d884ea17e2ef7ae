namespace SolidworksPCBCommon.Rules
{
    /// <summary>
    /// Direction of a mapping as used by rule evaluation.
    /// </summary>
    public enum MappingDirection
    {
        ToPLM,
        FromPLM
    }
}
