/*
 * Settings for one folder mapping entry. The constructor sets ObjectType to Folder, and the two
 * optional strings hold a default root folder and a folder path.
 */
using SolidworksPCBCommon.Configs.Attributes;
using SolidworksPCBCommon.Configs.Elements;

namespace SolidworksPCBCommon.Configs.Sections
{
    public class FolderConfiguration : ObjectConfigurationBase
    {
        public FolderConfiguration()
        {
            ObjectType = MappingObjectType.Folder;
        }

        [Configuration("DefaultRootFolder", IsRequired = false)]
        public string DefaultRootFolder { get; set; }

        [Configuration("FolderPath", IsRequired = false)]
        public string FolderPath { get; set; }
    }
}
