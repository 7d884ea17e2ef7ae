// Stand-in for the SWPCB-SWPDM administration tool (a host program not in the tree): writes a configuration file of the PCB <-> PDM
// connector into the vault dictionary SWPCB_SWPDM_Connector_Settings (key = the file name, e.g. swpcb-swpdm.config), through the
// script engine's own vault calls (CSWPDMConnector via 006's VaultConfigProvider), reads it back and makes the vault folders that the
// swpcb-swpdm configuration starts from (each Folder's DefaultRootFolder).
//   mono SwpcbAdmin.exe [config file, default xml/swpcb-swpdm.config of the install folder] [vault name]
using System;
using System.IO;
using DortaNia;
using SolidworksPCBCommon.Configs;
using SolidworksPCBCommon.Helpers;

namespace SwpcbAdmin
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string file = args.Length > 0 ? args[0] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "xml", "swpcb-swpdm.config");
            string message;
            bool ok = WriteConfiguration(file, args.Length > 1 ? args[1] : null, out message);
            (ok ? Console.Out : Console.Error).WriteLine(message);
            return ok ? 0 : 1;
        }

        /// <summary>Connects to the vault (null = the default vault) and stores the file's text under its file name.</summary>
        public static bool WriteConfiguration(string file, string vaultName, out string message)
        {
            if (!File.Exists(file)) { message = "No such file: " + file; return false; }
            if (!CUtilities.initApplication()) { message = "The script engine could not be initialised"; return false; }
            CGlobal.UiProvider = new WinMsgUserInteractionProvider(CGlobal.ResourceProvider, false);
            if (!IntegrationLogic.connect(null, vaultName)) { message = "Cannot connect to the vault"; return false; }
            string key = Path.GetFileName(file), text = File.ReadAllText(file);
            var vault = ConfigProviderFactory.GetVaultConfigProvider(CGlobal.xplmSwPdm);
            vault.SaveConfig(key, text);
            bool ok = vault.LoadConfigAsString(key) == text;
            // the vault folders the configuration starts from (a folder's DefaultRootFolder) are made as the administrator would make them
            if (ok && key == SWPDMConfigManager.GetConfigName(SWPDMConfigManager.SWPCB_SWPDM) && SWPDMConfigManager.SwpcbConfig(true)?.Folders is SolidworksPCBCommon.Configs.Sections.FoldersConfiguration folders)
                foreach (SolidworksPCBCommon.Configs.Sections.FolderConfiguration f in folders)
                    if (!string.IsNullOrWhiteSpace(f.DefaultRootFolder))
                        ok &= CGlobal.xplmSwPdm.CreateFolder(Path.IsPathRooted(f.DefaultRootFolder) ? f.DefaultRootFolder : Path.Combine(CGlobal.LocalVaultDir, f.DefaultRootFolder)) != null;
            message = ok ? $"{key} written to the dictionary {SWPDMConfigManager.SWPDM_DICTIONARY_NAME} of the vault {CGlobal.CurrentVaultName} ({CGlobal.LocalVaultDir})"
                         : $"{key} could not be written to the vault {CGlobal.CurrentVaultName}";
            return ok;
        }
    }
}
