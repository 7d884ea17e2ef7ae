/*
 * Reads and writes config text as files. Relative names are resolved against the folder held in
 * ConfigStorage, and rooted paths are used as given.
 */
using SolidworksPCBCommon.Configs.Elements;
using System;
using System.IO;

namespace SolidworksPCBCommon.Configs.Providers
{
    public class FileConfigProvider : BasicConfigProvider
    {
        public FileConfigProvider(string configStorage) : base(configStorage) { }

        public override string LoadConfigAsString(string sourceName)
        {
            var fullSectionPath = GetFullPath(sourceName);
            if (!File.Exists(fullSectionPath))
            {
                // An absent file yields an empty string, which LoadConfigSection treats as no
                // section and answers with null.
                return "";
            }

            return File.ReadAllText(fullSectionPath);
        }

        private string GetFullPath(string sourceName)
        {
            var fullSectionPath = sourceName;
            if (!Path.IsPathRooted(sourceName))
            {
                // With empty storage, a relative name stays relative to the process working
                // directory. For example, storage C:\cfg and name ssa.config give
                // C:\cfg\ssa.config.
                fullSectionPath = String.IsNullOrWhiteSpace(ConfigStorage.ToString()) ? sourceName : Path.Combine(ConfigStorage.ToString(), sourceName);
            }
            return fullSectionPath;
        }

        public override void SaveConfig(string sourceName, string sectonString)
        {
            var fullPath = GetFullPath(sourceName);

            var down = Path.GetDirectoryName(fullPath);
            // Creates the missing parent folder first, because File.WriteAllText does not create
            // directories. A bare file name has an empty directory part and skips this step.
            if (!String.IsNullOrEmpty(down) && !Directory.Exists(down))
            {
                Directory.CreateDirectory(down);
            }

            File.WriteAllText(GetFullPath(sourceName), sectonString);
        }
    }
}
