/*
 * Finds file and folder configurations that have no name rule while the SSA model configuration
 * with the same ModelId requires one. It reports each of them as a NameRuleNotSet error. File
 * results come before folder results in the one returned list.
 */
using System.Collections.Generic;
using System.Linq;
using SolidworksPCBCommon.Configs.Elements;
using SolidworksPCBCommon.Configs.Sections;

namespace SolidworksPCBCommon.Configs
{
    /// <summary>
    /// Pairs the configuration entry that failed with the kind of issue found.
    /// </summary>
    public class FileFolderValidationError
    {
        public ObjectConfigurationBase FileFolder;
        public ValidationIssue ValidationIssue;
    }

    public static class ConfigValidator
    {
        /// <summary>
        /// A null files or folders collection is skipped. ssa is dereferenced only for entries
        /// whose name rule is empty.
        /// </summary>
        public static List<FileFolderValidationError> CheckFilesFoldersNameRules(FilesConfiguration files, FoldersConfiguration folders, SsaConfigurationSection ssa)
        {
            var result = new List<FileFolderValidationError>();
            if (files!=null)
            {
                CheckFileOrFolderNameRules(files, ssa, result);
            }
            if (folders != null)
            {
                CheckFileOrFolderNameRules(folders, ssa, result);
            }
            return result;
        }

        private static void CheckFileOrFolderNameRules(BasicConfigCollection filesOrFolders, SsaConfigurationSection ssa, List<FileFolderValidationError> result)
        {
            foreach (ObjectConfigurationBase fileConfiguration in filesOrFolders)
            {
                if (fileConfiguration.NameRule.IsEmpty())
                {
                    // Folder entries are looked up in ssa.Folders and everything else in
                    // ssa.Files. The first SSA entry with an equal ModelId is used.
                    SsaObjectConfigurationBase modelConfiguration =
                        (filesOrFolders is FoldersConfiguration ? (BasicConfigCollection)ssa.Folders : ssa.Files).Cast<SsaObjectConfigurationBase>().FirstOrDefault(m => fileConfiguration.ModelId.EqualsWith(m.ModelId));
                    if (modelConfiguration != null && modelConfiguration.NameRule) // for files with modelID not configured in SSA skip this check
                    {
                        result.Add(new FileFolderValidationError{ValidationIssue = ValidationIssue.NameRuleNotSet, FileFolder = fileConfiguration});
                    }
                }
            }
        }
    }
}
