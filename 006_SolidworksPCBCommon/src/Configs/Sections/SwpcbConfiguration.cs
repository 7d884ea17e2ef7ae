/*
 * Root of the "swpcb-swpdm" section: optional BOM, library, general and output settings, plus the
 * folder and file mapping collections. The four optional elements are marked as not nullable.
 */
using SolidworksPCBCommon.Configs.Attributes;
using SolidworksPCBCommon.Configs.Elements;

namespace SolidworksPCBCommon.Configs.Sections
{
    [ConfigurationSection("swpcb-swpdm")]
    public class SwpcbConfigurationSection : BasicConfigSection
    {
        [Configuration("Bom", IsRequired = false, IsNullable = false)]
        public SWPCBBomConfiguration Bom { get; set; }

        [Configuration("Library", IsRequired = false, IsNullable = false)]
        public SWPCBLibraryConfiguration Library { get; set; }

        [Configuration("General", IsRequired = false, IsNullable = false)]
        public SWPCBGeneralConfiguration General { get; set; }

        [Configuration("Outputs", IsRequired = false, IsNullable = false)]
        public SWPCBOutputsConfiguration Outputs { get; set; }

        [Configuration("Folders")]
        public FoldersConfiguration Folders { get; set; }

        [Configuration("Files")]
        public FilesConfiguration Files { get; set; }
    }

    public class SWPCBOutputsConfiguration : BasicConfigElement
    {
        [Configuration("AllowedOutputs", IsRequired = false)]
        public string AllowedOutputs { get; set; }
    }

    public class SWPCBGeneralConfiguration : BasicConfigElement
    {
        [Configuration("UseDefaultRootFolder", IsRequired = false)]
        public bool UseDefaultRootFolder { get; set; }
    }

    public class SWPCBLibraryConfiguration : BasicConfigElement
    {
        [Configuration("LibraryFolder", IsRequired = false)]
        public string LibraryFolder { get; set; }
    }

    /// <summary>
    /// Declared with no members, so the Bom element holds no values of its own.
    /// </summary>
    public class SWPCBBomConfiguration : BasicConfigElement
    {
    }
}
