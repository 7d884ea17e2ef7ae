/*
 * Root of the "ssa" section, holding folder, file and context settings plus the lookups the
 * direction check uses. FindObjectByModelId searches folders before files, so a ModelId present in
 * both resolves to the folder entry. GetTargetContext returns an empty string for an unknown
 * ModelId, and null when the element for the chosen direction is absent.
 */
using SolidworksPCBCommon.Configs.Attributes;
using SolidworksPCBCommon.Configs.Elements;

namespace SolidworksPCBCommon.Configs.Sections
{
    [ConfigurationSection("ssa")]
    public class SsaConfigurationSection : BasicConfigSection
    {
        [Configuration("Folders")]
        public SsaFoldersConfiguration Folders { get; set; }

        [Configuration("Files")]
        public SsaFilesConfiguration Files { get; set; }

        [Configuration("Contexts")]
        public SsaContextsConfiguration Contexts { get; set; }

        public SsaObjectConfigurationBase FindObjectByModelId(string modelId)
        {
            SsaObjectConfigurationBase ret = Folders[modelId];
            if (ret == null)
            {
                ret = Files[modelId];
            }
            return ret;
        }

        public SsaFieldContextConfiguration FindVariableConfiguration(string context, string variable)
        {
            // Yields null when no context has that ModelId.
            return Contexts[context]?.Fields[variable];
        }

        public string GetTargetContext(string modelId, FieldMappingDirection mappingDirection)
        {
            SsaObjectConfigurationBase file = FindObjectByModelId(modelId);
            if (file == null)
            {
                return "";
            }

            if (mappingDirection == FieldMappingDirection.FromPdm)
            {
                return file.FromSwPdm?.TargetContext;
            }
            return file.ToSwPdm?.TargetContext;
        }
    }
}
