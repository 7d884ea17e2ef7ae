/*
 * Static factory methods that each build one kind of BasicConfigProvider (file, resource or
 * vault), passing the optional root or connection straight to its constructor, so callers only see
 * the base type.
 */
using SolidworksPCBCommon.Configs.Providers;
using SW.Common.Configs.Providers;

namespace SolidworksPCBCommon.Configs
{
    public class ConfigProviderFactory
    {
        public static BasicConfigProvider GetFileConfigProvider(string configRoot = null)
        {
            return new FileConfigProvider(configRoot);
        }


        public static BasicConfigProvider GetResourceConfigProvider(string configRoot = null)
        {
            return new ResourceConfigProvider(configRoot);
        }

        public static BasicConfigProvider GetVaultConfigProvider(object epmConnection = null)
        {
            return new VaultConfigProvider(epmConnection);
        }
    }
}
