/*
 * Undoes the checkout of the active project's archive file. After the linked-project, connection
 * and deleted-archive checks, it refreshes the file's state from the vault and proceeds only when
 * the archive is reserved. This method has no catch block, so exceptions reach the caller after
 * the end is logged.
 */
using SolidworksPCBCommon;
using System;
using System.Runtime.InteropServices;

namespace DortaNia.Modules
{
    #pragma warning disable IDE1006
    #pragma warning disable IDE1006
    [ComVisible(false)]
    public static class CUndoCheckout
    #pragma warning restore IDE1006
    #pragma warning restore IDE1006
    {
        public static void UndoCheckout()
        {
            CUtilities.logMethodStart();
            try {
                var project = IntegrationLogic.GetActiveProjectAndCheckLink();
                if (project == null)
                    return;

                if (!IntegrationLogic.connect(project.Project)) {
                    return;
                }

                if (IntegrationLogic.IsFileDeletedFromPDM(project)) {
                    CGlobal.UiProvider.ShowError("Project archive has been deleted from SWPDM.");
                    project.Project.ClearMetadata();
                    return;
                }

                // Refreshes ReservedInPlm from the vault, so the check below uses the current
                // state.
                CGlobal.xplmSwPdm.GetFileStateFromPdm(project);
                if (!project.ReservedInPlm)
                {
                    CGlobal.UiProvider.ShowWarn($"Operation is not possible.{Environment.NewLine}Project container file is not checked out");
                    return;
                }

                CGlobal.xplmSwPdm.UndoCheckoutFile(project, true);
            } 
            finally {
                CUtilities.logMethodEnd();
            }
        }
    }
}
