/*
 * Reads config text from resources embedded in the executing assembly, using ConfigStorage as a
 * name prefix. Saving is refused.
 */
using System;
using System.IO;
using System.Reflection;

namespace SolidworksPCBCommon.Configs.Providers
{
    public class ResourceConfigProvider : BasicConfigProvider
    {
        public ResourceConfigProvider(object configStorage) : base(configStorage) { }

        public override string LoadConfigAsString(string sourceName)
        {
            if (!string.IsNullOrWhiteSpace(ConfigStorage.ToString()))
            {
                // Builds the manifest resource name. For example, storage SolidworksPCBCommon and
                // name ssa.config give SolidworksPCBCommon.ssa.config.
                sourceName = ConfigStorage + "." + sourceName;
            }
            // Only resources embedded in the assembly that holds this code are found. A missing
            // resource returns an empty string, which the base class reads as no section.
            using (var stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(sourceName))
            {
                if (stream == null)
                {
                    return "";
                }
                using (var reader = new StreamReader(stream))
                {
                    return reader.ReadToEnd();
                }
            }
        }

        public override void SaveConfig(string sourceName, string sectonString)
        {
            // Because this throws, a manager initialized with this provider cannot save sections.
            throw new NotSupportedException("Embedded resource configuration is read-only");
        }
    }
}
