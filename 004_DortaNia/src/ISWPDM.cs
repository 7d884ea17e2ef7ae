/*
 * Declares the vault contract. It covers connecting to a named vault and reporting the chosen
 * vault, user and local path, and checking files out, in, or undoing a checkout. It also covers
 * refreshing file state, reading and writing file variables, managing folders and dictionaries,
 * and showing vault dialogs, search, folder cards and version pickers. Folder and dictionary calls
 * work with string ids, paths and keys. The undo-checkout command calls GetFileStateFromPdm before
 * reading ReservedInPlm and only then calls UndoCheckoutFile, so the checkout flag it tests is
 * current.
 */
using System.Runtime.InteropServices;
using GarleVo.SWPCB;
using System.Collections.Generic;
using SolidworksPCBCommon;
using XPlmDocument = CalroTec.IXPlmDocument;

namespace DortaNia
{
    #pragma warning disable IDE1006
    [ComVisible(false)]
    public interface ISWPdm
    #pragma warning restore IDE1006
    {     
        /// <summary>
        /// The bool reports success, and the out parameters return the vault that was selected, the
        /// connected user and the local vault folder.
        /// </summary>
        bool Connect(string vaultName, out string selectedVault, out string connectedUser, out string localVaultPath);

        void Disconnect();

        void CheckoutFile(ProjectFile fileToCheckout, bool interactive = false);

        /// <summary>
        /// The type parameter constrained to ProjectFile lets callers pass a list of a derived file
        /// type directly, because List&lt;T&gt; is not covariant.
        /// </summary>
        void CheckoutFiles<T>(List<T> filesToCheckout, bool interactive = false) where T : ProjectFile;

        void UndoCheckoutFile(ProjectFile projectFile, bool interactive = false);

        /// <summary>
        /// Check-in defaults to interactive, while checkout and undo-checkout default to
        /// non-interactive.
        /// </summary>
        void CheckInFiles<T>(List<T> filesToCheckin, bool interactive = true) where T : ProjectFile;

        void GetFilesStateFromPdm<T>(List<T> filesToRefresh) where T : ProjectFile;

        void GetFileStateFromPdm(ProjectFile fileToRefresh);

        void GetFilesVariables<T>(List<T> projectFiles, List<string> listOfVarNames) where T : ProjectFile;

        void SetFilesVariables<T>(List<T> projectFiles) where T : ProjectFile;

        void ShowInPdm(ProjectFile projectFile);

        void ShowSearch(string defaultFolder);

        int ShowFileVersionSelectionDlg(ProjectFile projectFile);

        void GetFileVersion(ProjectFile projectFile, string targetPath, int version = 0);

        string BrowseFile(string filter);

        BaseIntegrationObject BrowseFolder();

        BaseIntegrationObject CreateFolder(string fullPdmFolderPath);

        bool ShowAddFilesDialog<T>(List<T> filesList, bool interactive = true) where T : ProjectFile;

        void AddFiles<T>(List<T> filesList) where T : ProjectFile;

        void UpdatePdmLinksTree(ProjectFile projectFile);

        BaseIntegrationObject GetFolderDetails(string folderId, string folderPath = "");

        bool SetFolderVariables(string folderId, Dictionary<string, string> variables, string folderPath = "");

        List<ProjectFile> SearchForFiles(string fileNamePattern, string rootFolder = null);

        void ShowFolderCard(string folderId);

        string GetOrCreateDictionary(string dictionaryName);

        void SetDictionaryString(string dictionary, string key, string value);

        string GetDictionaryString(string dictionary, string key);
    }
}
