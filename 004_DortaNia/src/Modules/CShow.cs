/*
 * Shows the active project's archive in the vault. It resolves the active linked project, connects
 * for that project, and stops if the archive was deleted from the vault. In that case it reports
 * an error and clears the project's stored metadata. Exceptions go to the shared error handler,
 * and the end is logged in finally.
 */
using SolidworksPCBCommon;
using System;
using System.Runtime.InteropServices;

namespace DortaNia.Modules
{
    #pragma warning disable IDE1006
    #pragma warning disable IDE1006
    [ComVisible(false)]
    public static class CShow
    #pragma warning restore IDE1006
    #pragma warning restore IDE1006
    {
        public static void Show()
        {
            CUtilities.logMethodStart();
            try {
                var project = IntegrationLogic.GetActiveProjectAndCheckLink();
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

                CGlobal.xplmSwPdm.ShowInPdm(project);
                return;
            } catch (Exception ex) {
                CUtilities.errorhandler(ex);
                return;
            } 
            finally {
                CUtilities.logMethodEnd();
            }
        }
    }
}
