/*
 * Base for config elements. The constructor hands the runtime type to the default-value helper,
 * and the provider calls PostDeserialize after it has read the element's properties.
 */
using SolidworksPCBCommon.Configs.Attributes;
using System.Windows.Forms;
using System.Xml.Serialization;

namespace SolidworksPCBCommon.Configs.Elements
{
    public class BasicConfigElement
    {
        public BasicConfigElement()
        {
            ConfigReflectionHelper.SetupDefaultVaues(this, GetType());
        }
        public virtual void PostDeserialize() { }
    }
}
