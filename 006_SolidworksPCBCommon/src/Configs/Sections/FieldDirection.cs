/*
 * Enums for field access modes and for the two directions a field can map between CAD and PDM.
 */
namespace SolidworksPCBCommon.Configs.Sections
{
    public enum FieldDirection
    {
        Create,
        Write,
        Search,
        Any
    }

    public enum FieldMappingDirection
    {
        ToPdm,
        FromPdm,
        Cad2Pdm = ToPdm
    }
}
