/*
 * Collection of SSA contexts, each keyed by ModelId and carrying its own field settings.
 * FindVariableConfiguration first picks a context through this indexer, then looks the field up
 * inside it.
 */
using SolidworksPCBCommon.Configs.Attributes;
using SolidworksPCBCommon.Configs.Elements;

namespace SolidworksPCBCommon.Configs.Sections
{
    [ConfigCollection("Context", ElementsTypeName = "SsaContextConfiguration")]
    public class SsaContextsConfiguration : BasicConfigCollection
    {
        public override BasicConfigElement CreateNewElement()
        {
            return new SsaContextConfiguration();
        }

        public new SsaContextConfiguration this[string modelId]
        {
            get { return (SsaContextConfiguration)GetElement(modelId); }
        }
    }

    public class SsaContextConfiguration : BasicConfigElement
    {
        [Configuration("ModelId", IsRequired = true, IsPrimaryKey = true)]
        public string ModelId { get; set; }

        [Configuration("Fields", IsRequired = false)]
        public SsaFieldsConfiguration Fields { get; set; }

        /// <summary>
        /// Returns the ModelId, so string formatting of a context shows its key.
        /// </summary>
        public override string ToString()
        {
            return ModelId;
        }
    }
}
