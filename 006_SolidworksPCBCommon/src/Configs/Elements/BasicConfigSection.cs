/*
 * Base for a top-level config section. The section name comes from a ConfigurationSectionAttribute
 * on the subclass. The provider calls PreSerialize before writing the section and PostDeserialize
 * after reading it.
 */
using SolidworksPCBCommon.Configs.Attributes;
using System.Linq;

namespace SolidworksPCBCommon.Configs.Elements
{
    public class BasicConfigSection
    {
        #region Properties

        [Configuration("ConfigVersion")]
        public string ConfigVersion { get; set; }

        #endregion

        public BasicConfigSection() {
            ConfigReflectionHelper.SetupDefaultVaues(this, GetType());
        }

        public string GetSectionName()
        {
            // Returns null when the subclass has no attribute; SerializeSectionToString then
            // throws an ArgumentException.
            ConfigurationSectionAttribute attribute = GetType().GetCustomAttributes(typeof(ConfigurationSectionAttribute), true).FirstOrDefault() as ConfigurationSectionAttribute;
            if (attribute == null)
            {
                return null;
            }
            return attribute.SectionName;
        }

        public virtual void PreSerialize()
        {
            // Overwrites ConfigVersion on every save, so whatever value was read is replaced when
            // the section is written back. An override that does not call base leaves the value as
            // it was read.
            ConfigVersion = "2022 SP0";
        }

        public virtual void PostDeserialize() { }
    }
}
