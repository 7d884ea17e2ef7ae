using System;
using System.Linq;

namespace SolidworksPCBCommon.Configs.Attributes
{
    // This attribute should be set for properties of the class, that should be 
    // mapped to configuration settings. Please note that all properties, that 
    // have this attribute  will be loaded from configuration. Default values shoud be always set
    public class ConfigurationAttribute : Attribute
    {

        /// <summary>
        /// Name is matched case-insensitively against XML attribute and element names when reading,
        /// and written exactly as given.
        /// </summary>
        private string _name = string.Empty;
        private object _defaultValue;
        private bool _isRequired;
        private bool _isNullable = true;
        private bool _isPrimaryKey;

        public string Name { get { return _name; } }

        public bool IsRequired { get { return _isRequired; } set { _isRequired = value; } }

        /// <summary>
        /// Applied by the element constructors, so an absent XML value keeps this default.
        /// </summary>
        public object DefaultValue { get { return _defaultValue; } set { _defaultValue = value; } }

        public bool IsNullable { get { return _isNullable; } set { _isNullable = value; } }

        /// <summary>
        /// Marks the property whose string value keys entries inside a collection.
        /// </summary>
        public bool IsPrimaryKey { get { return _isPrimaryKey; } set { _isPrimaryKey = value; } }

        public ConfigurationAttribute(string attributeName)
        {
            _name = attributeName;
        }
    }
}
