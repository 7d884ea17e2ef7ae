using System;

namespace SolidworksPCBCommon.Configs.Attributes
{
    // This  attribute is necessary to set for all classes, that should be mapped to configuration
    // Name of configuration section in XML
    public class ConfigurationSectionAttribute : Attribute
    {
        private readonly string _sectionName;

        /// <summary>
        /// Matched case-sensitively both when finding the class and when locating the element in
        /// XML.
        /// </summary>
        public string SectionName { get { return _sectionName; } }

        public ConfigurationSectionAttribute(string sectionName)
        {
            _sectionName = sectionName;
        }
    }
}
