/*
 * Opens the data card of the vault folder linked to the active project. It uses the same gate as
 * the other commands: resolve the linked active project, connect for it, and stop with an error
 * and cleared metadata when the archive was removed from the vault.
 */
using SolidworksPCBCommon;
using System;
using System.Runtime.InteropServices;
using GarleVo.SWPCB;

namespace DortaNia.Modules
{
    #pragma warning disable IDE1006
    #pragma warning disable IDE1006
    [ComVisible(false)]
    public static class CShowCard
    #pragma warning restore IDE1006
    #pragma warning restore IDE1006
    {
        public static void ShowCard()
        {
            CUtilities.logMethodStart();
            try {
                ProjectArchive project = IntegrationLogic.GetActiveProjectAndCheckLink();
                if (project == null) {
                    return;
                }

                if (!IntegrationLogic.connect(project.Project)) {
                    return;
                }

                if (IntegrationLogic.IsFileDeletedFromPDM(project)) {
                    CGlobal.UiProvider.ShowError("Project archive has been deleted from SWPDM.");
                    project.Project.ClearMetadata();
                    return;
                }
                else {
                    // The card shown belongs to the project's PlmFolderId folder, not to the
                    // archive file itself.
                    CGlobal.xplmSwPdm.ShowFolderCard(project.Project.PlmFolderId);
                }

                return;

            } 
            catch (Exception ex) {
                CUtilities.errorhandler(ex);
                return;
            } 
            finally {
                CUtilities.logMethodEnd();
            }
        }
    }
}
