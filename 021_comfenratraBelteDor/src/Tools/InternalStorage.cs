/*
 * Saves and loads a parameter list as a small XML document in isolated storage scoped to the
 * current user and assembly. The file name can carry a suffix for the calling process, so each
 * process keeps its own settings. Config_Save and Config_Read must be given the same process name,
 * file name and transaction name for a saved list to be found again. Config_GetFileName reports
 * the store's folder.
 */
using System;
using System.IO;
using System.IO.IsolatedStorage;
using System.Reflection;
using SolmeTro;
using CalroTec;

namespace com.fenratra.BelteDor.Tools
{
    public class InternalStorage
    {
        public static void Config_Save(IParameterList paraList, String InvocatorProcessName, String configFileName = "FenraTraSavePreviewSettings.xml", String TransactionName = "Settings")
        {
            //local
            if (!String.IsNullOrEmpty(InvocatorProcessName))
            {
                // For example process "Edit" turns "FenraTraSavePreviewSettings.xml" into
                // "FenraTraSavePreviewSettings_Edit.xml"; reading must use the same process name to
                // find the file.
                configFileName = Path.GetFileNameWithoutExtension(configFileName) + "_" + InvocatorProcessName + Path.GetExtension(configFileName);
            }
            IsolatedStorageFile isoStore = IsolatedStorageFile.GetStore(IsolatedStorageScope.User | IsolatedStorageScope.Assembly, null, null);
            // FileMode.Create replaces any earlier file of the same name.
            using (StreamWriter write = new StreamWriter(new IsolatedStorageFileStream(configFileName, FileMode.Create, isoStore)))
            {
                // The parameter list's XML goes inside an Import element under a Transaction whose
                // Aliasname is TransactionName. Config_Read uses that name to find the list again.
                write.WriteLine("<FenraTra><Transaction><Aliasname>" + TransactionName + "</Aliasname><Import>" + paraList.toXMLString() + "</Import></Transaction></FenraTra>");
            }
        }

        public static IParameterList Config_Read(String InvocatorProcessName, String configFileName = "FenraTraSavePreviewSettings.xml", String TransactionName = "Settings")
        {
            CParameterList paraList;
            //local
            try
            {
                if (!String.IsNullOrEmpty(InvocatorProcessName))
                {
                    // This applies the same renaming as Config_Save, so the two build the same
                    // name for the same process.
                    configFileName = Path.GetFileNameWithoutExtension(configFileName) + "_" + InvocatorProcessName + Path.GetExtension(configFileName);
                }
                IsolatedStorageFile isoStore = IsolatedStorageFile.GetStore(IsolatedStorageScope.User | IsolatedStorageScope.Assembly, null, null);
                IsolatedStorageFileStream iso = new IsolatedStorageFileStream(configFileName, FileMode.Open, isoStore);
                String roottext = String.Empty;
                // Disposing the reader also closes the isolated storage stream.
                using (StreamReader read = new StreamReader(iso))
                {
                    roottext = read.ReadToEnd();
                }
                IXPlmUtilities FenraTraUtils = new CXPlmUtilitiesClass();
                // The cast with as gives null if the utility returns a list of another type.
                paraList = FenraTraUtils.GetXmlParameterListFromXMLString2(roottext, TransactionName, null) as CParameterList;
                return paraList;
            }
            catch (Exception)
            {
                // A missing file, unreadable XML or any other failure gives null instead of an
                // exception, so callers must handle a null result.
                return null;
            }
        }

        public static String Config_GetFileName()
        {
            IsolatedStorageFile isoStore = IsolatedStorageFile.GetStore(IsolatedStorageScope.User | IsolatedStorageScope.Assembly, null, null);

            Type t = isoStore.GetType();

            // RootDirectory is not public, so it is read by reflection; this returns the folder of
            // the store, not a file name. Mono's store names it Root.
            PropertyInfo rootDir = t.GetProperty("RootDirectory", BindingFlags.Instance | BindingFlags.NonPublic) ?? t.GetProperty("Root", BindingFlags.Instance | BindingFlags.NonPublic);

            // This returns the full path of the store's root folder for this user and assembly.
            String path = rootDir.GetValue(isoStore).ToString();

            return path;
        }
    }
}
