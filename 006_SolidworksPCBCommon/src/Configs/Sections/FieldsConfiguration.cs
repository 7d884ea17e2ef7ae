/*
 * Collection of Field entries, read from Field child tags as FieldConfiguration instances keyed by
 * their Cad value.
 */
using SolidworksPCBCommon.Configs.Attributes;
using SolidworksPCBCommon.Configs.Elements;

namespace SolidworksPCBCommon.Configs.Sections
{
    [ConfigCollection("Field", ElementsTypeName = "FieldConfiguration")]
    public class FieldsConfiguration : BasicConfigCollection
    {
        public ObjectConfigurationBase ParentObjectConfig { get; set; }

        public override BasicConfigElement CreateNewElement()
        {
            return new FieldConfiguration();
        }

        /// <summary>
        /// Typed indexer that hides the base one and returns null for an unknown key.
        /// </summary>
        public FieldConfiguration this[string name] { get { return (FieldConfiguration)GetElement(name); } }
    }
}
