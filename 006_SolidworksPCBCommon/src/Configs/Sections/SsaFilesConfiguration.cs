/*
 * Collection of SSA file entries, looked up by ModelId through FindObjectByModelId.
 * SsaFileConfiguration holds bool flags under the same names that FileConfiguration uses for its
 * string settings. DoExportAllowed defaults to true and FileMask to false.
 */
using SolidworksPCBCommon.Configs.Attributes;
using SolidworksPCBCommon.Configs.Elements;

namespace SolidworksPCBCommon.Configs.Sections
{
    [ConfigCollection("File", ElementsTypeName = "SsaFileConfiguration")]
    public class SsaFilesConfiguration : BasicConfigCollection
    {
        public override BasicConfigElement CreateNewElement()
        {
            return new SsaFileConfiguration();
        }

        public new SsaFileConfiguration this[string name]
        {
            get { return (SsaFileConfiguration)GetElement(name); }
        }
    }

    public class SsaFileConfiguration : SsaObjectConfigurationBase
    {
        [Configuration("SubFolder", IsRequired = false)]
        public bool SubFolder { get; set; }

        [Configuration("Extension", IsRequired = false)]
        public bool Extension { get; set; }

        [Configuration("DoExportAllowed", IsRequired = false, DefaultValue = true)]
        public bool DoExportAllowed { get; set; }

        [Configuration("FileMask", IsRequired = false, DefaultValue = false)]
        public bool FileMask { get; set; }
    }
}
