namespace SolidworksPCBCommon.Rules
{
    /// <summary>
    /// Direction of a mapping as used by rule evaluation.
    /// </summary>
    public enum MappingDirection
    {
        ToPLM,
        FromPLM,
        // Names seen from the design side for the same two directions.
        FromCAD = ToPLM,
        ToCAD = FromPLM
    }
}
