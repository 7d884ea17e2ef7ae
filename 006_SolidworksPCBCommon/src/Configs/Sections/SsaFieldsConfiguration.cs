/*
 * Per-context field settings in the SSA section, keyed by Name. CanChangeRuleMappingDirection
 * reads ReadOnly and SerGen from these entries to refuse a direction change. The remaining flags
 * and the two validation strings are plain settings read elsewhere.
 */
using SolidworksPCBCommon.Configs.Attributes;
using SolidworksPCBCommon.Configs.Elements;

namespace SolidworksPCBCommon.Configs.Sections
{
    [ConfigCollection("Field", ElementsTypeName = "SsaFieldContextConfiguration")]
    public class SsaFieldsConfiguration : BasicConfigCollection
    {
        public override BasicConfigElement CreateNewElement()
        {
            return new SsaFieldContextConfiguration();
        }

        public new SsaFieldContextConfiguration this[string name]
        {
            get { return (SsaFieldContextConfiguration)GetElement(name); }
        }
    }

    public class SsaFieldContextConfiguration : BasicConfigElement
    {
        [Configuration("Name", IsRequired = true, IsPrimaryKey = true)]
        public string Name { get; set; }

        [Configuration("Value", IsRequired = false)]
        public bool Value { get; set; }

        /// <summary>
        /// The only flag here with an explicit default, which is true.
        /// </summary>
        [Configuration("ValueMandatory", IsRequired = false, DefaultValue = true)]
        public bool ValueMandatory { get; set; }

        [Configuration("PDMVariable", IsRequired = false)]
        public bool PDMVariable { get; set; }

        [Configuration("SerGen", IsRequired = false)]
        public bool SerGen { get; set; }

        [Configuration("ValidateRegex", IsRequired = false)]
        public string ValidateRegex { get; set; }

        [Configuration("ValidateErrorId", IsRequired = false)]
        public string ValidateErrorId { get; set; }
        [Configuration("ReadOnly", IsRequired = false)]
        public bool ReadOnly { get; set; }

        /// <summary>
        /// Returns Name, the entry's primary key.
        /// </summary>
        public override string ToString()
        {
            return Name;
        }
    }
}
