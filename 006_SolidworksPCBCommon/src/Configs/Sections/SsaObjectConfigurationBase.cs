/*
 * Common SSA settings for a file or folder model. ModelId is the primary key that
 * FindObjectByModelId searches, and ToSwPdm and FromSwPdm each supply the target context for one
 * mapping direction. SsaFolderConfiguration adds two bool flags named after FolderConfiguration's
 * string settings.
 */
using SolidworksPCBCommon.Configs.Attributes;
using SolidworksPCBCommon.Configs.Elements;

namespace SolidworksPCBCommon.Configs.Sections
{
    public class SsaObjectConfigurationBase : BasicConfigElement
    {
        [Configuration("ModelId", IsRequired = true, IsPrimaryKey = true)]
        public string ModelId { get; set; }

        [Configuration("NameRule", IsRequired = false)]
        public bool NameRule { get; set; }

        [Configuration("NameRuleEdit", IsRequired = false, DefaultValue = true)]
        public bool NameRuleEdit { get; set; }

        [Configuration("UIName", IsRequired = false)]
        public string UIName { get; set; }

        [Configuration("ToSwPdm")]
        public SsaAllowedContextsConfiguration ToSwPdm { get; set; }

        [Configuration("FromSwPdm")]
        public SsaAllowedContextsConfiguration FromSwPdm { get; set; }
    }

    public class SsaFolderConfiguration : SsaObjectConfigurationBase
    {
        [Configuration("DefaultRootFolder", IsRequired = false)]
        public bool DefaultRootFolder { get; set; }

        [Configuration("FolderPath", IsRequired = false)]
        public bool FolderPath { get; set; }
    }
}
