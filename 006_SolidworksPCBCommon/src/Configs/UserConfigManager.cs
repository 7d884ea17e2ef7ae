/*
 * Reads and writes the per-user vault choice in pcbuser.config under the user's AppData folder. It
 * builds its own file provider for this instead of going through SWPDMConfigManager.
 */
using SolidworksPCBCommon.Configs.Providers;
using SolidworksPCBCommon.Configs.Sections;
using System;

namespace SolidworksPCBCommon.Configs
{
    public class UserConfigManager
    {
        public static string userSettingsDir = Helpers.PathHelper.ResolveEnvVariables(@"%AppData%\SOLIDWORKS\SOLIDWORKS PDM Integrations");
        public static string userConfigFileName = SWPDMConfigManager.GetConfigName(SWPDMConfigManager.USER);
        /// <summary>
        /// This is a rooted path, so the file provider uses it as given instead of combining it
        /// with its storage folder.
        /// </summary>
        public static string userConfigFullPath = System.IO.Path.Combine(userSettingsDir, userConfigFileName);

        public static string GetVault(bool interactive = true)
        {
            var fileConfigProvider = ConfigProviderFactory.GetFileConfigProvider(userSettingsDir);
            UserConfigurationSection userConfig = null;
            try
            {
                // Any exception, such as malformed XML or a missing section, is swallowed and
                // treated as no stored vault.
                userConfig = fileConfigProvider.LoadConfigSection(userConfigFullPath, SWPDMConfigManager.USER) as UserConfigurationSection;
            }
            catch (Exception)
            {
            }

            // Returns an empty string whenever no vault name is stored.
            if (userConfig != null && !String.IsNullOrWhiteSpace(userConfig.Vault.Name))
            {
                return userConfig.Vault.Name;
            }
            return "";
        }

        public static void SaveUserConfig(string vaultName)
        {
            var fileConfigProvider = ConfigProviderFactory.GetFileConfigProvider(userSettingsDir);

            UserConfigurationSection userConfig = new UserConfigurationSection();
            // Builds a fresh section holding only the vault, so saving replaces the whole file
            // rather than merging with it.
            userConfig.Vault = new VaultConfig() { Name = vaultName };

            
            string config = fileConfigProvider.SerializeSectionToString(userConfig);

            // Writes without the XML declaration that SWPDMConfigManager.SaveConfigurationSection
            // prepends.
            fileConfigProvider.SaveConfig(userConfigFullPath, config);
        }
    }
}
