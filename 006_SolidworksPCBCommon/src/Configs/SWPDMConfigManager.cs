/*
 * Static registry that loads config sections through the single provider set by Init and caches
 * them by section key. Init must be called first. The typed accessors build the source name as the
 * key plus .config and return the cached section unless forceRead is set. When the provider finds
 * nothing, they can fall back to embedded resource defaults. Saving serializes a section with an
 * XML declaration and writes it under a name taken from the section's attribute.
 */
using SolidworksPCBCommon.Configs.Elements;
using SolidworksPCBCommon.Configs.Providers;
using SolidworksPCBCommon.Configs.Sections;
using System;
using System.Collections.Generic;
using System.Text;

namespace SolidworksPCBCommon.Configs
{
    public class SWPDMConfigManager
    {
        private const string SSA = "ssa";
        public const string USER = "pcbuser";
        public const string SWPCB = "swpcb";
        public const string SWDM = "swpdm";
        public const string CONFIG_EXTENSION = ".config";

        public const string SWPCB_SWPDM = "swpcb-swpdm";
        private const string LOG = "log";

        public const string DEFAULT_CONFIGS_PATH = "SolidworksPCBCommon";

        /// <summary>
        /// Cache keyed by section key. Init replaces it with an empty dictionary, dropping any
        /// sections loaded before.
        /// </summary>
        protected static Dictionary<string, BasicConfigSection> configSections;

        private static BasicConfigProvider _configProvider;
        private static bool _readFromResourceIfAbsent;

        #region Dictionary Names

        public const string SWPDM_DICTIONARY_NAME = "SWPCB_SWPDM_Connector_Settings";

        #endregion


        /// <summary>
        /// Calling Init again also clears the cache, so every section is read again through the new
        /// provider.
        /// </summary>
        public static void Init(BasicConfigProvider defaultConfigProvider, bool readFromResourceIfAbsent = false)
        {
            _configProvider = defaultConfigProvider;
            _readFromResourceIfAbsent = readFromResourceIfAbsent;
            configSections = new Dictionary<string, BasicConfigSection>();
        }

        public static bool IsInitialized()
        {
            return _configProvider != null && configSections != null;
        }

        public static BasicConfigProvider GetConfigProvider()
        {
            return _configProvider;
        }

        public static SsaConfigurationSection SsaConfig(bool forceRead = false)
        {
            return GetConfigurationSection(GetConfigName(SSA), SSA, forceRead) as SsaConfigurationSection;
        }

        public static UserConfigurationSection UserConfig(bool forceRead = false)
        {
            return GetConfigurationSection(GetConfigName(USER), USER, forceRead) as UserConfigurationSection;
        }

        public static SwpcbConfigurationSection SwpcbConfig(bool forceRead = false)
        {
            // The swpcb-swpdm key serves as both the file name stem and the section tag to look
            // for.
            return GetConfigurationSection(GetConfigName(SWPCB_SWPDM), SWPCB_SWPDM, forceRead) as SwpcbConfigurationSection;
        }


        private static BasicConfigSection GetConfigurationSection(string sourceName, string sectionKey, bool forceRead)
        {

            if (!IsInitialized())
            {
                throw new ArgumentException("Config manager is not initialized. Call Init first");
            }

            // forceRead bypasses the cache and reads again; the result replaces the cached entry
            // only when a section was found.
            if (!forceRead && configSections.ContainsKey(sectionKey))
            {
                return configSections[sectionKey];
            }

            var config = _configProvider.LoadConfigSection(sourceName, sectionKey);

            // Looks for the same source name among the embedded resources under
            // DEFAULT_CONFIGS_PATH, for example SolidworksPCBCommon.ssa.config.
            if (config == null && _readFromResourceIfAbsent)
            {
                config = ConfigProviderFactory
                            .GetResourceConfigProvider(DEFAULT_CONFIGS_PATH)
                            .LoadConfigSection(sourceName, sectionKey);
            }

            // A null result is not cached, so the next call asks the provider again. An exception
            // thrown because the section tag is missing is passed on to the caller.
            if (config != null)
            {
                configSections[sectionKey] = config;
            }
            return config;
        }

        public static string GetConfigName(string sectionKey)
        {
            // For example, pcbuser gives pcbuser.config.
            return sectionKey + CONFIG_EXTENSION;
        }

        public static void SaveConfigurationSection(BasicConfigSection section)
        {
            // Only the provider is checked here, unlike IsInitialized; saving does not touch the
            // section cache.
            if (_configProvider == null)
            {
                throw new ArgumentException("Config manager is not initialized. Call Init first");
            }
            var sb = new StringBuilder();
            sb.AppendLine(@"<?xml version=""1.0"" encoding=""utf-8"" ?>");
            sb.AppendLine(_configProvider.SerializeSectionToString(section));
            // The file name comes from the section attribute, so it matches the name the accessors
            // load only when that attribute equals the key the accessor passes.
            _configProvider.SaveConfig(GetConfigName(section.GetSectionName()), sb.ToString());
        }
    }
}
