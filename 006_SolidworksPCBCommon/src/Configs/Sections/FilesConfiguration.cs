/*
 * Collection of file mapping entries. CreateNewElement supplies a FileConfiguration for each
 * "File" element, and the name indexer casts whatever GetElement returns to that type.
 */
using SolidworksPCBCommon.Configs.Attributes;
using SolidworksPCBCommon.Configs.Elements;

namespace SolidworksPCBCommon.Configs.Sections
{
    [ConfigCollection("File", ElementsTypeName = "FileConfiguration")]
    public class FilesConfiguration : BasicConfigCollection
    {
        public override BasicConfigElement CreateNewElement()
        {
            return new FileConfiguration();
        }

        public new FileConfiguration this[string name]
        {
            get { return (FileConfiguration)GetElement(name); }
        }
    }
}
