/*
 * Attribute placed on a collection class that names the XML tag of each entry and, through
 * ElementsTypeName, the element class that the provider looks up by name when reading or writing
 * entries.
 */
using System;

namespace SolidworksPCBCommon.Configs.Attributes
{
    public class ConfigCollection : Attribute
    {
        private string _elementsTagName = string.Empty;
        private string _elementsTypeName = string.Empty;

        public string ElementsTagName { get { return _elementsTagName; } set { _elementsTagName = value; } }

        public string ElementsTypeName { get { return _elementsTypeName; } set { _elementsTypeName = value; } }

        /// <summary>
        /// Only the tag is set here, so ElementsTypeName stays empty unless it is given as a named
        /// argument on the attribute.
        /// </summary>
        public ConfigCollection(string elementsTagName)
        {

            _elementsTagName = elementsTagName;
        }
    }
}
