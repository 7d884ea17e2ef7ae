/*
 * Root of the "pcbuser" section, holding one Vault element whose only setting is its Name.
 */
using SolidworksPCBCommon.Configs.Attributes;
using SolidworksPCBCommon.Configs.Elements;

namespace SolidworksPCBCommon.Configs.Sections
{
    [ConfigurationSection("pcbuser")]
    public class UserConfigurationSection : BasicConfigSection
    {
        [Configuration("Vault")]
        public VaultConfig Vault { get; set; }

    }
    public class VaultConfig : BasicConfigElement
    {
        [Configuration("Name")]
        public string Name { get; set; }
    }
}
