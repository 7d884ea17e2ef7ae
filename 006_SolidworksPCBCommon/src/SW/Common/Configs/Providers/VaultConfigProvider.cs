/*
 * Reads and writes configuration sections as strings in one named dictionary on the vault
 * connection passed in; that dictionary is looked up, or created, on every call.
 */
using SolidworksPCBCommon.Configs.Providers;

namespace SW.Common.Configs.Providers
{
     public class VaultConfigProvider : BasicConfigProvider
    {
        /// <summary>
        /// Held as dynamic, so the dictionary methods are bound at run time. A storage object that
        /// lacks them fails only when a call is made.
        /// </summary>
        private dynamic _epdmConnection;

        public VaultConfigProvider(object configStorage) : base(configStorage)
        {
            _epdmConnection = configStorage;
        }

        public override string LoadConfigAsString(string sourceName)
        {
            dynamic dict = _epdmConnection.GetOrCreateDictionary("SWPCB_SWPDM_Connector_Settings");
            return _epdmConnection.GetDictionaryString(dict, sourceName);
        }

        public override void SaveConfig(string sourceName, string sectonString)
        {
            dynamic dict = _epdmConnection.GetOrCreateDictionary("SWPCB_SWPDM_Connector_Settings");
            _epdmConnection.SetDictionaryString(dict, sourceName, sectonString);
        }
    }
}
