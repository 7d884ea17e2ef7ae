/*
 * Settings for one file mapping entry. The constructor sets ObjectType to File, and DoExport
 * defaults to true when the attribute is absent.
 */
using SolidworksPCBCommon.Configs.Attributes;
using SolidworksPCBCommon.Configs.Elements;

namespace SolidworksPCBCommon.Configs.Sections
{
    public class FileConfiguration : ObjectConfigurationBase
    {
        public FileConfiguration()
        {
            ObjectType = MappingObjectType.File;
        }

        [Configuration("Extension", IsRequired = false)]
        public string Extension { get; set; }

        [Configuration("SubFolder", IsRequired = false)]
        public string SubFolder { get; set; }

        [Configuration("DoExport", IsRequired = false, DefaultValue = true)]
        public bool DoExport { get; set; }

        [Configuration("FileMask", IsRequired = false, DefaultValue = "")]
        public string FileMask { get; set; }
    }
}
