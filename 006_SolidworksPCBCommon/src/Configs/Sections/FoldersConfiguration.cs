/*
 * Collection of folder mapping entries. CreateNewElement supplies a FolderConfiguration for each
 * "Folder" element, and the name indexer casts what GetElement returns to that type.
 */
using SolidworksPCBCommon.Configs.Attributes;
using SolidworksPCBCommon.Configs.Elements;

namespace SolidworksPCBCommon.Configs.Sections
{
    [ConfigCollection("Folder", ElementsTypeName = "FolderConfiguration")]
    public class FoldersConfiguration : BasicConfigCollection
    {
        public override BasicConfigElement CreateNewElement()
        {
            return new FolderConfiguration();
        }

        public new FolderConfiguration this[string name]
        {
            get { return (FolderConfiguration)GetElement(name); }
        }
    }
}
