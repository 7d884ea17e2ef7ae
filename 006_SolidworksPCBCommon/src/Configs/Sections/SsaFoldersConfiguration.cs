/*
 * Collection of SSA folder entries. FindObjectByModelId checks this collection before the file
 * collection, using the ModelId as the indexer key.
 */
using SolidworksPCBCommon.Configs.Attributes;
using SolidworksPCBCommon.Configs.Elements;

namespace SolidworksPCBCommon.Configs.Sections
{
    [ConfigCollection("Folder", ElementsTypeName = "SsaFolderConfiguration")]
    public class SsaFoldersConfiguration : BasicConfigCollection
    {
        public override BasicConfigElement CreateNewElement()
        {
            return new SsaFolderConfiguration();
        }

        public new SsaFolderConfiguration this[string name]
        {
            get { return (SsaFolderConfiguration)GetElement(name); }
        }
    }
}
