/*
 * Allowed-context settings for one mapping direction of an SSA object. TargetContext is the value
 * GetTargetContext returns for ToSwPdm or FromSwPdm. AllowPropertyMapping defaults to true, and
 * the collection holds named SsaAllowedContextConfiguration entries.
 */
using SolidworksPCBCommon.Configs.Attributes;
using SolidworksPCBCommon.Configs.Elements;

namespace SolidworksPCBCommon.Configs.Sections
{
    [ConfigCollection("AllowedContext", ElementsTypeName = "SsaAllowedContextConfiguration")]
    public class SsaAllowedContextsConfiguration : BasicConfigCollection
    {
        [Configuration("TargetContext", IsRequired = false)]
        public string TargetContext { get; set; }

        [Configuration("AllowPropertyMapping", IsRequired = false, DefaultValue = true)]
        public bool AllowPropertyMapping { get; set; }

        public override BasicConfigElement CreateNewElement()
        {
            return new SsaAllowedContextConfiguration();
        }

        public new SsaAllowedContextConfiguration this[string name]
        {
            get { return (SsaAllowedContextConfiguration)GetElement(name); }
        }
    }

    /// <summary>
    /// A single allowed context, identified only by its Name primary key.
    /// </summary>
    public class SsaAllowedContextConfiguration : BasicConfigElement
    {
        [Configuration("Name", IsRequired = true, IsPrimaryKey = true)]
        public string Name { get; set; }
    }
}
